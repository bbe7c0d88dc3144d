' Copies one batch of document records and their page images from the source schema into the
' destination database, driven by the values entered on the form. For each row of the sDTname
' table, the document number is built from a template, and the Documents, EventLog, DocInstruments
' and DeptInstruments rows are created unless that number already exists. Each page row in sDLname
' is then matched to a .bin file in the source image folders. The file is copied or moved into a
' department and date folder, annotations are optionally added to it, and an Images row is
' recorded. Reruns stay idempotent because rows are looked up before each insert.
Imports System.IO
Imports System.Data.OleDb
Imports Atalasoft.Annotate
Imports Atalasoft.Imaging

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    '*************************************************************************************************************************************
    '
    '   CONVERTING MISC RECORDS
    '
    '*************************************************************************************************************************************
    Public Sub ConvertMisc(ByVal conSrc As OleDbConnection, ByVal condest As OleDbConnection)
        ' The three source commands share conSrc, and cmd alone writes to the destination
        ' connection.
        Dim recInst As New OleDbCommand
        Dim recDocs As New OleDbCommand
        Dim recImages As New OleDbCommand
        Dim cmd As New OleDbCommand
        Dim drDocs As OleDbDataReader
        Dim drImages As OleDbDataReader
        Dim tblInstruments As DataTable
        Dim DeptID As Integer
        Dim InstrumentID As Integer
        Dim DocID As Integer
        Dim iExistingDocID As Integer
        Dim ImageID As Integer
        Dim DeptInstrumentID As Integer
        Dim sRecordDate As String
        Dim sImagePath As String = String.Empty
        Dim sImageName As String = String.Empty
        Dim sField1 As String = String.Empty
        Dim sField2 As String = String.Empty
        Dim sFileNumber As String
        Dim sZoneName As String


        ' Source document key, used to pull that document's page rows from sDLname.
        Dim iXtenderDocID As Integer
        Dim iXtenderPathID As Integer
        Dim iPageNumber As Integer
        Dim iObjectID As Integer
        Dim iFolder1Index As String
        Dim sDocNumber As String
        Dim sDocNumberFormat As String = String.Empty
        Dim sDestResourcePath As String = String.Empty 'Images dir path for document pro
        Dim sImageFolder As String ' Full path to save images for document pro
        Dim sRestult As String
        Dim sDestFolder As String
        Dim sSQLStr As String
        Dim sObjectIDPath As String 'Full Path to xtender object directory
        Dim sImageFileName As String
        Dim sImageBaseName As String 'File name of image without the page and extention
        Dim sDeptName As String 'Dept name for document file folder path
        Dim sDestRelativePath As String = String.Empty 'Document file folder for existing destination file
        Dim sAnnotationPath As String
        Dim bOverwriteFile As Boolean
        Dim iAnnotationPathID As Integer
        Dim iImageViewID As Integer 'Xtender Path ID of source images folder
        ' A single converter serves every document, and its AnnotationsPath is reset for each
        ' document before any page is processed.
        Dim axConverter As New AXAnnotations
        Dim sDirName As String 'File directory in XTender\Documents\Images directory
        Dim iCurImageNumber As Integer
        Dim sInstrumentName As String
        Dim dtRecordDate As Date

        '*******************************************************************
        'MISC INSTRUMENTS
        '*******************************************************************
        If Not txtSrcImages.Text = "" Then iImageViewID = Val(txtSrcImages.Text & "") Else iImageViewID = 1 'locations of source images, need to determine if this is MISC folder
        ' A blank box falls back to pathid 2 for the annotation folder.
        If Not txtAnnPath.Text = "" Then iAnnotationPathID = Val(txtAnnPath.Text & "") Else iAnnotationPathID = 2 'Locations of annotations.

        ' Template for document numbers, in which the literal tokens [field1] and [field2] are
        ' replaced per row.
        sDocNumberFormat = txtDocNumber.Text & ""

        recInst.Connection = conSrc
        recDocs.Connection = conSrc
        recImages.Connection = conSrc
        cmd.Connection = condest
        sInstrumentName = cboInstruments.Text

        ' Instruments are cached once here and reloaded only after a new instrument is inserted.
        tblInstruments = GetInstruments(condest)

        ' One record date applies to every document in the run, and it also picks the destination
        ' date folder.
        If IsDate(txtDate.Text) Then
            sRecordDate = DateValue(txtDate.Text) 'Converts mm/dd/yy date to mm/dd/yy
        Else
            sRecordDate = DateValue("1/1/1908") 'Converts mm/dd/yy date to mm/dd/yy
        End If

        'Sets the image folder name and allows the user to choose a destination folder name
        sDirName = txtImageFolderName.Text & ""
        ' An empty folder name falls back to "MISC" beneath the source image path.
        If String.IsNullOrEmpty(sDirName) Then
            sDirName = "MISC"
        Else
            sDirName = txtImageFolderName.Text
        End If

        sSQLStr = "SELECT * FROM xtender." & sDTname
        recInst.CommandText = sSQLStr
        drDocs = recInst.ExecuteReader
        Do While drDocs.Read
            ' Appending "" before Val makes a null docid read as 0 instead of throwing.
            iXtenderDocID = Val(drDocs.Item("docid") & "")
            ' The template is restored for each row, so the tokens from the previous document are
            ' not carried over.
            sDocNumber = sDocNumberFormat & ""


            'Document Pro Document Number (generated string)

            sDocNumber = sDocNumber.Replace("[field1]", Trim(drDocs.Item("field1") & ""))
            ' Example: a template "[field1]-[field2]" with field1 " 12 " and field2 "34" gives
            ' "12-34", because the values are trimmed.
            sDocNumber = sDocNumber.Replace("[field2]", Trim(drDocs.Item("field2") & ""))

            ' The file number is always written as an empty string.
            sFileNumber = ""
            sField1 = drDocs.Item("field1") & ""
            sField2 = drDocs.Item("field2") & ""
            ' A blank department selection stores DepartmentID 0.
            If Not cboDepartments.Text = "" Then DeptID = GetDeptID(condest, cboDepartments.Text) Else DeptID = 0
            ' The source object count is stored as the page count of a new document.
            iPageNumber = Val(drDocs.Item("numobjects") & "")

            ' Numbers are cut to 20 characters, so two documents that share their first 20
            ' characters resolve to one Documents row, and the second is treated as existing.
            If sDocNumber.Length > 20 Then
                WriteLogEntry("Truncating DocNumber for doc " & sDocNumber)
                sDocNumber = sDocNumber.Substring(0, 20)
            End If
            UpdateStatus("Converting data for doc " & sDocNumber, False)
            ' GetDocID returns 0 when no row has this number, and that 0 decides between creating
            ' and reusing.
            iExistingDocID = GetDocID(condest, sDocNumber)

            ' An existing document keeps its ID, so its pages are still attached to the existing
            ' row below.
            DocID = iExistingDocID

            ' Only new documents get Documents, EventLog, DocInstruments and DeptInstruments rows,
            ' while images are processed either way.
            If iExistingDocID = 0 Then
                sSQLStr = "INSERT INTO Documents (DocNumber, DepartmentID, Pages, RecordDateTime, FileNumber, CreateDateTime) VALUES ('" & SqlSafe(sDocNumber) & "', " & DeptID & ", " & iPageNumber & ", '" & sRecordDate & _
                "', '" & sFileNumber & "', '" & Now.ToShortDateString & " " & Now.ToShortTimeString & "')"
                cmd.CommandText = sSQLStr
                cmd.ExecuteNonQuery()

                ' The new row's ID is read back by document number because the insert does not
                ' return it.
                DocID = GetDocID(condest, sDocNumber)
                InstrumentID = GetInstrumentID(tblInstruments, sInstrumentName)
                ' A missing instrument is inserted as an active document type, and the cache is
                ' refreshed so the new ID can be found.
                If InstrumentID = 0 Then
                    sSQLStr = "INSERT INTO Instruments ([Name], [IsDocumentType], [Active], [CanRelease]) Values ('" & SqlSafe(sInstrumentName) & "', " & 1 & ", " & 1 & ", " & 0 & ")"
                    cmd.CommandText = sSQLStr
                    cmd.ExecuteNonQuery()
                    tblInstruments.Clear()
                    tblInstruments = GetInstruments(condest)
                    InstrumentID = GetInstrumentID(tblInstruments, sInstrumentName)
                End If

                ' The event is recorded as UserID 1 with ItemType 2, pointing at the new document.
                sSQLStr = "INSERT INTO EventLog ([Title], [UserID], [EventDateTime], [Details], [ItemType], [ItemID], [Workstation]) VALUES ('Document Created', " & 1 & ", '" & Now.ToLongTimeString & " " & Now.ToShortDateString & "', 'Document was converted into Document Pro.', " & 2 & ", " & DocID & ", '" & GetMachineName() & "')"
                cmd.CommandText = sSQLStr
                cmd.ExecuteNonQuery()

                'For the PrimaryInstrument (instrument name selected in the dropdown at the top of the form), adding any record dependent upon teh fromvalues in the Xtender Dataset
                sSQLStr = "INSERT INTO DocInstruments ([DocID], [InstrumentID], [Book], [Page], [IsPrimary]) VALUES (" & DocID & ", " & InstrumentID & ", '" & SqlSafe(sField1) & "', '" & SqlSafe(sField2) & "', " & 1 & ")"
                ' field1 and field2 go unmodified into Book and Page, while the trimmed copies
                ' went only into the document number.
                cmd.CommandText = sSQLStr
                cmd.ExecuteNonQuery()

                'Adding Department and PrimaryInstrument record
                sSQLStr = "SELECT DeptInstrumentID FROM DeptInstruments WHERE DeptID = " & DeptID & " AND  InstrumentID = " & InstrumentID
                cmd.CommandText = sSQLStr
                ' With no matching row ExecuteScalar returns Nothing, which converts to 0 and
                ' triggers the insert.
                DeptInstrumentID = cmd.ExecuteScalar
                If DeptInstrumentID = 0 Then
                    sSQLStr = "INSERT INTO DeptInstruments (DeptID, InstrumentID) VALUES (" & DeptID & ", " & InstrumentID & ")"
                    cmd.CommandText = sSQLStr
                    cmd.ExecuteNonQuery()
                End If
            Else
                WriteLogEntry("Document record exists for doc " & sDocNumber)
            End If

            'Image Data
            sSQLStr = "SELECT * FROM xtender." & sDLname & " WHERE DocID = " & iXtenderDocID & " ORDER BY ObjectID"

            ' Page rows are read in ObjectID order.
            recDocs.CommandText = sSQLStr
            drImages = recDocs.ExecuteReader

            'Getting Destination Resource Path
            sSQLStr = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
            cmd.CommandText = sSQLStr
            ' Every image destination sits under the resource path plus "\Images\".
            sDestResourcePath = cmd.ExecuteScalar & "\Images\"

            'Getting Destination Department Name

            sDeptName = GetDeptName(condest, DocID)

            'Getting Xtender Image Path
            sSQLStr = "SELECT path FROM xtender.ae_paths WHERE pathid = " & iImageViewID
            recImages.CommandText = sSQLStr
            'Gets image path
            sImageFolder = recImages.ExecuteScalar & "\" & sDirName & "\0"


            'Getting Xtender Annotation Path
            sSQLStr = "SELECT path FROM xtender.ae_paths WHERE pathid = " & iAnnotationPathID
            recImages.CommandText = sSQLStr
            sAnnotationPath = recImages.ExecuteScalar & "\0"
            ' The converter reads its annotation files from this folder for the current document.
            axConverter.AnnotationsPath = sAnnotationPath

            'Getting Existing Document Destination Path
            dtRecordDate = CDate(DateValue(sRecordDate) & "")
            ' Example: department "Land" with record date 1/1/1908 gives "Land\1908\Jan\01",
            ' because the escaped backslashes in the format become literal separators.
            sDestRelativePath = sDeptName & "\" & Format(dtRecordDate, "yyyy\\MMM\\dd")

            Do While drImages.Read

                ' The page number comes from each page row, replacing the document's object count
                ' read earlier.
                iPageNumber = Val(drImages.Item("pagenum") & "")
                iFolder1Index = iPageNumber.ToString.PadLeft(4, "0")
                iObjectID = Val(drImages.Item("objectid") & "")
                ' The flag is cleared per page, and it is set when the file was not placed so
                ' annotation conversion is skipped.
                bOverwriteFile = False
                ' Objects are grouped into folders of 1024. Example: objectid 2500 gives 2500/1024
                ' = 2.44, truncated to folder 2.
                sObjectIDPath = sImageFolder & "\" & Int(iObjectID / 1024)
                ' The default name is set before the search, so the Images row gets it even when
                ' no file matches.
                sImageFileName = sDocNumber & "-" & iPageNumber.ToString.PadLeft(4, "0") & ".tif"
                UpdateStatus("Converting images for doc " & sDocNumber, False)
                If Directory.Exists(sObjectIDPath) Then
                    Dim dirObjID As New DirectoryInfo(sObjectIDPath)
                    ' Only .bin files directly in the bucket folder are scanned.
                    For Each f As FileInfo In dirObjID.GetFiles("*.bin", SearchOption.TopDirectoryOnly)
                        sImageFileName = f.Name
                        ' Val reads the leading digits of the name, so "2500.bin" matches objectid
                        ' 2500.
                        If Val(sImageFileName) = drImages.Item("objectid") Then
                            sImageFileName = sImageFileName.Substring(0, sImageFileName.LastIndexOf("."))
                            sImageFileName = sDocNumber & "-" & iPageNumber.ToString.PadLeft(4, "0") & ".tif"

                            sDestFolder = sDestResourcePath & sDestRelativePath 'Full path to existing images folder single
                            ' The department and date folder is created on first use.
                            If Not Directory.Exists(sDestFolder) Then
                                Directory.CreateDirectory(sDestFolder)
                            End If

                            If System.IO.File.Exists(f.FullName) Then
                                ' Copy overwrites an existing target, Copy-skip leaves an existing
                                ' target alone, and any other choice moves the source file.
                                If radCopy.Checked Then
                                    ' An existing target is overwritten, and a failed overwrite is
                                    ' logged and marks the page so annotations are not added.
                                    If File.Exists(sDestFolder & "\" & sImageFileName) Then 'files need to be deleted or overwrtten on second run as these files haven't been moved. Destination folder files need to be tracked unlike the original destination tracking
                                        Try
                                            File.Copy(f.FullName, sDestFolder & "\" & sImageFileName, True)
                                        Catch ex As Exception
                                            WriteLogEntry("Overwriting file " & sImageFileName)
                                            bOverwriteFile = True
                                        End Try
                                    Else
                                        File.Copy(f.FullName, sDestFolder & "\" & sImageFileName, True)
                                    End If
                                ElseIf radCopySkip.Checked Then
                                    Try
                                        ' Without the overwrite flag, Copy throws when the target
                                        ' exists, and that case is logged as already present.
                                        File.Copy(f.FullName, sDestFolder & "\" & sImageFileName)
                                    Catch ex As Exception
                                        WriteLogEntry(sImageFileName & " image file already exists")
                                        bOverwriteFile = True
                                    End Try
                                Else
                                    Try
                                        ' Move fails when the target exists, leaving the source
                                        ' file in place.
                                        File.Move(f.FullName, sDestFolder & "\" & sImageFileName)
                                    Catch ex As Exception
                                        WriteLogEntry(sImageFileName & " image file already exists")
                                        bOverwriteFile = True
                                    End Try
                                End If
                                ' Annotations are added only when requested and only after this
                                ' run placed the file.
                                If chkConvertAnnotations.Checked AndAlso Not bOverwriteFile Then
                                    Try
                                        ' Annotations are written against the destination file, so
                                        ' this must follow a copy or move that placed it.
                                        axConverter.AddAnnotations(iObjectID, sDestFolder & "\" & sImageFileName, True)
                                    Catch ex As Exception
                                        WriteLogEntry(sDocNumber & "> Error converting annotations: " & f.FullName)
                                    End Try
                                End If
                            Else
                                WriteLogEntry(sDocNumber & "> File not found: " & f.FullName)
                            End If
                            ' The first matching file ends the search for this page.
                            Exit For
                        End If
                        ' After a file that does not match, the generated name is restored so the
                        ' loop variable does not leak into the Images row.
                        sImageFileName = sDocNumber & "-" & iPageNumber.ToString.PadLeft(4, "0") & ".tif"
                    Next
                Else
                    ' A missing bucket folder is logged, but the Images row is still written with
                    ' the generated name.
                    WriteLogEntry("File not found for doc " & sDocNumber)
                End If
                ' Images rows are matched on document and file name, so a rerun does not add
                ' duplicates.
                ImageID = GetImageID(condest, DocID, sImageFileName)

                If ImageID = 0 Then
                    sSQLStr = "INSERT INTO Images ([DocID], [RelativePath], [FileName], [PageNumber]) VALUES (" & DocID & ", '" & SqlSafe(sDestRelativePath) & "', '" & SqlSafe(sImageFileName) & "', " & iPageNumber & ")"
                    cmd.CommandText = sSQLStr
                    cmd.ExecuteNonQuery()
                Else
                    WriteLogEntry("Image table record exists for FileName " & sImageFileName)
                End If
            Loop
            ' The page reader is closed before the next document opens a new one on the same
            ' command.
            drImages.Close()
        Loop
        drDocs.Close()

        ' Only the commands are disposed here, and both connections remain with the caller.
        recInst.Dispose()
        recDocs.Dispose()
        recImages.Dispose()
        cmd.Dispose()
    End Sub


End Class
