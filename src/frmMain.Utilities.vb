' Copies document records from text-file tables read over ODBC into an OLE DB destination, and
' holds lookup helpers and the form's event handlers. DoImageTables creates three destination
' tables and copies every source row into them with literal INSERT statements. ConvertLegals reads
' the same ae_dt1 source, normalizes the legal description fields and writes Legals rows keyed by
' the ID that GetDocID returns for each DocNumber. The Get helpers run one query on a connection
' the caller passes in, and most turn a missing result into 0 or an empty string through Val and &
' "". Callers must open the connections and own them; these methods only create and dispose their
' own commands.
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Tables"
    ''' <summary>
    ''' Each source table is read whole into a DataTable and then replayed row by row into the
    ''' destination. Rows are appended on every run, and nothing checks for rows that are already
    ''' there.
    ''' </summary>
    Sub DoImageTables(ByVal conSrc As OdbcConnection, ByVal condest As OleDbConnection)
        Dim cmdSrc As New OdbcCommand
        Dim cmdDest As New OleDbCommand
        Dim adap As New OdbcDataAdapter

        cmdSrc.Connection = conSrc
        cmdDest.Connection = condest

        Dim sql As String
        UpdateStatus("Making tables...", False)

        ' Every column is varchar, so each value, dates and counts included, is stored as the text
        ' read from the file.
        sql = "CREATE TABLE ae_dt1 ([DocNumber] varchar(20), [RecordDate] varchar(20), [DocID] varchar(20), [InstrumentType] varchar(50), [numobjects] varchar(10))"
        cmdDest.CommandText = sql
        ' The empty Catch lets a run go on when the table already exists, but it also hides any
        ' other reason the CREATE failed.
        Try
            cmdDest.ExecuteNonQuery()
        Catch ex As Exception

        End Try

        sql = "CREATE TABLE ae_dl1 ([docid] varchar(10), [pagenum] varchar(10), [subpagenum] varchar(10), [pagever] varchar(10), [objectid] varchar(10), [pathid] varchar(10), [annote] varchar(50), [formatid] varchar(10), [annoteid] varchar(10), [data1] varchar(50), [data2] varchar(50), [data3] varchar(50), [ftoffset] varchar(50), [ftcount] varchar(50))"
        cmdDest.CommandText = sql
        Try
            cmdDest.ExecuteNonQuery()
        Catch ex As Exception

        End Try

        sql = "CREATE TABLE ae_paths ([pathid] varchar(10), [path] varchar(50))"
        cmdDest.CommandText = sql
        Try
            cmdDest.ExecuteNonQuery()
        Catch ex As Exception

        End Try

        Dim dTable As New DataTable
        Dim dRow As DataRow
        Dim DocNumber As String
        Dim RecordDate As String
        Dim DocID As String
        Dim PageNum As String
        Dim SubPageNum As String
        Dim PageVer As String
        Dim ObjectID As String
        Dim PathID As String
        Dim Annote As String
        Dim FormatID As String
        Dim AnnoteID As String
        Dim Data1 As String
        Dim Data2 As String
        Dim Data3 As String
        Dim FTOffset As String
        Dim FTCount As String
        Dim InstrumentType As String
        Dim NumObjects As String
        Dim Path As String

        ' The table name is a file name because the ODBC source reads each text file as a table.
        ' DISTINCT drops rows that repeat across all five columns.
        sql = "SELECT DISTINCT DocNumber, RecordDate, DocID, InstrumentType, numobjects FROM ae_dt1.txt"
        cmdSrc.CommandText = sql
        adap.SelectCommand = cmdSrc
        adap.Fill(dTable)

        For Each dRow In dTable.Rows
            ' Appending "" turns a DBNull into an empty string before Replace. Single quotes are
            ' then removed, so O'Brien is stored as OBrien.
            DocNumber = dRow.Item("DocNumber") & ""
            DocNumber = DocNumber.Replace("'", "")
            RecordDate = dRow.Item("RecordDate") & ""
            RecordDate = RecordDate.Replace("'", "")
            InstrumentType = dRow.Item("InstrumentType") & ""
            InstrumentType = InstrumentType.Replace("'", "")
            DocID = dRow.Item("DocID") & ""
            DocID = DocID.Replace("'", "")
            NumObjects = dRow.Item("numobjects") & ""
            NumObjects = NumObjects.Replace("'", "")
            UpdateStatus("Inserting record for doc " & DocNumber, False)
            ' DocNumber, RecordDate and DocID also go through SqlSafe, while InstrumentType and
            ' NumObjects only have their quotes stripped.
            sql = "INSERT INTO ae_dt1 ([DocNumber], [RecordDate], [DocID], [InstrumentType], [numobjects]) VALUES ('" & SqlSafe(DocNumber) & "', '" & SqlSafe(RecordDate) & "', '" & SqlSafe(DocID) & "', '" & InstrumentType & "', '" & NumObjects & "')"
            cmdDest.CommandText = sql
            cmdDest.ExecuteNonQuery()
        Next

        ' A fresh DataTable keeps Fill from merging ae_dl1 rows into the columns of the previous
        ' table.
        dTable = New DataTable
        sql = "SELECT * FROM ae_dl1.txt"
        cmdSrc.CommandText = sql
        adap.SelectCommand = cmdSrc
        adap.Fill(dTable)

        For Each dRow In dTable.Rows
            ' DataRow.Item finds columns without regard to case, so "DocID" and "PageNum" match
            ' the lower-case source names. These values keep their quotes and rely on SqlSafe
            ' alone.
            DocID = dRow.Item("DocID") & ""
            PageNum = dRow.Item("PageNum") & ""
            SubPageNum = dRow.Item("subpagenum") & ""
            PageVer = dRow.Item("pagever") & ""
            ObjectID = dRow.Item("objectid") & ""
            PathID = dRow.Item("pathid") & ""
            Annote = dRow.Item("annote") & ""
            FormatID = dRow.Item("formatid") & ""
            AnnoteID = dRow.Item("annoteid") & ""
            Data1 = dRow.Item("data1") & ""
            Data2 = dRow.Item("data2") & ""
            Data3 = dRow.Item("data3") & ""
            FTOffset = dRow.Item("ftoffset") & ""
            FTCount = dRow.Item("ftcount") & ""
            UpdateStatus("Inserting image data for docid " & DocID, False)
            sql = "INSERT INTO ae_dl1 ([docid], [pagenum], [subpagenum], [pagever], [objectid], [pathid], [annote], [formatid], [annoteid], [data1], [data2], [data3], [ftoffset], [ftcount]) VALUES ('" & SqlSafe(DocID) & "', '" & SqlSafe(PageNum) & "', '" & SqlSafe(SubPageNum) & "', '" & SqlSafe(PageVer) & "', '" & SqlSafe(ObjectID) & "', '" & SqlSafe(PathID) & "', '" & SqlSafe(Annote) & "', '" & SqlSafe(FormatID) & "', '" & SqlSafe(AnnoteID) & "', '" & SqlSafe(Data1) & "', '" & SqlSafe(Data2) & "', '" & SqlSafe(Data3) & "', '" & SqlSafe(FTOffset) & "', '" & SqlSafe(FTCount) & "')"
            cmdDest.CommandText = sql
            cmdDest.ExecuteNonQuery()
        Next

        dTable = New DataTable
        sql = "SELECT * FROM ae_paths.txt"
        cmdSrc.CommandText = sql
        adap.SelectCommand = cmdSrc
        adap.Fill(dTable)

        For Each dRow In dTable.Rows
            PathID = dRow.Item("pathid") & ""
            Path = dRow.Item("path") & ""
            ' Path has its quotes stripped and skips SqlSafe, while PathID goes through SqlSafe.
            Path = Path.Replace("'", "")
            sql = "INSERT INTO ae_paths ([pathid], [path]) VALUES ('" & SqlSafe(PathID) & "', '" & Path & "')"
            cmdDest.CommandText = sql
            cmdDest.ExecuteNonQuery()
        Next

        cmdSrc.Dispose()
        cmdDest.Dispose()

    End Sub

#End Region

#Region "Legals"

    ''' <summary>
    ''' Makes one forward pass over the distinct legal fields of ae_dt1. Each field is trimmed or
    ''' zero-padded to a fixed width, and a Legals row is inserted only when at least one field has
    ''' a value. Sort numbers the legals within each document.
    ''' </summary>
    Public Sub ConvertLegals(ByVal conSrc As OdbcConnection, ByVal condest As OleDbConnection)
        Dim cmdSrc As New OdbcCommand
        Dim cmdDest As New OleDbCommand
        cmdSrc.Connection = conSrc
        cmdDest.Connection = condest

        Dim sql As String
        Dim dr As OdbcDataReader
        Dim DocNumber As String
        Dim SubName As String
        Dim SubID As Integer
        Dim Block As String
        Dim Twp As String
        Dim Rng As String
        Dim Sec As String
        Dim Lot As String
        Dim DocID As Integer
        Dim Sort As Integer
        Dim LastDoc As String = ""
        sql = "SELECT DISTINCT DocNumber, Twp, Rge, Sec, Lot, Block, Subdivision FROM ae_dt1.txt"
        cmdSrc.CommandText = sql
        ' The reader stays open for the whole loop. GetDocID, GetSubID and the inserts all use the
        ' separate destination connection.
        dr = cmdSrc.ExecuteReader
        Do While dr.Read

            DocNumber = dr.Item("DocNumber") & ""

            DocNumber = DocNumber.Replace("'", "")

            ' The document ID is looked up for every row, including rows that end up with no legal
            ' values.
            DocID = GetDocID(condest, DocNumber)
            ' A township of "0" counts as no value. Longer values are cut to 5 characters without
            ' padding, so "12345N6" becomes "12345" and a log entry is written.
            If dr.Item("Twp") & "" <> "0" Then
                Twp = dr.Item("Twp") & ""
                If Twp.Length > 5 Then
                    Twp = Twp.Substring(0, 5)
                    WriteLogEntry(DocNumber & "> Truncating Twp.")
                End If
            Else
                Twp = ""
            End If

            ' Range follows the same rule with a 4-character limit.
            If dr.Item("Rge") & "" <> "0" Then
                Rng = dr.Item("Rge") & ""
                If Rng.Length > 4 Then
                    Rng = Rng.Substring(0, 4)
                    WriteLogEntry(DocNumber & "> Truncating Rge.")
                End If
            Else
                Rng = ""
            End If

            ' A short section is zero-padded to 2 characters, so "5" becomes "05". A null or empty
            ' field, like "0", stays empty and so is no value in the insert test below.
            If dr.Item("Sec") & "" <> "0" AndAlso dr.Item("Sec") & "" <> "" Then
                Sec = dr.Item("Sec") & ""
                If Sec.Length > 2 Then
                    Sec = Sec.Substring(0, 2)
                    WriteLogEntry(DocNumber & "> Truncating Sec.")
                Else
                    Sec = Sec.PadLeft(2, "0"c) & ""
                End If
            Else
                Sec = ""
            End If

            ' A lot is cut to 5 characters or left-padded to 5 with zeros, so "7" becomes "00007"
            ' and "1234567" becomes "12345".
            If dr.Item("Lot") & "" <> "0" AndAlso dr.Item("Lot") & "" <> "" Then
                Lot = dr.Item("Lot") & ""
                If Lot.Length > 5 Then
                    Lot = Lot.Substring(0, 5)
                    WriteLogEntry(DocNumber & "> Truncating lot.")
                Else
                    Lot = Lot.PadLeft(5, "0"c) & ""
                End If
            Else
                Lot = ""
            End If

            ' A block is cut or padded to 3 characters, so "4" becomes "004".
            If dr.Item("Block") & "" <> "0" AndAlso dr.Item("Block") & "" <> "" Then
                Block = dr.Item("Block") & ""
                If Block.Length > 3 Then
                    Block = Block.Substring(0, 3)
                    WriteLogEntry(DocNumber & "> Truncating block.")
                Else
                    Block = Block.PadLeft(3, "0"c) & ""
                End If
            Else
                Block = ""
            End If

            ' Only one leading and one trailing quote are removed, so 'OAK HILLS' becomes OAK
            ' HILLS and quotes inside the name stay. An empty name skips GetSubID and gives ID 0.
            SubName = dr.Item("Subdivision") & ""
            If SubName & "" <> "" Then
                If SubName.StartsWith("'") Then SubName = SubName.Substring(1, SubName.Length - 1)
                If SubName.EndsWith("'") Then SubName = SubName.Substring(0, SubName.Length - 1)
                SubID = GetSubID(condest, 0, SubName)
            Else
                SubID = 0
            End If

            ' The counter restarts only when DocNumber differs from the previous row, so it
            ' numbers runs of consecutive rows. A, A, B gives 1, 2, 1. It also advances on rows
            ' that are not inserted, so an A row with no legals followed by an A row with legals
            ' inserts Sort 2.
            If DocNumber <> LastDoc Then
                Sort = 1
            Else
                Sort += 1
            End If

            LastDoc = DocNumber
            UpdateStatus("Converting legals for doc " & DocNumber, False)

            ' An insert needs a subdivision or at least one non-empty field. A row whose fields
            ' were all "0" or empty writes nothing.
            If SubID <> 0 Or Block <> "" Or Lot <> "" Or Twp <> "" Or Rng <> "" Or Sec <> "" Then
                sql = "INSERT INTO Legals ([DocID], [SubdivisionID], [Block], [Lot], [Twp], [Rge], [Sec], [Sort]) VALUES (" & DocID & ", " & SubID & ", '" & SqlSafe(Block) & "', '" & SqlSafe(Lot) & "', '" & SqlSafe(Twp) & "', '" & SqlSafe(Rng) & "', '" & SqlSafe(Sec) & "', " & Sort & ")"
                cmdDest.CommandText = sql
                cmdDest.ExecuteNonQuery()
                ' DoEvents lets the form repaint during a long run, but it is only reached after
                ' an insert.
                Application.DoEvents()
            End If

        Loop

        dr.Close()
        cmdSrc.Dispose()
        cmdDest.Dispose()

    End Sub

