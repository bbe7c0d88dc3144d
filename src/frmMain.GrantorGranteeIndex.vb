' Converts documents and their page images from a source database into a destination document
' store. Each row of the source document table becomes a destination document record, unless one
' with the same document number already exists, together with its instrument, event log,
' document-instrument and department-instrument rows. The page rows for that document are then
' read, and each matching .bin file is copied or moved into a dated destination folder as a
' numbered .tif, optionally given annotations, and entered in Images. One destination command is
' reused for every lookup and insert, so its CommandText and parameters are reset before each use.
' The page reader opens inside the document loop and is closed before the next document row is
' read.
Imports System.Data.OleDb
Imports Atalasoft.dotImage.Lib
Imports Atalasoft.Annotate
Imports System.Drawing.Imaging
Imports System.Deployment.Application

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Both connections must already be open, since readers and scalars run on them directly.
    ''' Progress and skipped files are reported through UpdateStatus and WriteLogEntry. Errors
    ''' outside the Try blocks propagate to the caller.
    ''' </summary>
    Public Sub ConvertGrantorGranteeIndex(ByVal conSrc As OleDbConnection, ByVal condest As OleDbConnection)

        Dim cmdSrcDocs As New OleDbCommand
        Dim cmdSrcPages As New OleDbCommand
        Dim cmdSrcPaths As New OleDbCommand
        Dim cmdDestInsert As New OleDbCommand
        Dim annconverter As New AXAnnotations
        Dim rdrSrcDocs, rdrSrcPages As OleDbDataReader
        Dim dtInstruments As DataTable
        Dim iDeptID, iSrcDocID, iImageID, iSrcPageNum, iCheckDoc As Integer
        Dim iDestDocID, iDestInstrumentID, iObjectID, iDeptInstrumentID As Integer
        Dim sDestPathRel, sDate, sSrcBook, sSrcPage, sSQL, sTractPath As String
        sSrcBook = String.Empty
        sSrcPage = String.Empty
        Dim bOverWriteFlag As Boolean
        Dim sDeptName, sInstrum, sDocNotes, sImagePathPhysical As String
        Dim sImageFileName, sCurDocNumber, sQueryType, sFileNumber As String
        Dim sPageNum, sDefDocNumber As String
        Dim iSrcImagePath, iAnnPathID As Integer
        Dim sAnnPath, sDestPath, sSrcImagesPath As String
        Dim fiImage As System.IO.FileInfo
        ' These are declared up front because each bare Catch clause below reuses an existing
        ' local rather than declaring a new one.
        Dim ex, ex1, ex2, ex3 As Exception
        Dim dtRecordDate As DateTime
        Dim dirImages As System.IO.DirectoryInfo
        Dim filImages() As System.IO.FileInfo

        If txtSrcImages.Text <> "" Then
            ' Val reads only the leading number, so "12abc" gives 12 and non-numeric text gives 0.
            iSrcImagePath = Val(txtSrcImages.Text & "")
        Else
            iSrcImagePath = 1 'Document Pro Production
        End If

        If txtAnnPath.Text <> "" Then
            iAnnPathID = Val(txtAnnPath.Text & "")
        Else
            iAnnPathID = 2 'Document Pro Production
        End If

        ' The template may hold [field1] and [field2] placeholders that are filled per row. For
        ' example, "[field1]-[field2]" with field1 " 123 " and field2 "B7" becomes "123-B7".
        sDefDocNumber = txtDocNumber.Text & String.Empty

        'create the command objects
        cmdSrcDocs.Connection = conSrc
        cmdSrcPages.Connection = conSrc
        cmdSrcPaths.Connection = conSrc

        cmdDestInsert.Connection = condest

        sInstrum = cboInstruments.Text

        ' Instruments are loaded once here and reloaded only after a new instrument is inserted.
        dtInstruments = GetInstruments(condest)

        'retrieve the documents to convert.............
        If IsDate(txtDate.Text) Then
            ' sDate is a String, so the parsed date is turned back into text using the current
            ' culture. Any unparsable entry gives every document the same fallback date, which
            ' also sets its folder.
            sDate = DateValue(txtDate.Text) 'format correctly (mm/dd/yyyy)
        Else
            sDate = DateValue("1/1/1908")
        End If

        sQueryType = "SELECT * FROM xtender." & sDTname

        cmdSrcDocs.CommandText = sQueryType
        rdrSrcDocs = cmdSrcDocs.ExecuteReader
        Dim iObjects As Integer
        'assign the document values in to the match table structure
        While rdrSrcDocs.Read
            ' Appending "" turns a DBNull into an empty string, so Val yields 0 instead of
            ' failing.
            iSrcDocID = Val(rdrSrcDocs("docid") & "")
            sCurDocNumber = sDefDocNumber & String.Empty

            sCurDocNumber = sCurDocNumber.Replace("[field1]", Trim(rdrSrcDocs("field1") & ""))
            sCurDocNumber = sCurDocNumber.Replace("[field2]", Trim(rdrSrcDocs("field2") & ""))

            sFileNumber = ""
            ' field2 is stored as the book and field1 as the notes. The page stays empty for every
            ' document.
            sSrcBook = rdrSrcDocs("field2") & ""
            sDocNotes = rdrSrcDocs("field1") & ""
            sSrcPage = String.Empty

            If cboDepartments.Text <> "" Then
                iDeptID = GetDeptID(condest, cboDepartments.Text)
            Else
                iDeptID = 0
            End If

            iObjects = Val(rdrSrcDocs("numobjects") & "")

            ' The number is cut to its first 20 characters. Two source numbers that differ only
            ' after that point map to one destination document, and the second is treated as
            ' existing.
            If sCurDocNumber.Length > 20 Then
                WriteLogEntry("Truncating DocNumber for doc " & sCurDocNumber)
                sCurDocNumber = sCurDocNumber.Substring(0, 20)
            End If

            Call UpdateStatus("Converting plats for doc " & sCurDocNumber, False)
            'determine if a document record exists in document pro
            iDestDocID = GetDocID(condest, sCurDocNumber)

            iCheckDoc = iDestDocID

            'if record does not exist then create new document record
            If iDestDocID = 0 Then

                ' Pages takes the source numobjects count. CreateDateTime is the current date and
                ' time.
                sSQL = "INSERT INTO Documents (DocNumber, DepartmentID, Pages, RecordDateTime, FileNumber, Notes, CreateDateTime) VALUES ('" & SqlSafe(sCurDocNumber) & "', " & iDeptID & ", " & iObjects & ", '" & sDate & "', '" & sFileNumber & "', '" & SqlSafe(sDocNotes) & "', '" & Now.ToShortDateString & " " & Now.ToShortTimeString & "')"

                cmdDestInsert.CommandText = sSQL
                cmdDestInsert.ExecuteNonQuery()

                'retrieve new document ID
                iDestDocID = GetDocID(condest, sCurDocNumber)

                'create new instrument
                iDestInstrumentID = GetInstrumentID(dtInstruments, sInstrum)

                ' A zero ID means the cached table has no instrument with this name. The new
                ' instrument is inserted and the table is reloaded so its generated ID can be
                ' read.
                If iDestInstrumentID = 0 Then
                    sSQL = "INSERT INTO Instruments ([Name], [IsDocumentType], [Active], [CanRelease]) Values ('" & SqlSafe(sInstrum) & "', " & 1 & ", " & 1 & ", " & 0 & ")"
                    cmdDestInsert.CommandText = sSQL
                    cmdDestInsert.ExecuteNonQuery()

                    dtInstruments.Clear()
                    dtInstruments = GetInstruments(condest)
                    'retreive new instrument id
                    iDestInstrumentID = GetInstrumentID(dtInstruments, sInstrum)
                End If
                ' The event is logged under fixed user and item-type values against the new
                ' document ID.
                sSQL = "INSERT INTO EventLog ([Title], [UserID], [EventDateTime], [Details], [ItemType], [ItemID], [Workstation]) VALUES ('Document Created', " & 1 & ", '" & Now.ToLongTimeString & " " & Now.ToShortDateString() & "', 'Document was converted into Document Pro.', " & 2 & ", " & iDestDocID & ", '" & GetMachineName() & "')"
                cmdDestInsert.CommandText = sSQL
                cmdDestInsert.ExecuteNonQuery()

                'insert document instrument record for new document record
                sSQL = "INSERT INTO DocInstruments ([DocID], [InstrumentID], [Book], [Page], [IsPrimary]) VALUES (" & iDestDocID & ", " & iDestInstrumentID & ", '" & SqlSafe(sSrcBook) & "', '" & SqlSafe(sSrcPage) & "', " & 1 & ")"
                cmdDestInsert.CommandText = sSQL

                cmdDestInsert.ExecuteNonQuery()

                'add record to deptinstruments table
                sSQL = "SELECT DeptInstrumentID FROM DeptInstruments WHERE DeptID = " & iDeptID & " AND  InstrumentID = " & iDestInstrumentID
                cmdDestInsert.CommandText = sSQL
                ' When no row matches, ExecuteScalar returns Nothing, which converts to 0 and
                ' triggers the insert below.
                iDeptInstrumentID = cmdDestInsert.ExecuteScalar

                'if the DepartmentID and the Instrument ID do not exist in the DeptInstruments Table then insert
                If iDeptInstrumentID = 0 Then
                    sSQL = "INSERT INTO DeptInstruments (DeptID, InstrumentID) VALUES (" & iDeptID & ", " & iDestInstrumentID & ")"
                    cmdDestInsert.CommandText = sSQL
                    cmdDestInsert.ExecuteNonQuery()
                End If

            Else
                ' An existing document gets no new rows, but its pages are still processed.
                ' Duplicate images are caught later by GetImageID.
                WriteLogEntry("Document record exists for doc " & sCurDocNumber)
            End If

            'get the document pages
            sQueryType = "SELECT * FROM xtender." & sDLname & " WHERE DocID = " & iSrcDocID & " ORDER BY ObjectID"
            ' Pages come back ordered by ObjectID, not by page number.
            cmdSrcPages.CommandText = sQueryType
            rdrSrcPages = cmdSrcPages.ExecuteReader

            'make sure destination images path is set in the options table
            sSQL = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
            cmdDestInsert.CommandText = sSQL
            ' The resource path is read again for every document. "\Images\" is appended so the
            ' relative folder can be joined directly.
            sImagePathPhysical = cmdDestInsert.ExecuteScalar & "\Images\"

            ' The folder name comes from the destination document's department, so an existing
            ' document keeps its own department folder.
            sDeptName = GetDeptName(condest, iDestDocID)

            'get the source tract image path
            sSQL = "SELECT path FROM xtender.ae_paths WHERE pathid = " & iSrcImagePath
            cmdSrcPaths.CommandText = sSQL
            ' A path of "D:\AX", for example, gives "D:\AX\TRACT\0", and each page later adds its
            ' own subfolder.
            sTractPath = cmdSrcPaths.ExecuteScalar & "\TRACT\0"

            'get the source annotation image path
            sSQL = "SELECT path FROM xtender.ae_paths WHERE pathid = " & iAnnPathID
            cmdSrcPaths.CommandText = sSQL
            sAnnPath = cmdSrcPaths.ExecuteScalar & "\0"
            ' The annotation source folder is set before any AddAnnotations call for this
            ' document's pages.
            annconverter.AnnotationsPath = sAnnPath

            dtRecordDate = DateValue(sDate) & ""

            ' In the format string, "\\" emits a literal backslash. Department "Deeds" and 5 March
            ' 2001 give "Deeds\2001\Mar\05", with the month abbreviation taken from the current
            ' culture.
            sDestPathRel = sDeptName & "\" & Format(dtRecordDate, "yyyy\\MMM\\dd")

            'create the destination image and annotation paths
            While rdrSrcPages.Read
                iSrcPageNum = Val(rdrSrcPages("pagenum") & "")
                sPageNum = iSrcPageNum.ToString.PadLeft(4, "0")
                iObjectID = Val(rdrSrcPages("objectid") & "")
                bOverWriteFlag = False
                ' Files are grouped 1024 per folder by object ID. Object 5000 gives Int(4.88) = 4,
                ' so the file is looked for in "...\TRACT\0\4".
                sSrcImagesPath = sTractPath & "\" & Int(iObjectID / 1024)
                ' This generated name is used for the Images row even if no source file is found.
                ' Doc "123-B7" page 3 becomes "123-B7-0003.tif".
                sImageFileName = sCurDocNumber & "-" & iSrcPageNum.ToString.PadLeft(4, "0") & ".tif"

                Call UpdateStatus("Converting images for doc " & sCurDocNumber, False)

                'read source image file
                If IO.Directory.Exists(sSrcImagesPath) Then

                    dirImages = New System.IO.DirectoryInfo(sSrcImagesPath)
                    filImages = dirImages.GetFiles("*.bin", IO.SearchOption.TopDirectoryOnly)

                    For Each fiImage In filImages

                        sImageFileName = fiImage.Name
                        ' Val reads the leading digits of the name, so "5000.bin" matches object
                        ' 5000.
                        If Val(sImageFileName) = rdrSrcPages("objectid") Then
                            sImageFileName = sImageFileName.Substring(0, sImageFileName.LastIndexOf("."))

                            sImageFileName = sCurDocNumber & "-" & iSrcPageNum.ToString.PadLeft(4, "0") & ".tif"

                            sDestPath = sImagePathPhysical & sDestPathRel

                            ' CreateDirectory also creates any missing parent folders.
                            If Not (System.IO.Directory.Exists(sDestPath)) Then
                                System.IO.Directory.CreateDirectory(sDestPath)
                            End If

                            If IO.File.Exists(fiImage.FullName) Then
                                ' radCopy overwrites the target. radCopySkip copies without
                                ' overwriting, so an existing target throws and is logged. Any
                                ' other choice moves the file, which also throws if the target
                                ' exists. The flag marks a page whose target was not freshly
                                ' written, and it suppresses annotation conversion.
                                If radCopy.Checked = True Then
                                    ' With overwrite enabled, the Catch runs only when the copy
                                    ' itself fails, for example on a locked file.
                                    If IO.File.Exists(sDestPath & "\" & sImageFileName) Then
                                        Try
                                            IO.File.Copy(fiImage.FullName, sDestPath & "\" & sImageFileName, True)
                                        Catch ex
                                            WriteLogEntry("Overwriting file " & sImageFileName)
                                            bOverWriteFlag = True
                                        End Try
                                    Else
                                        IO.File.Copy(fiImage.FullName, sDestPath & "\" & sImageFileName, True)
                                    End If
                                ElseIf radCopySkip.Checked = True Then
                                    Try
                                        IO.File.Copy(fiImage.FullName, sDestPath & "\" & sImageFileName)
                                    Catch ex1
                                        WriteLogEntry(sImageFileName & " image file already exists")
                                        bOverWriteFlag = True
                                    End Try
                                Else
                                    'move the images
                                    Try
                                        IO.File.Move(fiImage.FullName, sDestPath & "\" & sImageFileName)
                                    Catch ex2
                                        WriteLogEntry(sImageFileName & " image file already exists")
                                        bOverWriteFlag = True
                                    End Try
                                End If

                                ' Annotations are looked up by the source object ID, not by file
                                ' name.
                                If chkConvertAnnotations.Checked = True AndAlso Not bOverWriteFlag Then
                                    Try
                                        ' Annotations are written onto the destination file, so
                                        ' this must come after a copy or move that placed it. A
                                        ' failure is logged and the page is still registered.
                                        annconverter.AddAnnotations(iObjectID, sDestPath & "\" & sImageFileName, True)
                                    Catch ex3
                                        WriteLogEntry(sCurDocNumber & "> Error converting annotations: " & fiImage.FullName)
                                    End Try
                                End If

                            Else
                                WriteLogEntry(sCurDocNumber & "> File not found: " & fiImage.FullName)
                            End If

                            ' Only the first file whose name matches the object ID is processed.
                            Exit For

                        Else
                            ' Resetting the name here means the Images row below always uses the
                            ' generated .tif name, whatever file the loop last inspected.
                            sImageFileName = sCurDocNumber & "-" & iSrcPageNum.ToString.PadLeft(4, "0") & ".tif"
                        End If

                    Next

                Else
                    WriteLogEntry("File not found for doc " & sCurDocNumber)
                End If
                'write page entries into images table...............................................
                'PAGEID  DocID   Title   Author   RelativePath  FileName     Description PageNumber Width  Height  CreateDate FileHash
                'determine if an image record exists in the images destination table
                iImageID = GetImageID(condest, iDestDocID, sImageFileName)
                ' A zero from GetImageID means this document has no image with this file name yet.
                If iImageID = 0 Then
                    ' OleDb placeholders are positional, so the two AddWithValue calls must stay
                    ' in the same order as the "?" marks. Their names are not used for matching.
                    sSQL = "INSERT INTO Images ([DocID], [RelativePath], [FileName], [PageNumber]) VALUES (" & iDestDocID & ", ?, ?, " & iSrcPageNum & ")"
                    cmdDestInsert.CommandText = sSQL
                    cmdDestInsert.Parameters.AddWithValue("@RelativePath", sDestPathRel)
                    cmdDestInsert.Parameters.AddWithValue("@FileName", sImageFileName)
                    cmdDestInsert.ExecuteNonQuery()
                    ' Clearing the parameters keeps them from being sent with the next statement
                    ' on this shared command.
                    cmdDestInsert.Parameters.Clear()
                Else
                    WriteLogEntry("Image table record exists for FileName " & sImageFileName)
                End If

            End While
            ' The page reader must be closed before the next document row opens a new one.
            rdrSrcPages.Close()
        End While
        rdrSrcDocs.Close()

        ' Only the commands are disposed here. Both connections stay open for the caller.
        cmdSrcDocs.Dispose()
        cmdSrcPages.Dispose()
        cmdSrcPaths.Dispose()
        cmdDestInsert.Dispose()
    End Sub

End Class
