' Migrates documents and their page images from a source database's xtender schema into a
' destination document database. ConvertReal walks every row of the source document table. Only
' when a document number is not yet present does it create the matching Documents, EventLog,
' DocInstruments and DeptInstruments rows. It then walks that document's page rows in ObjectID
' order, finds each page's numbered .bin object file on disk, and copies or moves it to a dated
' destination folder under a new DocNumber-page name. It can also convert the page's annotations,
' and it records an Images row. Path IDs, folder name, department, instrument and copy mode all
' come from form controls.
Imports System.Environment
Imports Atalasoft.Imaging
Imports Atalasoft.Imaging.Codec

Imports System.IO
Imports System.Data.OleDb
Imports System.Deployment
Imports DalsaRa.clsBatchPageFeeder

Imports Atalasoft.Annotate
Imports DalsaRa.frmMain
Imports DalsaRa.clsPicklistValidator
Imports System.Collections.Generic

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Source reads use three commands on conSrc, and all destination writes share datacmdDest on
    ''' condest. SQL is built by string concatenation, with SqlSafe applied to text values.
    ''' Document-level work happens once per source row, while path lookups and page handling repeat
    ''' inside the nested page loop.
    ''' </summary>
    Public Sub ConvertReal(ByVal conSrc As OleDbConnection, ByVal condest As OleDbConnection)
        Dim datacmdSrc As New OleDbCommand
        Dim datacmdSrcIm As New OleDbCommand
        Dim datacmdSrcMeta As New OleDbCommand
        Dim datacmdDest As New OleDbCommand
        Dim drSrcDocs As OleDbDataReader
        Dim drSrcIm As OleDbDataReader
        Dim InstrumentsTable As DataTable
        Dim AnnManager As New AXAnnotations
        Dim StartDate As Date
        Dim iEnteredSrcImagesPath As Integer
        Dim iEnteredAnnPath As Integer
        Dim sDocNumber As String
        Dim sInstrument As String
        Dim sImageFolderName As String
        Dim sFileNumber As String
        Dim sFileName As String
        Dim sDestFolder As String
        Dim sOldAnnVal As String
        Dim iPageNum As Integer
        Dim Department_ID As Integer
        Dim iDeptInstrumentsID As Integer
        Dim iInstrumentID As Integer
        Dim bFileExists As Boolean
        Dim iSrcDocID As Integer
        Dim iFoundDocID As Integer
        Dim iDestDocID As Integer
        Dim sRecordID As String = ""
        Dim iImageID As Integer
        Dim iObjectID As Integer
        Dim iPageCount As Integer
        Dim sCmdText As String
        Dim sDepartment As String
        Dim sPagenumber As String
        Dim sSRCpath As String
        Dim sAnnSrcPath As String
        Dim sSrcFolder As String
        Dim sImageRelativeFolder As String
        Dim sResourcePath As String
        Dim sRecordDate As String
        Dim sBook As String
        Dim sPage As String = ""

        'did user enter source images path?  should correspond to resource directory path in Ax 5.4 that has StoragePath=99 dirs
        If txtSrcImages.Text <> "" Then
            ' Val turns non-numeric text into 0, so an entry like "abc" queries pathid 0 rather
            ' than raising an error; a blank box falls back to pathid 1 for images.
            iEnteredSrcImagesPath = CInt(Val(txtSrcImages.Text & ""))
        Else
            iEnteredSrcImagesPath = 1
        End If

        'did user enter ann path?
        If txtAnnPath.Text <> "" Then
            ' The annotation path ID gets the same handling: a blank box uses pathid 2, and the
            ' chosen ID is looked up in ae_paths once per document further down.
            iEnteredAnnPath = CInt(Val(txtAnnPath.Text & ""))
        Else
            iEnteredAnnPath = 2
        End If

        sRecordID = txtDocNumber.Text & ""

        datacmdSrc.Connection = conSrc
        datacmdSrcIm.Connection = conSrc
        datacmdSrcMeta.Connection = conSrc
        datacmdDest.Connection = condest

        sInstrument = cboInstruments.Text
        ' The instrument list is loaded once here and reused for every document. It is reloaded
        ' only after a new instrument row is inserted, so later documents find that instrument
        ' instead of inserting it again.
        InstrumentsTable = GetInstruments(condest)

        sImageFolderName = txtImageFolderName.Text & ""

        'ImageFolderName is the top level folder under each of the StoragePath=99 dirs.
        'XA creates this folder if it's missing.
        If String.IsNullOrEmpty(sImageFolderName) Then
            ' A blank folder name defaults to REAL, which becomes the middle segment of every
            ' source image path built per document.
            sImageFolderName = "REAL"
        Else
            sImageFolderName = txtImageFolderName.Text
        End If


        sCmdText = "SELECT * FROM xtender." & sDTname

        datacmdSrc.CommandText = sCmdText
        ' drSrcDocs stays open for the whole run while the page and path queries below execute on
        ' the same source connection.
        drSrcDocs = datacmdSrc.ExecuteReader

        'traverse rows in source docs table
