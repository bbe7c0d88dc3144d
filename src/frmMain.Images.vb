' Two routines copy scanned page images from an older archive's folder tree into a new archive and
' record each page in the destination database. Each reads one source row per page, finds the
' page's .bin file by its numeric object ID, and looks up the matching destination document,
' creating it along with its instrument, event log and DocInstruments rows when it is missing. The
' file is then copied or moved into a department\year\month\day folder as docnumber-page.tif,
' annotations are optionally carried over, and an Images row is added. ConvertOtherImages takes
' the record date and instrument from each source row. ConvertImages takes them from the form, and
' adds a table-name prefix, nested folder search and separate annotation IDs.
Imports System.Data.OleDb
Imports System.IO
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Walks every page row of the source join in reader order, handling at most one image file per
    ''' row, and leaves rows whose folder or file is missing untouched apart from the status update.
    ''' </summary>
    Sub ConvertOtherImages(ByVal conSrc As OleDbConnection, ByVal conDest As OleDbConnection)
        Dim cmdTemp As New OleDbCommand
        Dim cmdTemp2 As New OleDbCommand
        Dim cmdSrc As New OleDbCommand
        Dim cmdEventLog As New OleDbCommand
        Dim daTemp As OleDbDataAdapter
        Dim rdrTemp As OleDbDataReader
        Dim dtTemp As DataTable
        Dim drTemp As DataRow
        Dim sTemp As String
        Dim sDeptName As String
        Dim sTemp3 As String
        Dim sTemp4 As String
        Dim sTemp5 As String
        Dim sTemp6 As String
        Dim sTemp7 As String
        Dim sTemp8 As String
        Dim iTemp As Integer
        Dim dTemp As Date
        Dim iDocID As Integer
        Dim iSchemaPathID As Integer
        Dim iDeptID As Integer
        Dim iCabinetID As Integer
        Dim iInstrumentID As Integer
        Dim iCurDocID As Integer = 0
        Dim sSourceAppPath As String
        Dim sDestAppPath As String
        Dim sDeptPath As String
        Dim sInstrumentName As String
        Dim sDocNumber As String
        Dim sLinkItemID As String
        Dim iPageNum As Integer
        Dim iImgCnt As Integer
        Dim sImgPath As String
        Dim sSearchPath As String
        Dim sDestFileName As String
        Dim sDestRelativePath As String
        Dim sAnnPath As String
        Dim dTemp2 As Date
        Dim bFileExists As Boolean
        Dim bCopyFailed As Boolean
        Dim oAnnotations As New AXAnnotations
        Dim iAnnFileID As Integer
        Dim iObjectID As Integer
        Dim iAnnOneImage As Integer

        daTemp = New OleDbDataAdapter

        dtTemp = New DataTable

        iSchemaPathID = Val(txtSrcImages.Text & "")
        iAnnOneImage = Val(txtAnnPath.Text & "")

        ' Source reads (cmdTemp2, cmdSrc) and destination writes (cmdTemp, cmdEventLog) are split
        ' across the two connections, and the reader on cmdTemp2 stays open for the whole loop
        ' while the other commands run.
        cmdTemp2.Connection = conSrc
        cmdTemp.Connection = conDest
        cmdSrc.Connection = conSrc
        cmdEventLog.Connection = conDest

        'Gets the path to the new application
        sTemp = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        cmdTemp.CommandText = sTemp
        ' The trailing "\Images\" lets a relative folder such as "Land\2005\Feb\03" be appended
        ' directly later on.
        sDestAppPath = cmdTemp.ExecuteScalar() & "\Images\"

        'Gets the document base location of the old application
        sTemp = "SELECT path FROM ae_paths WHERE pathid = 1"
        cmdTemp2.CommandText = sTemp
        ' Object-ID subfolders are appended to this base with another backslash, giving for
        ' example base\RECORDER\0\2.
        sSourceAppPath = cmdTemp2.ExecuteScalar() & "\RECORDER\0"

        sTemp = "SELECT path FROM ae_paths WHERE pathid = 2"
        cmdTemp2.CommandText = sTemp
        sAnnPath = cmdTemp2.ExecuteScalar() & "\RECORDER\0"

        ' The annotation source is set once, before any AddAnnotations call in the loop.
        oAnnotations.AnnotationsPath = sAnnPath

        ' The query yields one row per page, and numobjects is the page count stored on the
        ' document.
        sTemp = "Select ae_dt1.DocNumber, RecordDate, InstrumentType, numobjects, ae_dt1.DocID, pagenum, objectid  FROM ae_dl1 INNER JOIN ae_dt1 ON ae_dl1.docid = ae_dt1.DocID"
        cmdTemp2.CommandText = sTemp

        rdrTemp = cmdTemp2.ExecuteReader

        While rdrTemp.Read
            ' Appending "" turns a null DocNumber into an empty string instead of raising an
            ' error.
            sDocNumber = rdrTemp.Item("DocNumber") & ""
            iPageNum = rdrTemp.Item("pagenum")
            iObjectID = rdrTemp.Item("objectid")
            sInstrumentName = rdrTemp.Item("InstrumentType") & ""
            ' The time part of RecordDate is dropped, so the date only picks the day folder. A
            ' RecordDate that is not a date falls back to 1/1/1900, as for a new document below.
            If IsDate(rdrTemp.Item("RecordDate")) Then dTemp = DateValue(rdrTemp.Item("RecordDate")) & "" Else dTemp = DateValue("1/1/1900")
            ' iImgCnt is written to Documents.Pages only the first time a document is met in a run
            ' of its rows.
            iImgCnt = rdrTemp.Item("numobjects")

            bCopyFailed = False
            ' Integer division by 1024 selects the bucket folder; object ID 3000 gives Int(2.93) =
            ' 2, so the search runs in base\RECORDER\0\2.
            sSearchPath = sSourceAppPath & "\" & CType(Int(iObjectID / 1024), String)

            UpdateStatus("Converting images for doc " & sDocNumber, False)
            If Directory.Exists(sSearchPath) Then
                Dim sFile As FileInfo
                ' Only the bucket folder itself is scanned for .bin files here, never its
                ' subfolders.
                For Each sFile In (New DirectoryInfo(sSearchPath)).GetFiles("*.bin", SearchOption.TopDirectoryOnly)
                    sDestFileName = sFile.Name
                    ' Val reads the leading number of the file name, so "3000.bin" matches object
                    ' ID 3000.
                    If Val(sDestFileName) = rdrTemp.Item("objectid") Then
                        ' The extension is stripped, but the name is replaced by the
                        ' docnumber-page form before it is used.
                        sDestFileName = sDestFileName.Substring(0, sDestFileName.LastIndexOf("."))

                        'Gets the doc id or creates a new doc if one doesn't exist
                        iDocID = GetDocID(conDest, sDocNumber)

                        'This determines if a document id needs to be created.
                        If iDocID = 0 Then

                            ' The department comes from the form, so every document created in a
                            ' run goes under the same department.
                            sDeptPath = cboDepartments.Text & ""

                            ' With the department box empty, iDeptID is not reassigned and keeps 0
                            ' or the value an earlier document set.
                            If cboDepartments.Text <> "" Then
                                iDeptID = GetDeptID(conDest, sDeptPath)
                            End If

                            If IsDate(rdrTemp.Item("RecordDate")) Then
                                dTemp = DateValue(rdrTemp.Item("RecordDate")) & ""
                            Else
                                dTemp = DateValue("1/1/1900")
                            End If

                            ' The document is inserted first, and its new DocID is then read back
                            ' by document number, because the other inserts need that ID.
                            sTemp = "INSERT INTO Documents (DocNumber, DepartmentID, RecordDateTime, CreateDateTime) VALUES ('" & SqlSafe(sDocNumber) & "', " & _
                                    iDeptID & ", '" & dTemp & "', '" & Now.ToShortDateString & " " & Now.ToShortTimeString & "')"
                            cmdTemp.CommandText = sTemp
                            Try
                                cmdTemp.ExecuteNonQuery()

                                'Adds the instrument if it doesn't exist in the database.
                                iDocID = GetDocID(conDest, sDocNumber)
                                ' A zero instrument ID means the name is not yet in Instruments,
                                ' so it is inserted and its ID read back once more.
                                iInstrumentID = GetInstrumentID(conDest, sInstrumentName)

                                If iInstrumentID = 0 Then
                                    sTemp = "INSERT INTO Instruments ([Name], [IsDocumentType], [Active], [CanRelease]) Values ('" & _
                                             SqlSafe(sInstrumentName) & "', " & 1 & ", " & 1 & ", " & 0 & ")"
                                    cmdTemp.CommandText = sTemp
                                    cmdTemp.ExecuteNonQuery()

                                    iInstrumentID = GetInstrumentID(conDest, sInstrumentName)

                                End If

                                'Adds the event log entry
                                If cboApplication.Text = "REAL_EST" Then
                                    ' For the REAL_EST application, the book value is read from
                                    ' field2 of the source row whose field1 equals the document
                                    ' number, and an empty string is used when nothing is found.
                                    sTemp = "SELECT field2 FROM xtender.ae_dt2 WHERE field1 = '" & SqlSafe(sDocNumber) & "'"
                                    cmdSrc.CommandText = sTemp
                                    sTemp = cmdSrc.ExecuteScalar() & ""
                                Else
                                    sTemp = ""
                                End If

                                ' The event log SQL is built in sTemp3 so that sTemp keeps the
                                ' book value until the DocInstruments insert below. UserID 1 and
                                ' ItemType 2 are fixed.
                                sTemp3 = "INSERT INTO EventLog ([Title], [UserID], [EventDateTime], [Details], [ItemType], [ItemID], [Workstation]) VALUES ('Document Created', " & _
                                         1 & ", '" & Now.ToLongTimeString & " " & Now.ToShortDateString & "', " & _
                                         "'Document was converted into Document Pro.', " & 2 & ", " & _
                                         iDocID & ", '" & GetMachineName() & "')"

                                ' cmdEventLog runs on the destination connection, so the
                                ' EventLog row is written to the new system.
                                cmdEventLog.CommandText = sTemp3
                                cmdEventLog.ExecuteNonQuery()

                                'Creates the document instrument
                                sTemp = "INSERT INTO DocInstruments ([DocID], [InstrumentID], [Book], [IsPrimary]) VALUES (" & _
                                          iDocID & ", " & iInstrumentID & ", '" & SqlSafe(sTemp) & "', " & 1 & ")"
                                ' The book value is passed through SqlSafe, the same as the
                                ' document and instrument names.
                                cmdTemp.CommandText = sTemp
                                cmdTemp.ExecuteNonQuery()

                                WriteLogEntry("Document " & sDocNumber & " added for image " & sFile.Name)

                            Catch ex As Exception
                                WriteLogEntry("Could not complete document creation for document " & sDocNumber)
                                ' The page is left where it is, with no Images row, for a document
                                ' that could not be completed.
                                Exit For
                            End Try
                        End If

                        ' The page number is zero-padded to four digits, so document A123, page 7
                        ' becomes A123-0007.tif. Pages of five or more digits are not cut.
                        sDestFileName = sDocNumber & "-" & iPageNum.ToString.PadLeft(4, "0"c) & ".tif"
                        ' The department folder is read from the destination for both new and
                        ' existing documents, while the date part always comes from the source
                        ' RecordDate.
                        sDeptName = GetDeptName(conDest, iDocID)
                        ' In the format string, "\\" gives a literal backslash, so 3 Feb 2005
                        ' formats as "2005\Feb\03" (month abbreviation per culture), giving a
                        ' folder such as "Land\2005\Feb\03".
                        sTemp3 = sDeptName & "\" & Format(dTemp, "yyyy\\MMM\\dd")
                        sTemp4 = sDestAppPath & sTemp3

                        ' Pages is updated only when the document differs from the previous page's
                        ' document, so consecutive rows of one document cause a single update. A
                        ' failure is logged and the page still goes on.
                        If iCurDocID <> iDocID Then
                            sTemp = "UPDATE Documents Set Pages = " & iImgCnt & " WHERE DocID = " & iDocID
                            cmdTemp.CommandText = sTemp
                            Try
                                cmdTemp.ExecuteNonQuery()
                            Catch exVersion As Exception
                                WriteLogEntry("Couldn't increment pages for " & sDocNumber)
                            End Try

                            iCurDocID = iDocID
                        End If

                        ' CreateDirectory builds every missing level of the
                        ' department\year\month\day path in one call.
                        If Not Directory.Exists(sTemp4) Then
                            Directory.CreateDirectory(sTemp4)
                        End If

                        'Moves the file into the archive
                        If File.Exists(sFile.FullName) Then

                            ' Three modes follow. Copy overwrites an existing target, copy-skip
                            ' fails and logs when the target exists, and anything else moves the
                            ' source file, which fails when the target exists.
                            If radCopy.Checked Then
                                If File.Exists(sTemp4 & "\" & sDestFileName) Then
                                    Try
                                        File.Copy(sFile.FullName, sTemp4 & "\" & sDestFileName, True)
                                    Catch exMoveOverwrite As Exception
                                        WriteLogEntry("Overwriting file " & sDestFileName)
                                        bCopyFailed = True
                                    End Try
                                Else
                                    ' With no target yet, an exception from this copy is not
                                    ' caught here and ends the whole routine.
                                    File.Copy(sFile.FullName, sTemp4 & "\" & sDestFileName, True)
                                End If
                            ElseIf radCopySkip.Checked Then
                                Try
                                    ' Without the overwrite flag, File.Copy throws when the target
                                    ' exists, so an existing image is kept and bCopyFailed blocks
                                    ' the annotation and Images steps.
                                    File.Copy(sFile.FullName, sTemp4 & "\" & sDestFileName)
                                Catch exMoveSkipIfExists As Exception
                                    WriteLogEntry(sDestFileName & " image file already exists")
                                    bCopyFailed = True
                                End Try
                            Else
                                Try
                                    ' Moving removes the .bin from the source tree, so a later run
                                    ' with the same rows finds no file for this page.
                                    File.Move(sFile.FullName, sTemp4 & "\" & sDestFileName)
                                Catch ex As Exception
                                    WriteLogEntry(sDestFileName & " image file already exists")
                                    bCopyFailed = True
                                End Try
                            End If

                            'Moves the annotations into the archive
                            If chkConvertAnnotations.Checked AndAlso Not bCopyFailed Then
                                Try
                                    ' Annotations are keyed by the object ID and always called
                                    ' with True for the third argument. Their errors are logged
                                    ' without affecting the Images row.
                                    oAnnotations.AddAnnotations(iObjectID, sTemp4 & "\" & sDestFileName, True)
                                Catch exAnn As Exception
                                    WriteLogEntry(sDocNumber & "> Error converting annotations for " & sFile.FullName & ": " & exAnn.ToString)
                                End Try
                            End If
                        Else
                            WriteLogEntry(sDocNumber & "> File not found: " & sFile.FullName)
                        End If

                        ' A page whose copy or move failed gets no Images row, so a page already
                        ' converted is not recorded twice. A source file that vanished mid-scan
                        ' still gets a row.
                        If Not bCopyFailed Then
                            'Inserts the image id
                            sTemp = "INSERT INTO Images ([DocID], [RelativePath], [FileName], [PageNumber]) VALUES (" & _
                                    iDocID & ", '" & SqlSafe(sTemp3) & "', '" & SqlSafe(sDestFileName) & "', " & iPageNum & ")"
                            cmdTemp.CommandText = sTemp
                            cmdTemp.ExecuteNonQuery()
                        Else
                            'Do nothing- the image already exists
                        End If

                        ' Only the first matching file is used per row, so any duplicate file with
                        ' the same object ID is ignored.
                        Exit For
                    End If
                    ' Reached only for files that do not match, this keeps the form responsive
                    ' while large folders are scanned.
                    Application.DoEvents()
                Next
            End If
        End While

        cmdTemp.Dispose()
        cmdTemp2.Dispose()
        cmdSrc.Dispose()
        cmdEventLog.Dispose()
        ' The reader is closed after the commands are disposed. No Try/Finally surrounds the loop,
        ' so an unhandled error skips this cleanup.
        rdrTemp.Close()

    End Sub

    ''' <summary>
    ''' Follows the same page loop as ConvertOtherImages, but table names carry an optional prefix
    ''' and the instrument and record date for new documents come from the form. Annotations may
    ''' also be looked up by annoteid, and files may be searched in nested folders.
    ''' </summary>
    Sub ConvertImages(ByVal conSrc As OleDbConnection, ByVal conDest As OleDbConnection)
        Dim cmdTemp As New OleDbCommand
        Dim cmdTemp2 As New OleDbCommand
        Dim cmdSrc As New OleDbCommand
        Dim cmdEventLog As New OleDbCommand
        Dim daTemp As OleDbDataAdapter
        Dim rdrTemp As OleDbDataReader
        Dim dtTemp As DataTable
        Dim drTemp As DataRow
        Dim sTemp As String
        Dim sDeptName As String    'Keeps track of the dept name
        Dim sBook As String    'Keeps track of the book/volume/case
        Dim sDestFolder As String
        Dim sPage As String
        Dim sTemp8 As String
        Dim iTemp As Integer
        Dim dTemp As Date
        Dim iDocID As Integer
        Dim iSchemaPathID As Integer
        Dim iDeptID As Integer
        Dim iCabinetID As Integer
        Dim iInstrumentID As Integer
        Dim iCurDocID As Integer = 0
        Dim sSourceAppPath As String
        Dim sDestAppPath As String
        Dim sDeptPath As String
        Dim sInstrumentName As String
        Dim sDocNumber As String
        Dim sLinkItemID As String
        Dim iPageNum As Integer
        Dim iImgCnt As Integer
        Dim sImgPath As String
        Dim sSearchPath As String
        Dim sDestFileName As String
        Dim sDestRelativePath As String
        Dim sAnnPath As String
        Dim dTemp2 As Date
        Dim bFileExists As Boolean
        Dim bCopyFailed As Boolean
        Dim oAnnotations As New AXAnnotations
        Dim iAnnFileID As Integer
        Dim iObjectID As Integer
        Dim iAnnOneImage As Integer
        Dim sSchema As String
        Dim bRotateAnnotations As Boolean
        Dim bUseAnnIDs As Boolean
        Dim iSearchAs As SearchOption
        Dim sSchemaPath As String
        Dim iAnnID As Integer

        daTemp = New OleDbDataAdapter

        dtTemp = New DataTable

        sSchema = txtSchema.Text
        bRotateAnnotations = chkRotateAnnotation.Checked
        bUseAnnIDs = chkAnnIDs.Checked

        'Creates the schema name in SQL format
        If Not String.IsNullOrEmpty(sSchema) Then sSchema = sSchema & "."

        iSchemaPathID = Val(txtSrcImages.Text & "")
        iAnnOneImage = Val(txtAnnPath.Text & "")

        ' The command wiring matches ConvertOtherImages: cmdTemp2 and cmdSrc read from the source,
        ' while cmdTemp and cmdEventLog write to the destination.
        cmdTemp2.Connection = conSrc
        cmdTemp.Connection = conDest
        cmdSrc.Connection = conSrc
        cmdEventLog.Connection = conDest

        'Gets the path to the new application
        sTemp = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        cmdTemp.CommandText = sTemp
        ' The destination image root ends in "\Images\", so relative folders can be appended
        ' without another separator.
        sDestAppPath = cmdTemp.ExecuteScalar() & "\Images\"

        'Gets the document base location of the old application
        sTemp = "SELECT path FROM " & sSchema & "ae_paths WHERE pathid = 5"
        cmdTemp2.CommandText = sTemp
        ' Both the image search base and the annotation path come from path 5. Bucket folders are
        ' appended directly, for example path5\2.
        sDeptPath = cmdTemp2.ExecuteScalar

        sTemp = "SELECT path FROM " & sSchema & "ae_paths WHERE pathid = 5"
        cmdTemp2.CommandText = sTemp
        sSourceAppPath = cmdTemp2.ExecuteScalar()


        ' The annotation source is set once here, before any AddAnnotations call inside the loop.
        oAnnotations.AnnotationsPath = sSourceAppPath

        ' With prefix "dbo.", columns read as dbo.<table>.docid. field1 is aliased to DocNumber so
        ' the loop reads it the same way as the other routine.
        sTemp = "Select " & sSchema & sDTname & ".field1 AS DocNumber, numobjects, " & sSchema & sDTname & ".docid, pagenum, objectid, annoteid " & _
                " FROM " & sSchema & sDLname & " INNER JOIN " & sSchema & sDTname & " ON " & sSchema & sDLname & ".docid = " & sSchema & sDTname & ".docid"
        cmdTemp2.CommandText = sTemp

        daTemp.SelectCommand = cmdTemp2
        daTemp.Fill(dtTemp)
        rdrTemp = cmdTemp2.ExecuteReader

        ' The reader walks the page rows one at a time while the destination writes go through
        ' other commands.
        While rdrTemp.Read
            sDocNumber = rdrTemp.Item("DocNumber") & ""
            iPageNum = rdrTemp.Item("pagenum")
            iObjectID = rdrTemp.Item("objectid")
            ' Every document created in this run gets the one instrument picked on the form.
            sInstrumentName = cboInstruments.Text
            iImgCnt = rdrTemp.Item("numobjects")

            bCopyFailed = False
            ' The search depth is reset for each row from the checkbox, so both states are handled
            ' on every page.
            iSearchAs = SearchOption.TopDirectoryOnly
            If chkSearchAll.Checked Then
                iSearchAs = SearchOption.AllDirectories
            End If

            ' When annotation IDs are not used, the object ID doubles as the annotation key, as in
            ' ConvertOtherImages.
            If bUseAnnIDs Then
                ' A page with no annotation ID takes 0, not the ID of an earlier page.
                If Not IsDBNull(rdrTemp.Item("annoteid")) Then
                    iAnnID = rdrTemp.Item("annoteid")
                Else
                    iAnnID = 0
                End If
            Else
                iAnnID = iObjectID
            End If

            ' Object ID 3000 gives Int(3000/1024) = 2, so files are looked for under path5\2 (and
            ' below it when searching all folders).
            sSearchPath = sDeptPath & "\" & CType(Int(iObjectID / 1024), String)

            UpdateStatus("Converting images for doc " & sDocNumber, False)
            If Directory.Exists(sSearchPath) Then
                Dim sFile As FileInfo
                ' "Search all" also scans nested folders.
                For Each sFile In (New DirectoryInfo(sSearchPath)).GetFiles("*.bin", iSearchAs)
                    sDestFileName = sFile.Name
                    ' Val takes the leading number of the name, so "3000.bin" matches object ID
                    ' 3000 whatever folder depth it was found in.
                    If Val(sDestFileName) = rdrTemp.Item("objectid") Then
                        sDestFileName = sDestFileName.Substring(0, sDestFileName.LastIndexOf("."))

                        'Gets the doc id or creates a new doc if one doesn't exist
                        iDocID = GetDocID(conDest, sDocNumber)

                        'This determines if a document id needs to be created.
                        If iDocID = 0 Then

                            ' sDeptName holds the department name that later becomes the top folder
                            ' of the destination path.
                            sDeptName = cboDepartments.Text & ""

                            ' Text in txtDate that is not a date falls back to 1/1/1908, as in the
                            ' other conversions.
                            If IsDate(txtDate.Text) Then dTemp = DateValue(txtDate.Text) & "" Else dTemp = DateValue("1/1/1908")

                            ' An empty department box leaves iDeptID unchanged, so a new document
                            ' gets 0 or the value an earlier document set.
                            If cboDepartments.Text <> "" Then
                                iDeptID = GetDeptID(conDest, sDeptName)
                            End If

                            ' The record date written here is the form's date, and the same dTemp
                            ' value later picks the dated folder for this page.
                            sTemp = "INSERT INTO Documents (DocNumber, DepartmentID, RecordDateTime, CreateDateTime) VALUES ('" & SqlSafe(sDocNumber) & "', " & _
                                    iDeptID & ", '" & dTemp & "', '" & Now.ToShortDateString & " " & Now.ToShortTimeString & "')"
                            cmdTemp.CommandText = sTemp
                            Try
                                cmdTemp.ExecuteNonQuery()

                                'Adds the instrument if it doesn't exist in the database.
                                iDocID = GetDocID(conDest, sDocNumber)
                                iInstrumentID = GetInstrumentID(conDest, sInstrumentName)

                                If iInstrumentID = 0 Then
                                    sTemp = "INSERT INTO Instruments ([Name], [IsDocumentType], [Active], [CanRelease]) Values ('" & _
                                             SqlSafe(sInstrumentName) & "', " & 1 & ", " & 1 & ", " & 0 & ")"
                                    cmdTemp.CommandText = sTemp
                                    cmdTemp.ExecuteNonQuery()

                                    iInstrumentID = GetInstrumentID(conDest, sInstrumentName)

                                End If

                                ' Book and page are always empty in this routine, so
                                ' DocInstruments rows get blank Book and Page values.
                                sBook = ""
                                sPage = ""

                                'Adds the event log entry
                                sTemp = "INSERT INTO EventLog ([Title], [UserID], [EventDateTime], [Details], [ItemType], [ItemID], [Workstation]) VALUES ('Document Created', " & _
                                         1 & ", '" & Now.ToLongTimeString & " " & Now.ToShortDateString & "', " & _
                                         "'Document was converted into Document Pro.', " & 2 & ", " & _
                                         iDocID & ", '" & GetMachineName() & "')"

                                cmdEventLog.CommandText = sTemp
                                cmdEventLog.ExecuteNonQuery()

                                'Creates the document instrument
                                sTemp = "INSERT INTO DocInstruments ([DocID], [InstrumentID], [Book], [Page], [IsPrimary]) VALUES (" & _
                                          iDocID & ", " & iInstrumentID & ", '" & sBook & "', '" & sPage & "', " & 1 & ")"
                                ' The new DocInstruments row is marked as the primary instrument
                                ' (IsPrimary 1) for the document.
                                cmdTemp.CommandText = sTemp
                                cmdTemp.ExecuteNonQuery()

                                WriteLogEntry("Document " & sDocNumber & " added for image " & sFile.Name)

                            Catch ex As Exception
                                WriteLogEntry("Could not complete document creation for document " & sDocNumber)
                                ' The page is left where it is, with no Images row, for a document
                                ' that could not be completed.
                                Exit For
                            End Try
                        Else
                            ' For a document that already exists, its stored record date and
                            ' department decide the folder, so its pages land with pages converted
                            ' earlier.
                            dTemp = DateValue(GetRecordDate(conDest, iDocID))
                            sDeptName = GetDeptName(conDest, iDocID)
                        End If

                        ' Example: document A123, page 12 becomes A123-0012.tif.
                        sDestFileName = sDocNumber & "-" & iPageNum.ToString.PadLeft(4, "0"c) & ".tif"
                        ' The folder is built as in ConvertOtherImages.
                        sDestRelativePath = sDeptName & "\" & Format(dTemp, "yyyy\\MMM\\dd")
                        sDestFolder = sDestAppPath & sDestRelativePath

                        ' The page count is written once per run of consecutive rows for the same
                        ' document, and a failure is only logged.
                        If iCurDocID <> iDocID Then
                            sTemp = "UPDATE Documents Set Pages = " & iImgCnt & " WHERE DocID = " & iDocID
                            cmdTemp.CommandText = sTemp
                            Try
                                cmdTemp.ExecuteNonQuery()
                            Catch exVersion As Exception
                                WriteLogEntry("Couldn't increment pages for " & sDocNumber)
                            End Try

                            iCurDocID = iDocID
                        End If

                        If Not Directory.Exists(sDestFolder) Then
                            Directory.CreateDirectory(sDestFolder)
                        End If

                        'Moves the file into the archive
                        If File.Exists(sFile.FullName) Then

                            If radCopy.Checked Then
                                ' The copy modes match ConvertOtherImages: overwrite, skip when
                                ' the target exists, or move.
                                If File.Exists(sDestFolder & "\" & sDestFileName) Then
                                    Try
                                        File.Copy(sFile.FullName, sDestFolder & "\" & sDestFileName, True)
                                    Catch exMoveOverwrite As Exception
                                        WriteLogEntry("Overwriting file " & sDestFileName)
                                        bCopyFailed = True
                                    End Try
                                Else
                                    File.Copy(sFile.FullName, sDestFolder & "\" & sDestFileName, True)
                                End If
                            ElseIf radCopySkip.Checked Then
                                Try
                                    ' With the target already present this throws, and the page is
                                    ' then left out of annotations and Images.
                                    File.Copy(sFile.FullName, sDestFolder & "\" & sDestFileName)
                                Catch exMoveSkipIfExists As Exception
                                    WriteLogEntry(sDestFileName & " image file already exists")
                                    bCopyFailed = True
                                End Try
                            Else
                                Try
                                    ' A successful move removes the source .bin, so the page
                                    ' cannot be found again on a later run.
                                    File.Move(sFile.FullName, sDestFolder & "\" & sDestFileName)
                                Catch ex As Exception
                                    WriteLogEntry(sDestFileName & " image file already exists")
                                    bCopyFailed = True
                                End Try
                            End If

                            'Moves the annotations into the archive
                            If chkConvertAnnotations.Checked AndAlso Not bCopyFailed Then
                                Try
                                    ' The annotation key depends on the annotation-ID checkbox,
                                    ' and rotation follows the form checkbox rather than always
                                    ' being applied.
                                    oAnnotations.AddAnnotations(iAnnID, sDestFolder & "\" & sDestFileName, bRotateAnnotations)
                                Catch exAnn As Exception
                                    WriteLogEntry(sDocNumber & "> Error converting annotations: " & sFile.FullName)
                                End Try
                            End If
                        Else
                            WriteLogEntry(sDocNumber & "> File not found: " & sFile.FullName)
                        End If

                        ' Failed copies add no Images row. A missing source file still gets one,
                        ' because bCopyFailed stays False in that branch.
                        If Not bCopyFailed Then
                            'Inserts the image id
                            sTemp = "INSERT INTO Images ([DocID], [RelativePath], [FileName], [PageNumber]) VALUES (" & _
                                    iDocID & ", '" & SqlSafe(sDestRelativePath) & "', '" & SqlSafe(sDestFileName) & "', " & iPageNum & ")"
                            cmdTemp.CommandText = sTemp
                            cmdTemp.ExecuteNonQuery()
                        Else
                            'Do nothing- the image already exists
                        End If

                        ' At most one file is handled per source row, and leaving here also skips
                        ' the DoEvents call.
                        Exit For
                    End If
                    ' This runs for each non-matching file, keeping the window responsive during
                    ' long folder scans.
                    Application.DoEvents()
                Next
            End If
        End While

        cmdTemp.Dispose()
        cmdTemp2.Dispose()
        cmdSrc.Dispose()
        cmdEventLog.Dispose()
        ' The source reader is closed last, after the destination and source commands are
        ' disposed.
        rdrTemp.Close()

    End Sub


End Class