#End Region

#Region "Utilities"

    ''' <summary>
    ''' Makes two lookups. If the document has no row, Val("") gives 0 and the second query runs for
    ''' DeptID 0.
    ''' </summary>
    Public Function GetDeptName(ByVal con As OleDbConnection, ByVal Doc As Integer) As String
        Dim cmd As New OleDbCommand
        Dim sql As String
        Dim DeptID As Integer
        Dim DeptName As String

        cmd.Connection = con
        sql = "SELECT DepartmentID FROM Documents WHERE DocID = " & Doc
        cmd.CommandText = sql
        DeptID = Val(cmd.ExecuteScalar & "")
        sql = "SELECT DeptName FROM Departments WHERE DeptID = " & DeptID
        cmd.CommandText = sql
        DeptName = cmd.ExecuteScalar & ""
        cmd.Dispose()
        Return DeptName

    End Function

    ''' <summary>
    ''' OLE DB binds ? placeholders by position, so the parameter name is ignored and only the order
    ''' of Add calls matters. If no application matches, the result is 0.
    ''' </summary>
    Public Function GetAppID(ByVal con As OleDbConnection, ByVal AppName As String) As Integer
        Dim cmd As New OleDbCommand
        Dim sql As String
        Dim AppID As Integer
        cmd.Connection = con
        sql = "SELECT appid FROM xtender.ae_apps WHERE appname = ?"
        cmd.CommandText = sql
        cmd.Parameters.AddWithValue("@appname", AppName & "")
        AppID = Val(cmd.ExecuteScalar & "")
        cmd.Dispose()
        Return AppID

    End Function

    ''' <summary>
    ''' The value passes through &amp; "" and DateValue, which keeps the date part, and is then
    ''' formatted in the current culture's short date form. A missing document gives an empty
    ''' string, and DateValue raises on it.
    ''' </summary>
    Public Function GetRecordDate(ByVal con As OleDbConnection, ByVal docid As Integer) As String
        Dim cmd As New OleDbCommand
        Dim sql As String
        Dim sout As String
        cmd.Connection = con
        sql = "SELECT RecordDateTime FROM Documents WHERE DocID = " & docid
        cmd.CommandText = sql
        sout = DateValue(cmd.ExecuteScalar & "").ToShortDateString
        cmd.Dispose()

        Return sout

    End Function

    ''' <summary>
    ''' A name with no match gives 0 through Val("").
    ''' </summary>
    Public Function GetDeptID(ByVal con As OleDbConnection, ByVal DeptName As String) As Integer
        Dim cmd As New OleDbCommand
        Dim sql As String
        Dim DeptID As Integer
        cmd.Connection = con
        sql = "SELECT Deptid FROM Departments WHERE DeptName = ?"
        cmd.CommandText = sql
        cmd.Parameters.AddWithValue("@deptname", DeptName & "")
        DeptID = Val(cmd.ExecuteScalar & "")

        cmd.Dispose()

        Return DeptID

    End Function

    ''' <summary>
    ''' Appid is an Integer, so joining it into the text adds only digits. The description is bound
    ''' as the single positional parameter.
    ''' </summary>
    Public Function GetColName(ByVal con As OleDbConnection, ByVal Appid As Integer, ByVal Desc As String) As String
        Dim cmd As New OleDbCommand
        Dim sql As String
        Dim ColName As String
        cmd.Connection = con
        sql = "SELECT ColName FROM xtender.ae_adefs WHERE appid = " & Appid & " AND coldesc = ?"
        cmd.CommandText = sql
        cmd.Parameters.AddWithValue("@coldesc", Desc & "")
        ColName = cmd.ExecuteScalar & ""

        cmd.Dispose()

        Return ColName

    End Function

    ''' <summary>
    ''' Remote Desktop sets CLIENTNAME to the client computer's name, and to "Console" for a local
    ''' session. When the variable is unset, Nothing = "" is True in VB, so the local machine name
    ''' is used.
    ''' </summary>
    Public Function GetMachineName() As String
        Dim sName As String
        Try
            sName = Environment.GetEnvironmentVariable("CLIENTNAME")
            If sName = "Console" Then sName = ""
        Catch ex As Exception
            sName = ""
        End Try
        If sName = "" Then sName = Environment.MachineName
        Return sName

    End Function

#End Region

#Region "LoadLookups"

    ''' <summary>
    ''' Returns the whole Instruments table so GetInstrumentID can search it in memory without a
    ''' query for each name.
    ''' </summary>
    Function GetInstruments(ByVal conDest As OleDbConnection) As DataTable
        Dim cmd As New OleDbCommand
        Dim sql As String
        Dim dt As New DataTable
        Dim adap As New OleDbDataAdapter
        cmd.Connection = conDest
        sql = "SELECT InstrumentID, [Name], [Code] FROM Instruments"
        cmd.CommandText = sql
        adap.SelectCommand = cmd
        adap.Fill(dt)
        adap.Dispose()
        cmd.Dispose()
        Return dt
    End Function

    ''' <summary>
    ''' A linear scan that compares names without regard to case and returns the first match. With
    ''' no match the loop ends and the function returns its default value of 0.
    ''' </summary>
    Public Function GetInstrumentID(ByVal dt As DataTable, ByVal sName As String) As Integer
        Dim dr As DataRow
        For Each dr In dt.Rows
            If UCase(dr.Item("Name")) = UCase(sName) Then
                Return Val(dr.Item("InstrumentID") & "")
            End If
        Next

    End Function

    ''' <summary>
    ''' Matches Name under the database's own comparison rules, not the UCase comparison of the
    ''' DataTable overload. Returns 0 when nothing matches.
    ''' </summary>
    Public Function GetInstrumentID(ByVal con As OleDbConnection, ByVal sName As String) As Integer
        Dim cmd As New OleDbCommand
        Dim sql As String
        Dim ID As Integer
        cmd.Connection = con
        sql = "SELECT InstrumentID FROM Instruments WHERE Name = ?"
        cmd.CommandText = sql
        cmd.Parameters.AddWithValue("@name", sName & "")
        ID = Val(cmd.ExecuteScalar & "")

        cmd.Dispose()

        Return ID

    End Function

#End Region

#Region "Windows events"

    Private Sub btnConvert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConvert.Click
        Convert()

    End Sub

    ''' <summary>
    ''' A new application invalidates the chosen image folder, and the image and data table names
    ''' are refreshed for that application.
    ''' </summary>
    Private Sub cboApplication_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboApplication.SelectedIndexChanged
        txtImageFolderName.Text = String.Empty
        txtAXImage.Text = GetImageTableName()
        txtAXData.Text = GetDataTableName()
    End Sub

    Private Sub btnAnnotations_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAnnotations.Click
        If dlgFolder.ShowDialog() = Windows.Forms.DialogResult.OK Then
            txtAnnPath.Text = dlgFolder.SelectedPath()
        End If

    End Sub

    ''' <summary>
    ''' The department and instrument lists are reloaded each time the field loses focus with text
    ''' in it.
    ''' </summary>
    Private Sub txtDestDatabase_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtDestDatabase.Leave

        If txtDestDatabase.Text <> "" Then
            LoadDepartments()
            LoadInstruments()

        End If

    End Sub

    Private Sub btnSrcPath_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSrcPath.Click
        If dlgFolder.ShowDialog() = Windows.Forms.DialogResult.OK Then
            txtSrcDataFolder.Text = dlgFolder.SelectedPath()
        End If

    End Sub

    Private Sub chkImages_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkImages.CheckedChanged

    End Sub

    Private Sub txtDate_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtDate.Leave
        txtDate.Text = AutoFormatDate(txtDate.Text)
    End Sub

    ''' <summary>
    ''' The button is disabled while the connection is tried. Any failure to open, whatever its
    ''' cause, gives the same message.
    ''' </summary>
    Private Sub btnTestDataSource_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTestDataSource.Click
        Dim con As New OleDbConnection
        Dim sqlerror As Boolean

        btnTestDataSource.Enabled = False
        con.ConnectionString = GetConStr()

        Try
            con.Open()
            con.Close()
        Catch ex As Exception
            sqlerror = True
        End Try

        If sqlerror = True Then
            MessageBox.Show("Could not connect to database", "Database or server not found", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            MessageBox.Show("Successfully connected to database", "Connection successful", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

        btnTestDataSource.Enabled = True

    End Sub

    ''' <summary>
    ''' SafeFileName holds only the file name and extension, without the folder path.
    ''' </summary>
    Private Sub btnSrcFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSrcFile.Click
        If dlgFile.ShowDialog() = Windows.Forms.DialogResult.OK Then
            txtSrcDatabase.Text = dlgFile.SafeFileName
        End If
    End Sub

    Private Sub dlgFile_FileOk(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles dlgFile.FileOk

    End Sub

    Private Sub txtSchema_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSchema.Leave
        ' Applications are loaded only when both the source database and the schema are filled in.
        If txtSrcDatabase.Text <> "" And txtSchema.Text <> "" Then
            'Load list of applications.
            LoadApplications()
        End If
    End Sub

    Private Sub chkConvertAnnotations_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkConvertAnnotations.CheckedChanged
        ' Unchecking also clears the dependent options, so they cannot stay on while their
        ' checkboxes are disabled.
        If chkConvertAnnotations.Checked = True Then
            chkAnnIDs.Enabled = True
            chkRotateAnnotation.Enabled = True
        Else
            chkAnnIDs.Enabled = False
            chkAnnIDs.Checked = False
            chkRotateAnnotation.Enabled = False
            chkRotateAnnotation.Checked = False
        End If

    End Sub

#End Region

End Class
