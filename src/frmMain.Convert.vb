' Form code that reads application metadata from a source database over OLE DB, fills the form's
' pick lists and runs a conversion into a destination database. Server, database, schema and
' folder settings move between My.Settings and the text boxes; the list loaders and Convert read
' those text boxes each time they run. Convert opens both connections and a log, then sends them
' to a converter chosen by the application name. The Get…ID helpers run on a connection the caller
' has already opened, and each makes its own command and disposes of it.
Imports System.IO
Imports System.Data
Imports System.Data.OleDb
Imports System.Environment
Imports Microsoft.VisualBasic
imports Microsoft.VisualBasic.DateAndTime
imports Microsoft.VisualBasic.Interaction
imports Microsoft.VisualBasic.FileIO.FileSystem
imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Deployment.Application
Imports System.Reflection


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Fills cboApplication from the source ae_apps table, sorted by appname. A failed connect or
    ''' query shows a message and returns, so the list keeps its old items.
    ''' </summary>
    Public Sub LoadApplications()
        ' Purpose:  Loads the list of XTender applications
        Dim cnApps As OleDbConnection = New OleDbConnection
        Dim cmdApps As OleDbCommand = New OleDbCommand
        Dim rs As OleDbDataReader

        Dim sSQL As String
        Dim sSchema As String = txtSchema.Text
        Dim sSrc As String = txtSrcSql.Text
        Dim sSourceData As String = txtSrcDatabase.Text

        ' With a schema such as "dbo", the table becomes "dbo.ae_apps"; with no schema, the name
        ' has no prefix.
        If (Not String.IsNullOrEmpty(sSchema)) Then sSchema += "."

        cnApps.ConnectionString = GetSrcConStr()

        Try
            cnApps.open()
        Catch ex As Exception
            MessageBox.Show("Unable to connect to source database. Make sure server and database are entered correctly.")
            Application.DoEvents()
            Exit Sub
        End Try

        cmdApps.Connection = cnApps
        sSQL = "SELECT * FROM " & sSchema & "ae_apps ORDER BY appname"
        cmdApps.CommandText = sSQL

        Try
            rs = cmdApps.ExecuteReader
        Catch ex As Exception
            MessageBox.Show("Unable to load application list. Make sure the schema name is correct.")
            cnApps.Close()
            Exit Sub
        End Try

        cboApplication.Items.Clear()
        ' The blank first entry lets the user pick no application; Convert then skips every
        ' converter that keys on the name.
        cboApplication.Items.Add("")

        Do While rs.Read
            ' Appending "" turns a DBNull appname into an empty string, so Add never receives
            ' DBNull.
            cboApplication.Items.Add(rs("appname") & "")
        Loop

        rs.Close()
        cnApps.Close()
    End Sub

    ''' <summary>
    ''' Fills cboInstruments from the destination Instruments table. The connection string is built
    ''' here from the destination server and database boxes with Windows authentication, and no
    ''' errors are caught.
    ''' </summary>
    Public Sub LoadInstruments()
        Dim cnInst As OleDbConnection = New OleDbConnection
        Dim cmdInst As OleDbCommand = New OleDbCommand
        Dim rs As OleDbDataReader

        Dim sSQL As String
        Dim sDest As String = txtDestSql.Text
        Dim sDestData As String = txtDestDatabase.Text

        cnInst.ConnectionString = "Provider=SQLOLEDB.1;Persist Security Info=False;Integrated Security=SSPI;Initial Catalog=" & sDestData _
            & ";Data Source=" & sDest & ";"
        cnInst.open()

        cmdInst.Connection = cnInst
        sSQL = "SELECT [Name] FROM Instruments ORDER BY [Name]"
        cmdInst.CommandText = sSQL

        rs = cmdInst.ExecuteReader

        cboInstruments.Items.Clear()
        cboInstruments.Items.Add("")

        Do While rs.Read
            cboInstruments.Items.Add(rs("Name") & "")
        Loop

        rs.Close()
        cnInst.Close()
    End Sub

    ''' <summary>
    ''' Fills cboDepartments from the destination Departments table. It connects through GetConStr,
    ''' not through a connection string built from the text boxes.
    ''' </summary>
    Public Sub LoadDepartments()
        Dim cnDept As OleDbConnection = New OleDbConnection
        Dim cmdDept As OleDbCommand = New OleDbCommand
        Dim rs As OleDbDataReader

        Dim sSQL As String
        Dim sDest As String = txtDestSql.Text
        Dim sDestData As String = txtDestDatabase.Text

        cnDept.ConnectionString = GetConStr()
        cnDept.open()

        cmdDept.Connection = cnDept
        sSQL = "SELECT DeptName FROM Departments ORDER BY DeptName"
        cmdDept.CommandText = sSQL

        rs = cmdDept.ExecuteReader

        cboDepartments.Items.Clear()
        cboDepartments.Items.Add("")

        Do While rs.Read
            cboDepartments.Items.Add(rs("DeptName") & "")
        Loop

        rs.Close()
        cnDept.Close()
    End Sub

    ''' <summary>
    ''' Looks up the selected application's ae_apps row and returns its dtname. It also stores the
    ''' name in sDTname for other code.
    ''' </summary>
    Public Function GetDataTableName() As String
        ' Purpose:  Get XTender DataTable name
        Dim cnApps As OleDbConnection = New OleDbConnection
        Dim cmdApps As OleDbCommand = New OleDbCommand
        Dim rs As OleDbDataReader
        Dim sSQL As String
        Dim sSchema As String = txtSchema.Text
        Dim sSrc As String = txtSrcSql.Text
        Dim sSourceData As String = txtSrcDatabase.Text
        Dim sTable As String

        If (Not String.IsNullOrEmpty(sSchema)) Then sSchema += "."


        cnApps.ConnectionString = GetSrcConStr()

        cnApps.open()
        cmdApps.Connection = cnApps
        ' OLE DB binds parameters by position at each "?", so the name given to AddWithValue is
        ' not used to match.
        sSQL = "SELECT * FROM " & sSchema & "ae_apps WHERE appname = ?"
        cmdApps.CommandText = sSQL
        cmdApps.Parameters.AddWithValue("@appname", cboApplication.Text & "")

        rs = cmdApps.ExecuteReader

        ' When no row matches, sDTname keeps its previous value.
        If rs.Read Then
            sTable = rs("dtname") & ""
            sDTname = sTable & ""
        End If
        rs.Close()
        cnApps.Close()

        Return sTable
    End Function

    ''' <summary>
    ''' Works the same way as GetDataTableName, but reads the dlname column and stores it in
    ''' sDLname.
    ''' </summary>
    Public Function GetImageTableName() As String
        ' Purpose:  Get XTender image table name
        Dim cnApps As OleDbConnection = New OleDbConnection
        Dim cmdApps As OleDbCommand = New OleDbCommand
        Dim rs As OleDbDataReader
        Dim sSQL As String
        Dim sSchema As String = txtSchema.Text
        Dim sSrc As String = txtSrcSql.Text
        Dim sSourceData As String = txtSrcDatabase.Text
        Dim sTable As String

        If (Not String.IsNullOrEmpty(sSchema)) Then sSchema += "."

        cnApps.ConnectionString = GetSrcConStr()

        cnApps.open()
        cmdApps.Connection = cnApps
        sSQL = "SELECT * FROM " & sSchema & "ae_apps WHERE appname = ?"
        cmdApps.CommandText = sSQL
        cmdApps.Parameters.AddWithValue("@appname", cboApplication.Text & "")

        rs = cmdApps.ExecuteReader

        If rs.Read Then
            sTable = rs("dlname") & ""
            sDLname = sTable & ""
        End If
        rs.Close()
        cnApps.Close()

        Return sTable
    End Function

    ''' <summary>
    ''' Turns shorthand into a date string. Keywords and slashed dates are parsed; digit-only input
    ''' of 4, 6 or 8 characters is read as MMdd, MMddyy or MMddyyyy. A date that parses is returned
    ''' in MM/dd/yyyy form.
    ''' </summary>
    Public Function AutoFormatDate(ByVal sIn As String) As String
        ' Purpose:  Converts date input to MM/dd/yyyy
        Dim sTemp As String = ""

        If sIn = "" Then
            AutoFormatDate = sTemp
        Else
            ' For weekday names, Now.DayOfWeek counts Sunday as 0. On a Wednesday (3), "MON" adds
            ' 1 - 3 = -2 days and gives this week's Monday. "SAT" adds 3 days and gives the coming
            ' Saturday.
            Select Case sIn.ToUpper()
                Case "T", "TODAY"
                    sTemp = Now.ToShortDateString
                Case "Y", "YESTERDAY"
                    sTemp = Now.AddDays(-1).ToShortDateString
                Case "SUN"
                    sTemp = Now.AddDays(0 - Now.DayOfWeek).ToShortDateString
                Case "MON"
                    sTemp = Now.AddDays(1 - Now.DayOfWeek).ToShortDateString
                Case "TUE"
                    sTemp = Now.AddDays(2 - Now.DayOfWeek).ToShortDateString
                Case "WED"
                    sTemp = Now.AddDays(3 - Now.DayOfWeek).ToShortDateString
                Case "THU"
                    sTemp = Now.AddDays(4 - Now.DayOfWeek).ToShortDateString
                Case "FRI"
                    sTemp = Now.AddDays(5 - Now.DayOfWeek).ToShortDateString
                Case "SAT"
                    sTemp = Now.AddDays(6 - Now.DayOfWeek).ToShortDateString
            End Select

            ' This runs after the keyword match. The keywords have no "/" and are 1, 3, 5 or 9
            ' characters long, so none of the branches below replaces a keyword's result.
            If InStr(1, sIn, "/") > 0 Then
                Try
                    sTemp = CDate(sIn)
                Catch ex As Exception
                End Try
            Else
                ' "0315" becomes "03/15/" followed by Str(Year(Today)). Str puts a leading space
                ' before a positive number.
                If Len(sIn) = 4 Then
                    sTemp = Mid(sIn, 1, 2) & "/" & Mid(sIn, 3, 2) & "/" & Str(Year(Today))
                ElseIf Len(sIn) = 6 Then
                    ' "031524" becomes "03/15/24", and DateValue decides the century.
                    sTemp = Mid(sIn, 1, 2) & "/" & Mid(sIn, 3, 2) & "/" & Mid(sIn, 5, 2)
                ElseIf Len(sIn) = 8 Then
                    sTemp = Mid(sIn, 1, 2) & "/" & Mid(sIn, 3, 2) & "/" & Mid(sIn, 5, 4)
                End If
            End If

            ' The result comes from DateValue and Format, so "3/5/2024" comes back as
            ' "03/05/2024".
            If IsDate(sTemp) Then
                AutoFormatDate = Format(DateValue(sTemp), "MM/dd/yyyy")
            Else

            End If
        End If
    End Function

    ''' <summary>
    ''' Settings are loaded first, because the list loaders read the text boxes that LoadSettings
    ''' fills.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        LoadSettings()

        ' The application list is loaded only when both a source database and a schema are set.
        If txtSrcDatabase.Text <> "" AndAlso txtSchema.Text <> "" Then
            LoadApplications()
        End If


        ' Retrieve the application version number from the assembly info
        ' to show on the main form
        If ApplicationDeployment.IsNetworkDeployed Then
            ' A network-deployed (ClickOnce) install reports the deployment version; other
            ' installs report the assembly's product version.
            lblVersion.Text = "Version " & ApplicationDeployment.CurrentDeployment.CurrentVersion.ToString()
        Else
            lblVersion.Text = "Version " & Application.ProductVersion
        End If

        ' Both destination lists depend on a destination database name.
        If txtDestDatabase.Text <> "" Then
            LoadDepartments()
            LoadInstruments()
        End If

        ' The two annotation options can be used only while annotation conversion is checked.
        If chkConvertAnnotations.Checked Then
            chkAnnIDs.Enabled = True
            chkRotateAnnotation.Enabled = True
        Else
            chkAnnIDs.Enabled = False
            chkRotateAnnotation.Enabled = False
        End If
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Close()
    End Sub

    Private Sub grpDest_Enter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles grpDest.Enter

    End Sub

    ''' <summary>
    ''' Reloads the application list when focus leaves the source database box. The schema must also
    ''' be filled in, as at load.
    ''' </summary>
    Private Sub txtSrcDatabase_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSrcDatabase.Leave
        If txtSrcDatabase.Text <> "" AndAlso txtSchema.Text <> "" Then
            LoadApplications()
        End If
    End Sub

    Private Sub cboApplication_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboApplication.Click

    End Sub

    Private Sub cboApplication_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboApplication.Leave

    End Sub

    ''' <summary>
    ''' Copies the text boxes into My.Settings and saves them. The fields match the ones
    ''' LoadSettings reads back.
    ''' </summary>
    Sub SaveSettings()
        My.Settings.SourceData = txtSrcDatabase.Text
        My.Settings.DestServer = txtDestSql.Text
        My.Settings.DestDatabase = txtDestDatabase.Text
        My.Settings.SrcServer = txtSrcSql.Text
        My.Settings.LogPath = txtLog.Text
        My.Settings.DataLocation = txtSrcDataFolder.Text
        My.Settings.DBSchema = txtSchema.Text
        My.Settings.Save()
        MessageBox.Show("Server settings were successfully saved", "Settings Saved", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Application.DoEvents()
    End Sub

    Sub LoadSettings()
        ' Purpose:  Loads the source and destination settings
        txtSrcDatabase.Text = My.Settings.SourceData
        txtDestSql.Text = My.Settings.DestServer
        txtDestDatabase.Text = My.Settings.DestDatabase
        txtSrcSql.Text = My.Settings.SrcServer
        txtLog.Text = My.Settings.LogPath
        txtSrcDataFolder.Text = My.Settings.DataLocation
        txtSchema.Text = My.Settings.DBSchema
    End Sub

    Private Sub linkSettings_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles linkSettings.LinkClicked
        SaveSettings()
    End Sub

    ''' <summary>
    ''' dlgFolder is shared by the log and image folder buttons; each button copies the chosen path
    ''' into its own text box.
    ''' </summary>
    Private Sub btnLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLog.Click
        If dlgFolder.ShowDialog = Windows.Forms.DialogResult.OK Then
            txtLog.Text = dlgFolder.SelectedPath
        End If
    End Sub

    Private Sub btnSrcImages_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSrcImages.Click
        If dlgFolder.ShowDialog = Windows.Forms.DialogResult.OK Then
            txtSrcImages.Text = dlgFolder.SelectedPath
        End If
    End Sub


    ''' <summary>
    ''' Returns the DocID for a document number on the caller's connection. When no row matches,
    ''' ExecuteScalar returns Nothing, Nothing &amp; "" is "", and Val gives 0.
    ''' </summary>
    Function GetDocID(ByVal con As OleDbConnection, ByVal DocNum As String) As Integer
        Dim cmd As OleDbCommand = New OleDbCommand
        cmd.Connection = con
        Dim sSQL As String
        sSQL = "SELECT DocID FROM Documents WHERE DocNumber = ?"
        cmd.CommandText = sSQL
        cmd.Parameters.AddWithValue("@DocNumber", DocNum & "")
        GetDocID = Val(cmd.ExecuteScalar() & "")
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' The DocID is written into the SQL as a number and the file name is bound as a parameter.
    ''' With no return type declared, the function returns Object, holding an Integer that is 0 when
    ''' nothing matches.
    ''' </summary>
    Function GetImageID(ByVal con As OleDbConnection, ByVal DocID As Integer, ByVal ImageName As String)
        Dim cmd As OleDbCommand = New OleDbCommand
        cmd.Connection = con
        Dim sSQL As String
        Dim iImageID As Integer
        sSQL = "SELECT ImageID FROM Images WHERE DocId = " & DocID & " AND FileName = ?"
        cmd.CommandText = sSQL
        cmd.Parameters.AddWithValue("@FileName", ImageName & "")
        iImageID = Val(cmd.ExecuteScalar() & "")
        GetImageID = iImageID
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Finds a city's ID, or inserts the city and reads back the ID the table assigned. A name seen
    ''' for the first time takes three statements; a known name takes one.
    ''' </summary>
    Function GetCityID(ByVal con As OleDbConnection, ByVal City As String) As Integer
        Dim cmd As OleDbCommand = New OleDbCommand
        cmd.Connection = con
        Dim sSQL As String
        ' The name is embedded as a quoted literal, so it goes through SqlSafe each time it is put
        ' into SQL.
        sSQL = "SELECT CityID FROM Cities WHERE CityName = '" & SqlSafe(City) & "'"
        cmd.CommandText = sSQL
        GetCityID = Val(cmd.ExecuteScalar() & "")
        ' 0 means no row was found, because Val("") is 0.
        If GetCityID = 0 Then
            sSQL = "INSERT INTO Cities ([CityName]) VALUES ('" & SqlSafe(City) & "')"
            cmd.CommandText = sSQL
            cmd.ExecuteNonQuery()
            sSQL = "SELECT CityID FROM Cities WHERE CityName = '" & SqlSafe(City) & "'"
            cmd.CommandText = sSQL
            GetCityID = Val(cmd.ExecuteScalar() & "")
        End If
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Works like GetCityID, but a subdivision is matched by both CityID and name. The same name
    ''' under two cities gets two rows.
    ''' </summary>
    Function GetSubID(ByVal con As OleDbConnection, ByVal CityID As Integer, ByVal SubName As String) As Integer
        Dim cmd As OleDbCommand = New OleDbCommand
        cmd.Connection = con
        Dim sSQL As String
        sSQL = "SELECT SubdivisionID FROM Subdivisions WHERE CityID = " & CityID & " AND SubdivisionName = '" & SqlSafe(SubName) & "'"
        cmd.CommandText = sSQL
        GetSubID = Val(cmd.ExecuteScalar() & "")
        If GetSubID = 0 Then
            sSQL = "INSERT INTO Subdivisions (CityID, SubdivisionName) VALUES (" & CityID & ", '" & SqlSafe(SubName) & "')"
            cmd.CommandText = sSQL
            cmd.ExecuteNonQuery()
            sSQL = "SELECT SubdivisionID FROM Subdivisions WHERE CityID = " & CityID & " AND SubdivisionName = '" & SqlSafe(SubName) & "'"
            cmd.CommandText = sSQL
            GetSubID = Val(cmd.ExecuteScalar() & "")
        End If
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Runs a full conversion. It resets mWarning, disables the form, opens the log and both
    ''' connections, calls the converters, writes the end entry and restores the form.
    ''' </summary>
    Sub Convert()
        Dim cnSrc As OleDbConnection = New OleDbConnection
        Dim cnDest As OleDbConnection = New OleDbConnection
        Dim sSrc As String = txtSrcSql.Text
        Dim sSourceData As String = txtSrcDatabase.Text
        Dim sSourceFolder As String = txtSrcDataFolder.Text
        Dim sDest As String = txtDestSql.Text
        Dim sDestData As String = txtDestDatabase.Text
        Dim sLog As String = txtLog.Text
        ' Each path gets a trailing backslash, so "C:\Logs" becomes "C:\Logs\" and the log file is
        ' C:\Logs\log.txt.
        If Not sSourceData.EndsWith("\") Then sSourceData += "\"
        If Not sSourceFolder.EndsWith("\") Then sSourceFolder += "\"
        If Not sLog.EndsWith("\") Then sLog += "\"


        ' A warning left by an earlier run must not hold back this run's end entry and message.
        mWarning = False
        ' Cursor and form state are set before any database work and restored only at the end.
        Me.Cursor = Cursors.WaitCursor
        SetFormState(False)

        ' Append mode adds each run to the end of log.txt and creates the file if it is absent.
        ' mLogWriter must exist before the first WriteLogEntry.
        mLogFile = New FileStream(sLog & "log.txt", FileMode.Append)
        mLogWriter = New StreamWriter(mLogFile)

        WriteLogEntry("Begin conversion [" & Now.ToShortDateString & " " & Now.ToLongTimeString & "]")

        cnSrc.ConnectionString = GetSrcConStr()
        ' Neither open is guarded, so a connection failure leaves the form disabled and the wait
        ' cursor showing.
        cnSrc.open()
        cnDest.ConnectionString = GetConStr
        cnDest.open()

        ' The tests are separate Ifs on the exact combo text, so at most one converter runs.
        If cboApplication.Text = "PLATS" Then
            WriteLogEntry("Converting images and data for Plats...")
            ConvertPlats(cnSrc, cnDest)
        End If

        If cboApplication.Text = "CRN_REC" Then
            WriteLogEntry("Converting images and data for Corner Records...")
            ConvertCornerRec(cnSrc, cnDest)
        End If

        If cboApplication.Text = "TRACT" Then
            WriteLogEntry("Converting images and data for Tracts...")
            ConvertGrantorGranteeIndex(cnSrc, cnDest)
        End If

        If cboApplication.Text = "REAL" Then
            WriteLogEntry("Converting images and data for Real Estate...")
            ConvertReal(cnSrc, cnDest)
        End If

        If cboApplication.Text = "REAL_ARCHIVE" Then
            WriteLogEntry("Converting images and data for Real Estate Archives...")
            ConvertRealArchive(cnSrc, cnDest)
        End If

        ' REAL_ARCHIVE2 uses the same converter as REAL_ARCHIVE; only the log text differs.
        If cboApplication.Text = "REAL_ARCHIVE2" Then
            WriteLogEntry("Converting images and data for additional Real Estate Archives...")
            ConvertRealArchive(cnSrc, cnDest)
        End If

        If cboApplication.Text = "MISC" Then
            WriteLogEntry("Converting images and data for Misc...")
            ConvertMisc(cnSrc, cnDest)
        End If

        If cboApplication.Text = "UCC" Then
            WriteLogEntry("Converting images and data for UCC...")
            ConvertUCC(cnSrc, cnDest)
        End If

        If cboApplication.Text = "WARD_COUNTY" Then
            WriteLogEntry("Converting images and data for Elm County...")
            ConvertWard(cnSrc, cnDest)
        End If

        If cboApplication.Text = "GRANTOR-GRANTEE" Then
            WriteLogEntry("Converting images and data for Grantor-Grantee...")
            ConvertGrantorGrantee(cnSrc, cnDest)
        End If

        ' Any non-blank application also runs ConvertImages from source to destination, after its
        ' specific converter.
        If cboApplication.Text <> "" Then
            WriteLogEntry("Converting FIDLAR images and data...")
            ConvertImages(cnSrc, cnDest)
        End If

        ' Unlike the call above, this one passes the destination connection for both arguments.
        If chkImages.Checked = True Then
            WriteLogEntry("Converting Images...")
            ConvertImages(cnDest, cnDest)
        End If

        ' When mWarning is set, no end entry is logged and no completion message is shown; the
        ' log is closed either way, so the next run can open it again.
        If Not mWarning Then
            WriteLogEntry("End conversion [" & Now.ToShortDateString & " " & Now.ToLongTimeString & "]" & NewLine & NewLine)
        End If
        ' Flushing before Close writes the buffered entries to log.txt before the file is
        ' released.
        mLogWriter.Flush()
        mLogWriter.Close()
        If Not mWarning Then
            UpdateStatus("Conversion complete!", True)
            MessageBox.Show("Done!")
        End If

        Me.Cursor = Cursors.Default
        SetFormState(True)
        ' The connections are closed only after the form is enabled again.
        cnDest.Close()
        cnDest.Dispose()
        cnSrc.Close()
        cnSrc.Dispose()
    End Sub

End Class
