Imports System.Reflection
Imports System.Text
Imports BitMiracle.LibTiff.Classic
Imports Mono.Data.Sqlite

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One test's world: a folder standing for both database servers (source AX with its xtender
''' schema, destination DocPro), the image, annotation and generic stores that ae_paths 1, 2 and 5
''' name, the destination resource_path and the log folder.
''' </summary>
Public Class Workspace
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "dalsara-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Server As String = Path.Combine(Root, "db")
    Public ReadOnly Images As String = Path.Combine(Root, "images")
    Public ReadOnly Annotations As String = Path.Combine(Root, "ann")
    Public ReadOnly Generic As String = Path.Combine(Root, "generic")
    Public ReadOnly Resources As String = Path.Combine(Root, "res")
    Public ReadOnly Logs As String = Path.Combine(Root, "log")
    Public ReadOnly SourceDb As String = Path.Combine(Server, "AX.xtender.db")
    Public ReadOnly DestDb As String = Path.Combine(Server, "DocPro.db")

    Public Sub New()
        For Each folder In {Server, Images, Annotations, Generic, Resources, Logs}
            Directory.CreateDirectory(folder)
        Next
        File.WriteAllBytes(Path.Combine(Server, "AX.db"), New Byte() {})
        Exec(SourceDb, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "xtender.sql")))
        Exec(DestDb, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "docpro.sql")))
        Exec(SourceDb, "INSERT INTO ae_paths VALUES (1, ?), (2, ?), (5, ?)", Images, Annotations, Generic)
        Exec(DestDb, "INSERT INTO Options VALUES ('resource_path', ?)", Resources)
        Exec(DestDb, "INSERT INTO Departments (DeptName) VALUES ('Recorder'), ('Clerk')")
        Exec(DestDb, "INSERT INTO Instruments (Name, Code) VALUES ('DEED', 'D')")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(Root, True)
        Catch ex As IOException
        End Try
    End Sub

    Public Shared Sub Exec(db As String, sql As String, ParamArray values() As Object)
        Using con As New SqliteConnection("Data Source=" & db), cmd As New SqliteCommand(sql, con)
            con.Open()
            For Each value In values
                cmd.Parameters.Add(New SqliteParameter With {.Value = value})
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Every row of the query, each as its columns' text joined by "|".</summary>
    Public Shared Function Rows(db As String, sql As String) As List(Of String)
        Dim result As New List(Of String)
        Using con As New SqliteConnection("Data Source=" & db), cmd As New SqliteCommand(sql, con)
            con.Open()
            Using reader = cmd.ExecuteReader()
                While reader.Read()
                    result.Add(String.Join("|", Enumerable.Range(0, reader.FieldCount).Select(Function(i) reader(i).ToString())))
                End While
            End Using
        End Using
        Return result
    End Function

    Public Sub AddApp(name As String)
        Exec(SourceDb, "INSERT INTO ae_apps (appname, dtname, dlname) VALUES (?, 'ae_dt1', 'ae_dl1')", name)
    End Sub

    Public Sub AddDoc(docid As Integer, pages As Integer, ParamArray fields() As String)
        Dim columns = String.Join("", fields.Select(Function(f, i) ", field" & (i + 1)))
        Dim markers = String.Join("", fields.Select(Function(f) ", ?"))
        Exec(SourceDb, "INSERT INTO ae_dt1 (docid, numobjects" & columns & ") VALUES (?, ?" & markers & ")",
             New Object() {docid, pages}.Concat(fields).ToArray())
    End Sub

    ''' <summary>
    ''' A page row and its image, <folder>\0\<objectid div 1024>\<objectid>.bin under ae_paths 1, or
    ''' <objectid div 1024>\<objectid>.bin under ae_paths 5 when folder is Nothing.
    ''' </summary>
    Public Function AddPage(docid As Integer, pagenum As Integer, objectid As Integer, folder As String, Optional annoteid As Object = Nothing) As String
        Exec(SourceDb, "INSERT INTO ae_dl1 VALUES (?, ?, ?, ?)", docid, pagenum, objectid, If(annoteid, DBNull.Value))
        Dim dir = If(folder Is Nothing, Path.Combine(Generic, (objectid \ 1024).ToString()),
                     Path.Combine(Images, folder, "0", (objectid \ 1024).ToString()))
        Directory.CreateDirectory(dir)
        Dim bin = Path.Combine(dir, objectid & ".bin")
        MakeTiff(bin)
        Return bin
    End Function

    ''' <summary>Where a converted page lands: resource_path\Images\dept\yyyy\MMM\dd\name.</summary>
    Public Function Target(dept As String, recordDate As Date, name As String) As String
        Return Path.Combine(Resources, "Images", dept, recordDate.ToString("yyyy"), recordDate.ToString("MMM"), recordDate.ToString("dd"), name)
    End Function

    Public ReadOnly Property Log As String
        Get
            Using file As New FileStream(Path.Combine(Logs, "log.txt"), FileMode.Open, FileAccess.Read, FileShare.ReadWrite), reader As New StreamReader(file)
                Return reader.ReadToEnd()
            End Using
        End Get
    End Property

    ''' <summary>An 8x8 grey TIFF at 200 dpi.</summary>
    Public Shared Sub MakeTiff(file As String)
        Using tif = Tiff.Open(file, "w")
            tif.SetField(TiffTag.IMAGEWIDTH, 8)
            tif.SetField(TiffTag.IMAGELENGTH, 8)
            tif.SetField(TiffTag.BITSPERSAMPLE, 8)
            tif.SetField(TiffTag.SAMPLESPERPIXEL, 1)
            tif.SetField(TiffTag.PHOTOMETRIC, Photometric.MINISBLACK)
            tif.SetField(TiffTag.ROWSPERSTRIP, 8)
            tif.SetField(TiffTag.XRESOLUTION, 200.0)
            tif.SetField(TiffTag.YRESOLUTION, 200.0)
            tif.SetField(TiffTag.RESOLUTIONUNIT, ResUnit.INCH)
            For row = 0 To 7
                tif.WriteScanline(Enumerable.Repeat(CByte(row * 30), 8).ToArray(), row)
            Next
        End Using
    End Sub

    ''' <summary>The TIFF's XMP packet (tag 700), or Nothing when it has none.</summary>
    Public Shared Function Xmp(file As String) As String
        Using tif = Tiff.Open(file, "r")
            Dim value = tif.GetField(TiffTag.XMLPACKET)
            If value Is Nothing Then Return Nothing
            Return Encoding.UTF8.GetString(value(1).GetBytes())
        End Using
    End Function

    ''' <summary>
    ''' A .ano file laid out as AXAnnotations reads it: per label a start mark, two bytes, the end
    ''' mark, two bytes, type 1, X (555, its low byte a '+') and Y (288), two bytes, the rotation in
    ''' tenths, four bytes, the length and the text.
    ''' </summary>
    Public Shared Sub MakeAno(file As String, rotation As Integer, ParamArray labels() As String)
        Dim data As New List(Of Byte)(Encoding.ASCII.GetBytes("ANO"))
        For Each label In labels
            data.AddRange({&HFF, 1, 0, 0, 0, 7, 7, 0, 0, 0, &HFF, &HFF, 0, 0, 1, &H2B, 2, &H20, 1, 0, 0, CByte(rotation Mod 256), CByte(rotation \ 256), 0, 0, 0, 0, CByte(label.Length)})
            data.AddRange(Encoding.ASCII.GetBytes(label))
        Next
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllBytes(file, data.ToArray())
    End Sub

    ''' <summary>The .ano file of an object: folder\<id div 1024>\05<id in base 32, 6 digits>.ano.</summary>
    Public Shared Function AnoFile(folder As String, objectId As Integer) As String
        Dim digits = ""
        Dim n = objectId
        Do
            digits = "0123456789ABCDEFGHIJKLMNOPQRSTUV"(n Mod 32) & digits
            n \= 32
        Loop While n > 0
        Return Path.Combine(folder, (objectId \ 1024).ToString(), "05" & digits.PadLeft(6, "0"c) & ".ano")
    End Function

    ''' <summary>
    ''' Sets the saved settings to this workspace and opens the main window as the program does.
    ''' </summary>
    Public Function OpenForm() As frmMain
        With Global.DalsaRa.My.MySettings.Default
            .SrcServer = Server
            .SourceData = "AX"
            .DBSchema = "xtender"
            .DestServer = Server
            .DestDatabase = "DocPro"
            .LogPath = Logs
            .DataLocation = ""
        End With
        Dim form As New frmMain
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    ''' <summary>
    ''' Chooses the application and the destination options, presses Convert and returns the
    ''' messages shown.
    ''' </summary>
    Public Function Convert(form As frmMain, app As String, mode As RadioButton, Optional docNumber As String = "",
                            Optional recordDate As String = "07/04/2019") As List(Of String)
        form.cboApplication.SelectedItem = app
        form.cboDepartments.SelectedItem = "Recorder"
        form.cboInstruments.Text = "PLAT"
        form.txtDate.Text = recordDate
        form.txtDocNumber.Text = docNumber
        mode.Checked = True
        Return Messages(Sub() form.btnConvert.PerformClick())
    End Function

    ''' <summary>Runs the action, closing every message box it shows; returns their texts.</summary>
    Public Shared Function Messages(action As Action) As List(Of String)
        Dim shown As New List(Of String)
        Dim textField = GetType(MessageBox).GetNestedType("MessageBoxForm", BindingFlags.NonPublic).GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        Using timer As New Timer With {.Interval = 50}
            AddHandler timer.Tick, Sub()
                                       For Each box In Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
                                           shown.Add(textField.GetValue(box))
                                           box.Close()
                                       Next
                                   End Sub
            timer.Start()
            action()
        End Using
        Return shown
    End Function

    ''' <summary>Raises a control's Leave event, as moving the focus away does.</summary>
    Public Shared Sub Leave(control As Control)
        GetType(Control).GetMethod("OnLeave", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(control, {EventArgs.Empty})
    End Sub

End Class