NextDoc:
        While drSrcDocs.Read

            ' docid links this row to the page table query; field1 through field4 supply the
            ' document number, record date, book and page.
            iSrcDocID = CInt(Val(drSrcDocs.Item("docid") & ""))
            sDocNumber = Trim(drSrcDocs.Item("field1") & "")
            sRecordDate = CStr(drSrcDocs.Item("field2") & "")
            If Not (String.IsNullOrEmpty(sRecordDate)) Then
                ' Dates that parse and fall after 1800 are normalised to short-date text, e.g.
                ' "2004-03-15 00:00" becomes "3/15/2004" under a US culture. Unparseable or older
                ' dates are logged and replaced with 1/1/1908, and an empty date gets the same
                ' default without a log entry.
                If IsDate(sRecordDate) AndAlso Year(DateValue(sRecordDate)) > 1800 Then
                    sRecordDate = DateValue(sRecordDate).ToShortDateString

                Else
                    WriteLogEntry(sDocNumber & "> invalid record date " & sRecordDate & ". Defaulting to 1/1/1908.")
                    sRecordDate = DateValue("1/1/1908")
                End If
            Else
                sRecordDate = DateValue("1/1/1908")
            End If

            ' The file number is written as empty text for every document.
            sFileNumber = ""
            sBook = CStr(drSrcDocs.Item("field3") & "")
            sPage = CStr(drSrcDocs.Item("field4") & "")

            'set dept
            If cboDepartments.Text <> "" Then
                ' The department comes from the combo box for every document, not from source
                ' data; with nothing selected, ID 0 is stored.
                Department_ID = GetDeptID(condest, cboDepartments.Text)
            Else
                Department_ID = 0
            End If

            'set NumObjects value
            iPageCount = CInt(Val(drSrcDocs.Item("numobjects") & ""))

            'SQL length is 20 chars
            If sDocNumber.Length > 20 Then
                ' Truncation happens before the existence lookup, so two source numbers sharing
                ' the same first 20 characters map to one destination document, and the second is
                ' treated as already present.
                WriteLogEntry("Truncating DocNumber for doc " & sDocNumber)
                sDocNumber = sDocNumber.Substring(0, 20)
            End If

            UpdateStatus("Converting data for doc " & sDocNumber, False)

            'get primary key for Documents table
            iFoundDocID = GetDocID(condest, sDocNumber)
            ' A result of 0 means no document with this number exists; only then are the document
            ' and its related rows created. Otherwise iDestDocID keeps the found ID, and pages are
            ' added to that existing document.
            iDestDocID = iFoundDocID

            If iFoundDocID = 0 Then
                ' RecordDateTime takes the normalised date text, while CreateDateTime joins the
                ' current short date and short time, so seconds are not kept.
                sCmdText = "INSERT INTO Documents " & _
                                    "(DocNumber, " & _
                                    "DepartmentID, " & _
                                    "Pages, " & _
                                    "RecordDateTime, " & _
                                    "FileNumber, " & _
                                    "CreateDateTime) " & _
                           "VALUES ('" & SqlSafe(sDocNumber) & "', " & _
                                     Department_ID & ", " & _
                                     iPageCount & ", '" & _
                                     sRecordDate & "', '" & _
                                     sFileNumber & "', '" & _
                                     Now.ToShortDateString & " " & _
                                     Now.ToShortTimeString & "')"

                datacmdDest.CommandText = sCmdText
                datacmdDest.ExecuteNonQuery()

                'get primary key of the inserted document
                iDestDocID = GetDocID(condest, sDocNumber)

                'look up primary key for instruments to be used in DocInstruments table
                iInstrumentID = GetInstrumentID(InstrumentsTable, sInstrument)

                ' A 0 from GetInstrumentID means the instrument named in the combo box is not in
                ' the loaded table, so it is inserted as an active document type with CanRelease
                ' set to 0.
                If iInstrumentID = 0 Then
                    'insert into Instruments table
                    sCmdText = "INSERT INTO Instruments " & _
                                         "([Name], " & _
                                         "[IsDocumentType], " & _
                                         "[Active], " & _
                                         "[CanRelease]) " & _
                                    "Values ('" & SqlSafe(sInstrument) & "', " & _
                                         1 & ", " & _
                                         1 & ", " & _
                                         0 & ")"

                    datacmdDest.CommandText = sCmdText
                    datacmdDest.ExecuteNonQuery()


                    'refresh the instruments list
                    InstrumentsTable.Clear()
                    InstrumentsTable = GetInstruments(condest)

                    'retrieve newly inserted instrument ID
                    iInstrumentID = GetInstrumentID(InstrumentsTable, sInstrument)

                End If

                'insert into EventLog
                sCmdText = "INSERT INTO EventLog " & _
                                    "([Title], " & _
                                    "[UserID], " & _
                                    "[EventDateTime], " & _
                                    "[Details], " & _
                                    "[ItemType], " & _
                                    "[ItemID], " & _
                                    "[Workstation]) " & _
                            "VALUES ('Document Created', " & _
                                      1 & ", '" & _
                                      Now.ToLongTimeString & " " & _
                                      Now.ToShortDateString & "', " & _
                                      "'Document was converted into Document Pro.', " & _
                                      2 & ", " & _
                                      iDestDocID & ", '" & _
                                      GetMachineName() & "')"

                ' The EventLog row uses fixed values 1 for UserID and 2 for ItemType, with ItemID
                ' pointing at the new document and the result of GetMachineName as workstation.
                datacmdDest.CommandText = sCmdText
                datacmdDest.ExecuteNonQuery()

                'insert into DocInstruments table
                sCmdText = "INSERT INTO DocInstruments " & _
                                        "([DocID], " & _
                                        "[InstrumentID], " & _
                                        "[Book], " & _
                                        "[Page], " & _
                                        "[IsPrimary]) " & _
                            "VALUES (" & iDestDocID & ", " & _
                                         iInstrumentID & ", '" & _
                                         SqlSafe(sBook) & "', '" & _
                                         SqlSafe(sPage) & "', " & _
                                         1 & ")"

                datacmdDest.CommandText = sCmdText
                datacmdDest.ExecuteNonQuery()

                'look up primary key for DeptInstruments based on DeptID, InstrumentID
                sCmdText = "SELECT DeptInstrumentID " & _
                            "FROM DeptInstruments " & _
                            "WHERE DeptID = " & Department_ID & " AND " & _
                                   " InstrumentID = " & iInstrumentID

                datacmdDest.CommandText = sCmdText
                ' ExecuteScalar returns Nothing when no department/instrument pair row exists, and
                ' the implicit conversion to Integer turns that into 0, which triggers the insert
                ' below.
                iDeptInstrumentsID = datacmdDest.ExecuteScalar

                'if DeptInstrumentID not created (error, or db upgrade from pre-5.2), create the record
                If iDeptInstrumentsID = 0 Then
                    sCmdText = "INSERT INTO DeptInstruments " & _
                                    "(DeptID, " & _
                                    "InstrumentID) " & _
                                    "VALUES (" & Department_ID & ", " & _
                                    iInstrumentID & ")"

                    datacmdDest.CommandText = sCmdText
                    datacmdDest.ExecuteNonQuery()
                End If
            Else
                ' For an existing document no related rows are touched, but its pages still go
                ' through the image loop and may be added.
                WriteLogEntry("Document record exists for doc " & sDocNumber)
            End If  'checks only for document existence, not document/instrument relationship


            'get pages for document
            sCmdText = "SELECT * FROM xtender." & sDLname & " WHERE DocID = " & iSrcDocID & " ORDER BY ObjectID"

            datacmdSrcIm.CommandText = sCmdText
            ' Pages come back in ObjectID order, which fixes the order in which files are copied
            ' and Images rows inserted; the page number itself comes from the pagenum column.
            drSrcIm = datacmdSrcIm.ExecuteReader

            'get destination resource path
            sCmdText = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
            datacmdDest.CommandText = sCmdText
            ' The destination root is the resource_path option plus \Images\, so a stored value of
            ' D:\Res gives D:\Res\Images\ as the prefix for every copied file.
            sResourcePath = datacmdDest.ExecuteScalar & "\Images\"

            ' The department name is looked up by the destination document ID rather than taken
            ' from the combo box text.
            sDepartment = GetDeptName(condest, iDestDocID)

            'get source images path
            sCmdText = "SELECT path FROM xtender.ae_paths WHERE pathid = " & iEnteredSrcImagesPath
            datacmdSrcMeta.CommandText = sCmdText
            ' With ae_paths path D:\AX and folder REAL, this yields D:\AX\REAL\0, under which
            ' objects are split into numbered subfolders below.
            sSRCpath = datacmdSrcMeta.ExecuteScalar & "\" & sImageFolderName & "\0"

            'get source annotations path
            sCmdText = "SELECT path FROM xtender.ae_paths WHERE pathid = " & iEnteredAnnPath
            datacmdSrcMeta.CommandText = sCmdText
            ' The annotation source is the ae_paths entry plus \0, and it is handed to the
            ' annotation manager before any page of this document is processed.
            sAnnSrcPath = datacmdSrcMeta.ExecuteScalar & "\0"
            AnnManager.AnnotationsPath = sAnnSrcPath

            ' The record date text is parsed back to a Date. The folder format escapes the
            ' backslashes, so 3/15/2004 in department Land gives Land\2004\Mar\15, with the month
            ' abbreviation following the current culture.
            StartDate = DateValue(sRecordDate) & ""
            sImageRelativeFolder = sDepartment & "\" & Format(StartDate, "yyyy\\MMM\\dd")

            'traverse rows in source images table under a parent document
