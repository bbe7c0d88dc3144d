' Migrates records from a legacy store into the destination database through three methods that
' share the same pattern: read source rows with one command, then write rows one at a time with a
' second command on the destination connection. ConvertInstruments and ConvertSubdivisions fill
' the Instruments and Subdivisions lookup tables. ConvertPlats builds Documents, EventLog,
' DocInstruments, DeptInstruments, Legals and Images rows for each source document, and copies or
' moves each page image into a department and date folder tree. ConvertPlats looks up cities and
' subdivisions by name through GetCityID and GetSubID, so the lookup methods should run before it.
' Form controls supply the folder ids, department, instrument type, record date, subfolder name
' and copy mode.
Imports System.IO
Imports System.Data.OleDb
Imports System.Data.Odbc

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Inserts one active Instruments row, marked as a document type that cannot be released, for
    ''' each distinct non-empty InstrumentType in the source text table; it does not check for
    ''' existing rows, so running it twice duplicates them.
    ''' </summary>
    Public Sub ConvertInstruments(ByVal conSrc As OdbcConnection, ByVal conDest As OleDbConnection)
        Dim ctlSrc As New OdbcCommand()
        Dim ctlDest As New OleDbCommand()
        ctlSrc.Connection = conSrc
        ctlDest.Connection = conDest

        Dim strSQL As String = "SELECT DISTINCT [InstrumentType] FROM ae_dt1.txt WHERE [InstrumentType] <> ''"
        ctlSrc.CommandText = strSQL
        Dim drSrc As OdbcDataReader = ctlSrc.ExecuteReader()
        Do While drSrc.Read()
            Dim strName As String
            ' Concatenating with an empty string turns a DBNull value into an empty string before
            ' Replace, so null cells do not throw.
            strName = (drSrc("InstrumentType") & "").Replace("'", "") ' Remove ' if they are contained in the string
            ' A value made of a single space is stored under the name UNKNOWN instead.
            If ("" & strName) = " " Then strName = "UNKNOWN"
            UpdateStatus("Converting Instrument type " & strName, False)
            strSQL = "INSERT INTO Instruments ([Name], [IsDocumentType], [Active], [CanRelease]) " & _
                     "Values ('" & SqlSafe(strName) & "', " & 1 & ", " & 1 & ", " & 0 & ")"
            ctlDest.CommandText = strSQL
            ctlDest.ExecuteNonQuery()
        Loop
        ' The reader is closed before its command is disposed; both commands are created here and
        ' owned by this method.
        drSrc.Close()
        ctlSrc.Dispose()
        ctlDest.Dispose()
    End Sub

    ''' <summary>
    ''' Inserts one Subdivisions row per distinct Subdivision value in the source text table, with
    ''' no city link and no duplicate check.
    ''' </summary>
    Public Sub ConvertSubdivisions(ByVal conSrc As OdbcConnection, ByVal condest As OleDbConnection)
        Dim ctlSrc As New OdbcCommand()
        Dim ctlDest As New OleDbCommand()
        ctlSrc.Connection = conSrc
        ctlDest.Connection = condest

        Dim strSQL As String = "SELECT DISTINCT [Subdivision] FROM ae_dt1.txt"
        ctlSrc.CommandText = strSQL
        Dim drSrc As OdbcDataReader = ctlSrc.ExecuteReader()
        Do While drSrc.Read()
            Dim strName As String
            strName = (drSrc("Subdivision") & "").Replace("'", "") ' Remove any ' if contained in the string
            UpdateStatus("Converting Subdivision " & strName, False)

            ' A single-space value is skipped, so it produces a status message but no row.
            If strName <> " " Then
                strSQL = "INSERT INTO Subdivisions ([SubdivisionName]) Values ('" & SqlSafe(strName) & "')"
                ctlDest.CommandText = strSQL
                ctlDest.ExecuteNonQuery()
            End If
        Loop
        drSrc.Close()
        ctlSrc.Dispose()
        ctlDest.Dispose()
    End Sub

    ''' <summary>
    ''' Walks every source document row, creates the destination records for documents not yet
    ''' present by DocNumber, then converts each page image of the document whether or not it was
    ''' new. Existing documents keep their rows, but their images are still copied and any missing
    ''' Images rows are added, so the method can be rerun.
    ''' </summary>
    Public Sub ConvertPlats(ByVal conSrc As OleDbConnection, ByVal condest As OleDbConnection)
        Dim ctlSrc As New OleDbCommand()
        Dim ctlSrcImg As New OleDbCommand()
        Dim ctlSrcImg2 As New OleDbCommand()
        Dim ctlDest As New OleDbCommand()
        Dim axAnn As New AXAnnotations()
        Dim drSrc As OleDbDataReader
        Dim drSrcImg As OleDbDataReader
        Dim dtInstruments As DataTable
        Dim lngDocID As Integer
        Dim foundDocID As Integer
        Dim lngCityID As Integer
        Dim lngDeptID As Integer
        Dim lngSubdivisionID As Integer
        Dim lngSrcDocID As Integer
        Dim strDocNumberEntry As String = String.Empty
        Dim strDocNumber As String
        Dim strInstrumentType As String
        Dim strRecordDate As String
        Dim lngNumPages As Integer
        Dim lngObjectID As Integer
        Dim intFolder1 As Integer
        Dim intFolder2 As Integer
        Dim lngImageID As Integer
        Dim intPageNumber As Integer
        Dim lngInstrumentID As Integer
        Dim lngDepartmentInstrumentsID As Integer
        Dim strAnnPath As String
        Dim strSrcFolder As String
        Dim strImagePath As String
        Dim strDeptFolder As String
        Dim strRelativePath As String
        Dim strSubFolderName As String
        Dim strResourcePath As String
        Dim strDest As String
        Dim strPageNumber As String
        Dim dtRecordDate As Date
        Dim strRecBook As String
        Dim strRecPage As String
        Dim strSQL As String
        Dim blnCopyFailed As Boolean
        Dim strFileNumber As String
        Dim strSec As String
        Dim strImageFileName As String
        Dim strSubdivision As String
        Dim strCityCode As String
        Dim strTwp As String
        Dim strRge As String
        Dim strNotes As String
        Dim drImg As DirectoryInfo
        Dim fiPath As FileInfo

        ' Get the image source path
        If txtSrcImages.Text <> "" Then intFolder1 = Val(txtSrcImages.Text & "") Else intFolder1 = 1

        ' Get the annotation source path
        If txtAnnPath.Text <> "" Then intFolder2 = Val(txtAnnPath.Text & "") Else intFolder2 = 2

        ' The DocNumber entry is read here but is not used later in this method.
        strDocNumberEntry = txtDocNumber.Text & String.Empty

        ctlSrc.Connection = conSrc
        ctlSrcImg.Connection = conSrc
        ctlSrcImg2.Connection = conSrc
        ctlDest.Connection = condest

        strInstrumentType = cboInstruments.Text
        ' The instrument table is loaded once and reused for every document; it is reloaded only
        ' when a new instrument is inserted.
        dtInstruments = GetInstruments(condest)

        ' strRecordDate is a String holding a converted Date, so its format follows the current
        ' culture; it feeds both RecordDateTime and the destination folder date.
        If IsDate(txtDate.Text) Then strRecordDate = DateValue(txtDate.Text) Else strRecordDate = DateValue("1/1/1908")

        strSubFolderName = txtImageFolderName.Text & String.Empty
        ' An empty folder-name box falls back to PLATS, which becomes part of the source image
        ' path built per document.
        If String.IsNullOrEmpty(strSubFolderName) Then strSubFolderName = "PLATS" Else strSubFolderName = txtImageFolderName.Text

        ' sDTname names the document table and sDLname the page table; both sit in the xtender
        ' schema of the source connection.
        strSQL = "SELECT * FROM xtender." & sDTname
        ctlSrc.CommandText = strSQL
        drSrc = ctlSrc.ExecuteReader()
        Do While drSrc.Read()
            ' DocID column
            lngSrcDocID = Val(drSrc("docid") & "")

            ' DocNumber column
            strDocNumber = Trim(drSrc("field1") & "")
            strFileNumber = ""

            strRecBook = drSrc("field2") & ""
            strRecPage = drSrc("field3") & ""
            strSec = drSrc("field4") & ""
            If Not String.IsNullOrEmpty(strSec) Then
                ' Section values are padded to two digits, so 5 becomes 05; an empty value stays
                ' empty.
                strSec = strSec.PadLeft(2, "0")
            End If
            strTwp = drSrc("field5") & ""
            ' A township or range of 0 is stored as blank in Legals.
            If strTwp = "0" Then strTwp = String.Empty
            strRge = drSrc("field6") & ""
            If strRge = "0" Then strRge = String.Empty
            strSubdivision = drSrc("field8") & ""
            strCityCode = drSrc("field7") & ""
            strNotes = drSrc("field9") & ""

            ' The city is resolved first because the subdivision lookup is scoped to that city id.
            lngCityID = GetCityID(condest, strCityCode)
            lngSubdivisionID = GetSubID(condest, lngCityID, strSubdivision)
            ' With no department selected the id is 0, which is written into Documents and used
            ' for the DeptInstruments lookup.
            If cboDepartments.Text <> "" Then
                lngDeptID = GetDeptID(condest, cboDepartments.Text)
            Else
                lngDeptID = 0
            End If
            lngNumPages = Val(drSrc("numobjects") & "")

            ' DocNumber is cut to its first 20 characters before the existence lookup, so a rerun
            ' finds the truncated value that was stored; a 25-character number keeps only its
            ' first 20.
            If strDocNumber.Length > 20 Then
                WriteLogEntry("Truncating DocNumber for doc " & strDocNumber)
                strDocNumber = strDocNumber.Substring(0, 20)
                If strFileNumber.Length > 20 Then strFileNumber = strFileNumber.Substring(0, 20)
            End If

            UpdateStatus("Converting plats for doc " & strDocNumber, False)
            foundDocID = GetDocID(condest, strDocNumber)
            lngDocID = foundDocID
            ' A zero id from GetDocID means no document has this DocNumber yet, which triggers the
            ' full insert chain below.
            If foundDocID = 0 Then
                ' Insert into documents table
                strSQL = "INSERT INTO Documents " & _
                                "(" & _
                                    "DocNumber, DepartmentID, Pages, RecordDateTime, FileNumber, CreateDateTime" & _
                                ") VALUES (" & _
                                    "'" & SqlSafe(strDocNumber) & "', " & _
                                    lngDeptID & ", " & _
                                    lngNumPages & ", " & _
                                    "'" & strRecordDate & "', " & _
                                    "'" & SqlSafe(strFileNumber) & "', " & _
                                    "'" & Now.ToShortDateString & " " & Now.ToShortTimeString & "')"
                ctlDest.CommandText = strSQL
                ' The new id is read back by DocNumber, since the insert itself returns no key.
                ctlDest.ExecuteNonQuery()
                ' Retrieve the docid for use later
                lngDocID = GetDocID(condest, strDocNumber)

                ' Get the instrumentid
                lngInstrumentID = GetInstrumentID(dtInstruments, strInstrumentType)
                ' An instrument type that the table lacks is inserted on demand, and the table is
                ' refreshed so the next lookup finds the new id.
                If lngInstrumentID = 0 Then
                    strSQL = "INSERT INTO Instruments ([Name], [IsDocumentType], [Active], [CanRelease]) " & _
                                "Values ('" & SqlSafe(strInstrumentType) & "', " & 1 & ", " & 1 & ", " & 0 & ")"
                    ctlDest.CommandText = strSQL
                    ctlDest.ExecuteNonQuery()
                    dtInstruments.Clear()
                    dtInstruments = GetInstruments(condest)
                    ' Retrieve the instrumentid for use later
                    lngInstrumentID = GetInstrumentID(dtInstruments, strInstrumentType)
                End If

                ' Log the creation of this document
                strSQL = "INSERT INTO EventLog ([Title], [UserID], [EventDateTime], [Details], [ItemType], [ItemID], [Workstation]) " & _
                            "VALUES ('Document Created', " & 1 & ", '" & Now.ToLongTimeString & " " & Now.ToShortDateString & "', " & _
                            "'Document was converted into Document Pro.', " & 2 & ", " & lngDocID & ", '" & _
                            GetMachineName() & "')"
                ' The EventLog row uses the id just read back and records the workstation name
                ' from GetMachineName.
                ctlDest.CommandText = strSQL
                ctlDest.ExecuteNonQuery()

                ' Create the DocInstrument record
                strSQL = "INSERT INTO DocInstruments ([DocID], [InstrumentID], [Book], [Page], [IsPrimary]) " & _
                                "VALUES (" & lngDocID & ", " & lngInstrumentID & ", " & _
                                "'" & SqlSafe(strRecBook) & "', '" & _
                                SqlSafe(strRecPage) & "', " & 1 & ")"
                ctlDest.CommandText = strSQL
                ctlDest.ExecuteNonQuery()

                strSQL = "SELECT DeptInstrumentID FROM DeptInstruments WHERE DeptID = " & lngDeptID & " AND " & _
                                " InstrumentID = " & lngInstrumentID
                ctlDest.CommandText = strSQL
                ' ExecuteScalar returns Nothing when no row matches, which converts to 0 and leads
                ' to the insert below, so each department and instrument pair is linked once.
                lngDepartmentInstrumentsID = ctlDest.ExecuteScalar
                If lngDepartmentInstrumentsID = 0 Then
                    ' Create the DeptInstrument record
                    strSQL = "INSERT INTO DeptInstruments (DeptID, InstrumentID) " & _
                                  "VALUES (" & lngDeptID & ", " & lngInstrumentID & ")"
                    ctlDest.CommandText = strSQL
                    ctlDest.ExecuteNonQuery()
                End If

                ' Legals stores the city and subdivision ids resolved earlier along with the text
                ' fields of this source row.
                strSQL = "INSERT INTO Legals ([DocID], [CityID], [SubdivisionID], [Twp], [Rge], [Sec], [Notes]) " & _
                                "VALUES (" & _
                                lngDocID & ", " & _
                                lngCityID & ", " & _
                                lngSubdivisionID & ", " & _
                                "'" & SqlSafe(strTwp) & "', " & _
                                "'" & SqlSafe(strRge) & "', " & _
                                "'" & SqlSafe(strSec) & "', " & _
                                "'" & SqlSafe(strNotes) & "')"
                ctlDest.CommandText = strSQL
                ctlDest.ExecuteNonQuery()
            Else
                ' The documents already exist
                WriteLogEntry("Document record exists for doc " & strDocNumber)
            End If

            ' Loop thru the sub list records
            ' Now convert the images
            strSQL = "SELECT * FROM xtender." & sDLname & " WHERE DocID = " & lngSrcDocID & " ORDER BY ObjectID"
            ctlSrcImg.CommandText = strSQL
            drSrcImg = ctlSrcImg.ExecuteReader()

            ' Get the path from options table
            strSQL = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
            ctlDest.CommandText = strSQL
            ' The resource path comes from the destination Options table and gets an Images folder
            ' appended, with a trailing backslash so the relative path can be joined directly.
            strResourcePath = ctlDest.ExecuteScalar() & "\Images\"

            ' Get the department name
            strDeptFolder = GetDeptName(condest, lngDocID)

            ' Get the folder for the image source path
            strSQL = "SELECT path FROM xtender.ae_paths WHERE pathid = " & intFolder1 'DirectoryName
            ctlSrcImg2.CommandText = strSQL
            ' The image root is the ae_paths entry for the selected id, then the subfolder name,
            ' then a folder named 0.
            strImagePath = ctlSrcImg2.ExecuteScalar() & "\" & strSubFolderName & "\0" 'DirectoryName 

            ' Get the folder for the annotation source path 
            strSQL = "SELECT path FROM xtender.ae_paths WHERE pathid = " & intFolder2 'DirectoryName 
            ctlSrcImg2.CommandText = strSQL
            strAnnPath = ctlSrcImg2.ExecuteScalar() & "\0" 'DirectoryName 
            ' The annotation path is set on the shared annotations object before any page of this
            ' document is processed.
            axAnn.AnnotationsPath = strAnnPath

            ' Build the new destination folder
            dtRecordDate = DateValue(strRecordDate) & ""
            ' The relative path nests department, year, abbreviated month name and two-digit day;
            ' the doubled backslashes in the format string produce literal backslash separators.
            strRelativePath = strDeptFolder & "\" & Format(dtRecordDate, "yyyy\\MMM\\dd")

            Do While drSrcImg.Read
                intPageNumber = Val(drSrcImg("pagenum") & "")
                ' Page numbers are padded to four digits, so page 7 becomes 0007.
                strPageNumber = intPageNumber.ToString.PadLeft(4, "0")

                lngObjectID = Val(drSrcImg("objectid") & "")
                blnCopyFailed = False

                ' Build the original image path
                strSrcFolder = strImagePath & "\" & Int(lngObjectID / 1024)

                ' The default name is the destination name, such as P123-0007.tif for DocNumber
                ' P123 and page 7, so the Images row has a name even when no file is found.
                strImageFileName = strDocNumber & "-" & intPageNumber.ToString.PadLeft(4, "0") & ".tif"

                UpdateStatus("Converting images for doc " & strDocNumber, False)

                ' Get the images associated with this doc
                If Directory.Exists(strSrcFolder) Then
                    drImg = New DirectoryInfo(strSrcFolder)
                    Dim fis As FileInfo() = drImg.GetFiles("*.bin", SearchOption.TopDirectoryOnly)
                    For Each fiPath In fis
                        ' Get the image file name
                        strImageFileName = fiPath.Name
                        ' Now compare to the object id value
                        If Val(strImageFileName) = drSrcImg("objectid") Then
                            ' Build the destination file name
                            strImageFileName = strImageFileName.Substring(0, strImageFileName.LastIndexOf("."))
                            ' The destination name always follows the DocNumber and page pattern,
                            ' regardless of the source file name.
                            strImageFileName = strDocNumber & "-" & intPageNumber.ToString.PadLeft(4, "0") & ".tif"

                            ' Build the destination path
                            strDest = strResourcePath & strRelativePath

                            ' Create the directory down to asyear/asmonth/asday
                            If Not Directory.Exists(strDest) Then Directory.CreateDirectory(strDest)

                            If File.Exists(fiPath.FullName) Then
                                ' Copy the image to the new directory
                                If radCopy.Checked Then
                                    ' In overwrite mode an existing target is replaced; a failure
                                    ' there is logged and blocks annotation conversion for that
                                    ' page.
                                    If File.Exists(strDest & "\" & strImageFileName) Then
                                        Try
                                            File.Copy(fiPath.FullName, strDest & "\" & strImageFileName, True)
                                        Catch ex As Exception
                                            WriteLogEntry("Overwriting file " & strImageFileName)
                                            blnCopyFailed = True
                                        End Try
                                    Else
                                        File.Copy(fiPath.FullName, strDest & "\" & strImageFileName, True)
                                    End If
                                ElseIf radCopySkip.Checked Then
                                    Try
                                        ' Without the overwrite flag File.Copy throws when the
                                        ' target exists, so existing files are kept and the page
                                        ' is marked as failed.
                                        File.Copy(fiPath.FullName, strDest & "\" & strImageFileName)
                                    Catch ex As Exception
                                        WriteLogEntry(strImageFileName & " image file already exists")
                                        blnCopyFailed = True
                                    End Try
                                Else
                                    Try
                                        ' Move mode removes the source file; File.Move throws if
                                        ' the target already exists, which leaves the source in
                                        ' place.
                                        File.Move(fiPath.FullName, strDest & "\" & strImageFileName)
                                    Catch ex As Exception
                                        WriteLogEntry(strImageFileName & " image file already exists")
                                        blnCopyFailed = True
                                    End Try
                                End If

                                ' Annotations are applied to the destination file only when the
                                ' copy or move above placed it.
                                If chkConvertAnnotations.Checked AndAlso Not blnCopyFailed Then
                                    Try
                                        axAnn.AddAnnotations(lngObjectID, strDest & "\" & strImageFileName, True)
                                    Catch ex As Exception
                                        WriteLogEntry(strDocNumber & "> Error converting annotations: " & fiPath.FullName)
                                    End Try
                                End If
                            Else
                                WriteLogEntry(strDocNumber & "> File not found: " & fiPath.FullName)
                            End If
                            ' Only the first .bin file whose number matches is used for a page.
                            Exit For
                        Else
                            ' A non-matching file restores the destination name, so the name stays
                            ' correct for the Images row after the loop.
                            strImageFileName = strDocNumber & "-" & intPageNumber.ToString.PadLeft(4, "0") & ".tif"
                        End If
                    Next
                Else
                    WriteLogEntry("File not found for doc " & strDocNumber)
                End If

                ' Save the image's information into the DB
                lngImageID = GetImageID(condest, lngDocID, strImageFileName)
                If lngImageID = 0 Then
                    strSQL = "INSERT INTO Images ([DocID], [RelativePath], [FileName], [PageNumber]) " & _
                                    "VALUES (" & _
                                    lngDocID & ", " & _
                                    "'" & SqlSafe(strRelativePath) & "', " & _
                                    "'" & SqlSafe(strImageFileName) & "', " & _
                                    intPageNumber & ")"
                    ctlDest.CommandText = strSQL
                    ctlDest.ExecuteNonQuery()
                Else
                    WriteLogEntry("Image table record exists for FileName " & strImageFileName)
                End If
            Loop
            ' Each page reader is closed before the next document opens a new one on the same
            ' command.
            drSrcImg.Close()
        Loop
        drSrc.Close()

        ' All four commands are disposed only after the outer reader finishes; the connections
        ' belong to the caller and stay open.
        ctlSrc.Dispose()
        ctlSrcImg.Dispose()
        ctlSrcImg2.Dispose()
        ctlDest.Dispose()

    End Sub

End Class
