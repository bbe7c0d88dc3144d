' Migrates documents and their page images from a source database into destination tables, and
' moves or copies each page file into a dated folder tree. The outer loop reads each source
' document row and builds a document number from a mask. It reuses an existing destination
' document or inserts a new one, and only a new one also gets its instrument, event and link rows.
' An inner loop then reads that document's page rows, finds each page's .bin file in a folder
' bucketed by object id, and transfers it under a .tif name. It can also apply annotations, and it
' inserts an Images row if one is missing. One destination command object carries every
' destination statement in turn, so its parameters are cleared before and after each parameterized
' statement.
Imports System.IO
Imports Atalasoft.Imaging
Imports Atalasoft.Imaging.Codec
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports Atalasoft.Annotate

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


#Region "Conversion Processing"
    ''' <summary>
    ''' Form values are read once before the loop, so all documents share the same path ids, mask,
    ''' record date, folder name, document type and transfer mode.
    ''' </summary>
    Public Sub ConvertWard(ByVal conSrc As OleDbConnection, ByVal condest As OleDbConnection)

        Dim src1, src2, src3 As New OleDbCommand
        Dim dst As New OleDbCommand
        Dim DT As OleDbDataReader
        Dim DL As OleDbDataReader
        Dim myInstruments As DataTable
        Dim RecordDate As String
        Dim Dept, DocNumber, Field2, Field1, ImageFileName, filenumber, ImageFolderName As String
        Dim InstrumentID, DocID, DeptID, DeptInstID, PageNumber, ImageID, AnnPathID, PathID, ObjectID As Integer
        Dim SrcDocID, ExistingDocID, PageCount As Integer
        Dim RelativePath As String = String.Empty
        Dim DocNumberMask As String = String.Empty
        Dim DeptName, Path, Field1Value, Field2Value, DocType, ImagesPath, SrcPath, AnnPath, PageString As String
        Dim bCopyFailed As Boolean
        Dim axa As New AXAnnotations


        ' Val reads only leading digits, so "3abc" gives 3 and text with no leading digits gives
        ' 0. The ids pick rows of the source path table for the image and annotation roots.
        If txtSrcImages.Text <> "" Then
            PathID = Val(txtSrcImages.Text & "")
        Else
            PathID = 1  'defaulting to 1 as variable needs a value
        End If

        If txtAnnPath.Text <> "" Then
            AnnPathID = Val(txtAnnPath.Text & "")
        Else
            AnnPathID = 2  'defaulting to 2 as variable needs a value
        End If

        ' The mask holds [field1] and [field2] placeholders. For example, the mask
        ' "B[field1]-P[field2]" with field1 " 12 " and field2 "7" becomes "B12-P7", because each
        ' value is trimmed.
        DocNumberMask = txtDocNumber.Text & String.Empty

        src1.Connection = conSrc
        src2.Connection = conSrc
        src3.Connection = conSrc
        dst.Connection = condest

        DocType = cboInstruments.Text
        myInstruments = GetInstruments(condest)

        ' RecordDate is kept as a string. It goes into the Documents insert and is parsed again to
        ' build the destination folder path.
        If IsDate(txtDate.Text) Then
            RecordDate = DateValue(txtDate.Text)
        Else
            RecordDate = DateValue("1/1/1908") 'using just a default date here, if invalid
        End If

        ImageFolderName = txtImageFolderName.Text & String.Empty

        If String.IsNullOrEmpty(ImageFolderName) Then
            ImageFolderName = "SAMPLE_COUNTY"
        Else
            ImageFolderName = txtImageFolderName.Text
        End If


        'DT records contain document information
        'DL records contain image information and they both link on DocID

        'get the DT data
        Dim sSQL As String = "SELECT * FROM xtender." & sDTname
        src1.CommandText = sSQL
        DT = src1.ExecuteReader
        'loop through the DT table records

        While DT.Read
            ' Appending "" turns a DBNull into an empty string, so Val returns 0 instead of
            ' failing.
            SrcDocID = Val(DT("docid") & "") 'gather info from DT table
            DocNumber = DocNumberMask & String.Empty
            DocNumber = DocNumber.Replace("[field1]", Trim(DT("field1") & ""))
            DocNumber = DocNumber.Replace("[field2]", Trim(DT("field2") & ""))
            filenumber = ""

            Field1 = DT("field1") & ""
            Field2 = DT("field2") & ""

            ' The lookup runs again for every document even though the combo text does not change
            ' in the loop. An empty selection stores department 0.
            If cboDepartments.Text <> "" Then
                DeptID = GetDeptID(condest, cboDepartments.Text)
            Else
                DeptID = 0
            End If

            PageCount = Val(DT("numobjects") & "")

            ' A number is cut to its first 20 characters before it is looked up, inserted and used
            ' in file names. Two source documents that share those 20 characters therefore map to
            ' one destination document, and the second is logged as already existing.
            If DocNumber.Length > 20 Then
                WriteLogEntry("Truncating DocNumber for doc " & DocNumber)
                DocNumber = DocNumber.Substring(0, 20)
            End If

            UpdateStatus("Converting data for doc " & DocNumber, False)
            'see if the doc already exists
            ExistingDocID = GetDocID(condest, DocNumber)


            'insert into documents and get doc id


            DocID = ExistingDocID

            ' Existing documents skip the instrument, event and link inserts but still go through
            ' page processing. Any missing Images rows are added for them.
            If ExistingDocID = 0 Then
                ' Only DocNumber is passed as a positional OleDb parameter; the other values are
                ' concatenated. filenumber is always empty at this point.
                sSQL = "INSERT INTO Documents (DocNumber, DepartmentID, Pages, RecordDateTime, FileNumber, CreateDateTime) VALUES (?, " &
                                            DeptID & ", " &
                                            PageCount & ", '" &
                                            RecordDate & "', '" &
                                            filenumber & "', '" &
                                            Now.ToShortDateString & " " & Now.ToShortTimeString & "')"
                dst.CommandText = sSQL
                dst.Parameters.Clear()
                dst.Parameters.AddWithValue("?", DocNumber)
                dst.ExecuteNonQuery()
                dst.Parameters.Clear()

                ' The insert returns no key, so the new id is read back by document number.
                DocID = GetDocID(condest, DocNumber)
                InstrumentID = GetInstrumentID(myInstruments, DocType)
                ' A 0 means the type is not in the cached table. After the insert the cache is
                ' reloaded, so later documents of the same type find it without inserting again.
                If InstrumentID = 0 Then
                    sSQL = "INSERT INTO Instruments ([Name], [IsDocumentType], [Active], [CanRelease]) Values ('" & SqlSafe(DocType) & "', " & 1 & ", " & 1 & ", " & 0 & ")"
                    dst.CommandText = sSQL
                    dst.ExecuteNonQuery()
                    myInstruments.Clear()
                    myInstruments = GetInstruments(condest)
                    InstrumentID = GetInstrumentID(myInstruments, DocType)
                End If

                'create the event
                sSQL = "INSERT INTO EventLog ([Title], [UserID], [EventDateTime], [Details], [ItemType], [ItemID], [Workstation]) VALUES ('Document Created', " & 1 & ", '" & Now.ToLongTimeString & " " & Now.ToShortDateString & "', 'Document was converted into Document Pro.', " & 2 & ", " & DocID & ", '" & GetMachineName() & "')"
                dst.CommandText = sSQL
                dst.ExecuteNonQuery()

                'insert into DocInstruments
                sSQL = "INSERT INTO DocInstruments ([DocID], [InstrumentID], [Book], [Page], [IsPrimary]) VALUES (" & DocID & ", " & InstrumentID & ", '" & SqlSafe(Field1) & "', '" & SqlSafe(Field2) & "', " & 1 & ")"
                ' Field1 and Field2 from the source row become the Book and Page of the primary
                ' instrument link.
                dst.CommandText = sSQL
                dst.ExecuteNonQuery()

                'select from DeptInstruments
                sSQL = "SELECT DeptInstrumentID FROM DeptInstruments WHERE DeptID = " & DeptID & " AND  InstrumentID = " & InstrumentID
                dst.CommandText = sSQL
                ' ExecuteScalar returns Nothing when no pairing row exists. That converts to 0
                ' here, which triggers the insert below.
                DeptInstID = dst.ExecuteScalar

                If DeptInstID = 0 Then
                    sSQL = "INSERT INTO DeptInstruments (DeptID, InstrumentID) VALUES (" & DeptID & ", " & InstrumentID & ")"
                    dst.CommandText = sSQL
                    dst.ExecuteNonQuery()
                End If
            Else
                WriteLogEntry("Document record exists for doc " & DocNumber)

            End If

            'get the DL data for just this DocID

            sSQL = "SELECT * FROM xtender." & sDLname & " WHERE DocID = " & SrcDocID & " ORDER BY ObjectID"
            ' Pages come back ordered by ObjectID, not by page number.
            src2.CommandText = sSQL

            DL = src2.ExecuteReader

            sSQL = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
            dst.CommandText = sSQL
            ' The destination root is read again for each document. A missing option leaves just
            ' "\Images\".
            ImagesPath = dst.ExecuteScalar & "\Images\"

            DeptName = GetDeptName(condest, DocID)

            sSQL = "SELECT path FROM xtender.ae_paths WHERE pathid = " & PathID
            src3.CommandText = sSQL
            ' The source root is joined with the image folder name and "\0". Each page then adds
            ' its own bucket folder below this.
            SrcPath = src3.ExecuteScalar & "\" & ImageFolderName & "\0"


            sSQL = "SELECT path FROM xtender.ae_paths WHERE pathid = " & AnnPathID
            src3.CommandText = sSQL
            AnnPath = src3.ExecuteScalar & "\0"
            ' The annotation root must be set before any AddAnnotations call for this document's
            ' pages.
            axa.AnnotationsPath = AnnPath


            Dim FolderDate As Date = DateValue(RecordDate)
            ' For example, department "Land" and a record date of the 5th of March give
            ' "Land\yyyy\Mar\05", where the year is four digits. The escaped backslashes become
            ' literal path separators, and the month abbreviation follows the current culture.
            Dim DestPath As String = DeptName & "\" & Format(FolderDate, "yyyy\\MMM\\dd")
            While DL.Read

                PageNumber = Val(DL("pagenum") & "")
                ' PageString is built but not used afterwards; file names pad the page number
                ' again, so page 7 becomes "DOC-0007.tif".
                PageString = PageNumber.ToString.PadLeft(4, "0"c)
                ObjectID = Val(DL("objectid") & "")
                bCopyFailed = False


                ' Int floors the quotient, so object 5000 gives 5000/1024 = 4.88, which becomes
                ' bucket 4, as in "...\0\4".
                Path = SrcPath & "\" & Int(ObjectID / 1024)
                ImageFileName = DocNumber & "-" & PageNumber.ToString.PadLeft(4, "0"c) & ".tif"


                UpdateStatus("Converting images for doc " & DocNumber, False)

                If Directory.Exists(Path) Then
                    Dim dI As New IO.DirectoryInfo(Path)
                    Dim fI As IO.FileInfo
                    Dim BinFiles As IO.FileInfo()
                    ' Every .bin file in the bucket is scanned. Val of "5000.bin" reads 5000,
                    ' which is compared with the page's object id.
                    BinFiles = dI.GetFiles("*.bin", SearchOption.TopDirectoryOnly)

                    'search the directory for a matching object ID

                    For Each fI In BinFiles
                        ' ImageFileName serves as loop scratch here. The else branch restores the
                        ' .tif name, so if no file matches, the Images row still gets the expected
                        ' name.
                        ImageFileName = fI.Name
                        If Val(ImageFileName) = DL("objectid") Then

                            ' The result of this line is replaced by the next line.
                            ImageFileName = ImageFileName.Substring(0, ImageFileName.LastIndexOf("."))
                            ImageFileName = DocNumber & "-" & PageNumber.ToString.PadLeft(4, "0"c) & ".tif"
                            Dim destfolder As String = ImagesPath & DestPath
                            ' CreateDirectory builds every missing level of the department, year,
                            ' month and day path.
                            If Not Directory.Exists(destfolder) Then
                                Directory.CreateDirectory(destfolder)
                            End If

                            If File.Exists(fI.FullName) Then

                                ' radCopy overwrites an existing target, radCopySkip fails and
                                ' logs when the target exists, and any other choice moves the
                                ' file, removing it from the source folder.
                                If radCopy.Checked Then
                                    If File.Exists(destfolder & "\" & ImageFileName) Then

                                        Try
                                            File.Copy(fI.FullName, destfolder & "\" & ImageFileName, True)

                                        Catch ex As Exception
                                            WriteLogEntry("Overwriting file " & ImageFileName)
                                            bCopyFailed = True
                                        End Try

                                    Else
                                        ' An exception from this copy is not caught here and
                                        ' propagates out of the method.
                                        File.Copy(fI.FullName, destfolder & "\" & ImageFileName, True)
                                    End If
                                ElseIf radCopySkip.Checked Then

                                    Try
                                        File.Copy(fI.FullName, destfolder & "\" & ImageFileName)
                                    Catch ex As Exception
                                        WriteLogEntry(ImageFileName & " image file already exists")
                                        bCopyFailed = True
                                    End Try
                                Else

                                    Try
                                        File.Move(fI.FullName, destfolder & "\" & ImageFileName)
                                    Catch ex As Exception
                                        WriteLogEntry(ImageFileName & " image file already exists")
                                        bCopyFailed = True
                                    End Try
                                End If

                                ' Annotations are written onto the destination file, so they are
                                ' attempted only when the copy above placed it.
                                If chkConvertAnnotations.Checked AndAlso Not bCopyFailed Then
                                    Try
                                        ' ObjectID selects the annotation data under AnnPath. Any
                                        ' failure is only logged, and the page is still
                                        ' registered.
                                        axa.AddAnnotations(ObjectID, destfolder & "\" & ImageFileName, True)
                                    Catch ex As Exception
                                        WriteLogEntry(DocNumber & "> Error converting annotations: " & fI.FullName)
                                    End Try

                                End If

                            Else
                                WriteLogEntry(DocNumber & "> File not found: " & fI.FullName)
                            End If

                            ' Only the first matching file is used for each page.
                            Exit For

                        Else
                            ImageFileName = DocNumber & "-" & PageNumber.ToString.PadLeft(4, "0"c) & ".tif"
                        End If

                    Next
                Else
                    ' A missing bucket folder is only logged. The Images row below is still
                    ' inserted with the computed name.
                    WriteLogEntry("File not found for doc " & DocNumber)
                End If

                'image entry is the same for migration and byte copy - just done in one loop
                ImageID = GetImageID(condest, DocID, ImageFileName)
                ' Rows are matched on document and file name. They are inserted whether or not the
                ' file transfer succeeded.
                If ImageID = 0 Then
                    ' RelativePath stores DestPath, which is relative to the Images root read from
                    ' Options.
                    sSQL = "INSERT INTO Images ([DocID], [RelativePath], [FileName], [PageNumber]) VALUES (" & DocID & ", ?, ?, " & PageNumber & ")"
                    dst.CommandText = sSQL
                    dst.Parameters.Clear()
                    dst.Parameters.AddWithValue("?", DestPath)
                    dst.Parameters.AddWithValue("?", ImageFileName)
                    dst.ExecuteNonQuery()
                    dst.Parameters.Clear()
                Else
                    WriteLogEntry("Image table record exists for FileName " & ImageFileName)
                End If
            End While
            ' The page reader must be closed before src2 runs again for the next document.
            DL.Close()
        End While
        DT.Close()
        ' The commands are disposed only after both readers have been closed.
        src1.Dispose()
        src2.Dispose()
        src3.Dispose()
        dst.Dispose()

    End Sub


#End Region

End Class