ReadNextPage:
            While drSrcIm.Read

                ' Page 7 pads to 0007, so document ABC gets the destination name ABC-0007.tif.
                iPageNum = CInt(Val(drSrcIm.Item("pagenum") & ""))
                sPagenumber = iPageNum.ToString.PadLeft(4, "0"c)
                iObjectID = CInt(Val(drSrcIm.Item("objectid") & ""))


                ' Reset for each page and set True only when a copy or move throws, which also
                ' suppresses annotation conversion for that page.
                bFileExists = False

                ' Objects sit in subfolders of 1024 each, so objectid 2500 gives Int(2.44) = 2 and
                ' the folder sSRCpath\2.
                sSrcFolder = sSRCpath & "\" & Int(iObjectID / 1024)


                sFileName = sDocNumber & "-" & iPageNum.ToString.PadLeft(4, "0"c) & ".tif"

                UpdateStatus("Converting images for doc " & sDocNumber, False)

                ' If the computed object subfolder is missing, the page gets no file, but the
                ' Images row below is still inserted.
                If Directory.Exists(sSrcFolder) Then
                    Dim dirPath As New DirectoryInfo(sSrcFolder)
                    Dim FoundedFile As FileInfo

                    Dim FoundedFiles() As FileInfo

                    ' All .bin files in the subfolder are listed again for each page, since the
                    ' listing is made inside the page loop.
                    FoundedFiles = dirPath.GetFiles("*.bin", SearchOption.TopDirectoryOnly)

                    Dim I As Integer

                    'traverse files in folder
                    For I = 0 To FoundedFiles.Length - 1
                        FoundedFile = FoundedFiles(I)
                        ' Val reads the leading digits of the name, so 2500.bin yields 2500 and
                        ' matches the row whose objectid is 2500; the first match ends the scan.
                        sFileName = FoundedFile.Name

                        'if iobjectid in file system = objectid (binary) then create relative destination dirs
                        If Val(sFileName) = drSrcIm.Item("objectid") Then

                            sFileName = sFileName.Substring(0, sFileName.LastIndexOf("."))

                            'Real uses same filename for both objects and docs tables, depending on whether single or multi page.
                            'our approach is to append dash followed by 4-dig pagenum
                            sFileName = sDocNumber & "-" & iPageNum.ToString.PadLeft(4, "0"c) & ".tif"

                            sDestFolder = sResourcePath & sImageRelativeFolder


                            'tests for existence of relative dir and creates it if it's not there
                            If Not Directory.Exists(sDestFolder) Then
                                ' CreateDirectory builds any missing parent folders, so the first
                                ' page of a new date creates the department, year, month and day
                                ' levels together.
                                Directory.CreateDirectory(sDestFolder)
                            End If

                            If File.Exists(FoundedFile.FullName) Then
                                'copy/move image files from src to dest
                                If radCopy.Checked Then
                                    ' In plain copy mode an existing destination file is
                                    ' overwritten. Only if that overwrite throws is the page
                                    ' flagged and its annotations skipped.
                                    If File.Exists(sDestFolder & "\" & sFileName) Then
                                        Try
                                            File.Copy(FoundedFile.FullName, sDestFolder & "\" & sFileName, True)
                                        Catch ex As Exception
                                            WriteLogEntry("Overwriting file " & sFileName)
                                            bFileExists = True
                                        End Try
                                    Else
                                        File.Copy(FoundedFile.FullName, sDestFolder & "\" & sFileName, True)
                                    End If
                                ElseIf radCopySkip.Checked Then
                                    Try
                                        ' Copy-and-skip mode copies without overwrite, so
                                        ' File.Copy throws when the destination exists, and the
                                        ' existing file is left as it is.
                                        File.Copy(FoundedFile.FullName, sDestFolder & "\" & sFileName)
                                    Catch ex As Exception
                                        WriteLogEntry(sFileName & " image file already exists")
                                        bFileExists = True
                                    End Try
                                Else
                                    'move image files from src to dest
                                    Try
                                        ' Move mode removes the source .bin on success; File.Move
                                        ' throws if the destination exists, leaving the source in
                                        ' place.
                                        File.Move(FoundedFile.FullName, sDestFolder & "\" & sFileName)
                                    Catch ex As Exception
                                        WriteLogEntry(sFileName & " image file already exists")
                                        bFileExists = True
                                    End Try
                                End If


                                ' This runs against the destination file name once the copy or
                                ' move has placed it.
                                If chkConvertAnnotations.Checked AndAlso Not bFileExists Then
                                    Try
                                        ' The object ID selects the annotations under the
                                        ' annotation path; a failure is logged and the page still
                                        ' gets its Images row.
                                        AnnManager.AddAnnotations(iObjectID, sDestFolder & "\" & sFileName, True)
                                    Catch ex As Exception
                                        WriteLogEntry(sDocNumber & "> Error converting annotations: " & FoundedFile.FullName)
                                    End Try
                                End If
                            Else
                                WriteLogEntry(sDocNumber & "> File not found: " & FoundedFile.FullName)
                            End If

                            ' Leaving the loop here keeps sFileName as the destination name, so
                            ' the Images row below records the name used for the copy.
                            Exit For
                        End If

                        'reset filename for lookup against next physical binary file
                        sFileName = sDocNumber & "-" & iPageNum.ToString.PadLeft(4, "0"c) & ".tif"
                    Next I

                Else
                    WriteLogEntry("File not found for doc " & sDocNumber)
                End If

                'get primary key from Images table
                iImageID = GetImageID(condest, iDestDocID, sFileName)

                'test for existence of page.
                If iImageID = 0 Then

                    'this inserts only the page table so we can get the pkey for it, for the ann table later
                    sCmdText = "INSERT INTO Images " & _
                                     "([DocID], " & _
                                     "[RelativePath], " & _
                                     "[FileName], " & _
                                     "[PageNumber]) " & _
                               "VALUES (" & iDestDocID & ", '" & _
                                          SqlSafe(sImageRelativeFolder) & "', '" & _
                                          SqlSafe(sFileName) & "', " & _
                                          iPageNum & ")"

                    ' Existing rows are matched by destination document and file name, so
                    ' rerunning over the same pages does not duplicate Images rows. RelativePath
                    ' stores the department and date folder without the resource root.
                    datacmdDest.CommandText = sCmdText
                    datacmdDest.ExecuteNonQuery()
                Else
                    WriteLogEntry("Image table record exists for FileName " & sFileName)

                End If   'insert if image not found


            End While
            ' Each page reader is closed before the next document so that datacmdSrcIm can open a
            ' new reader.
            drSrcIm.Close()


        End While 'loop to next source record

        drSrcDocs.Close()

        ' The commands are disposed here, but both connections stay open for the caller to close.
        datacmdSrc.Dispose()
        datacmdSrcIm.Dispose()
        datacmdSrcMeta.Dispose()
        datacmdDest.Dispose()
    End Sub

End Class
