' Converts an archive's documents from a source database, whose tables sit in the xtender schema
' under the names held in sDTname and sDLname, into a destination database, and moves each page
' image into a department and date folder tree. ConvertRealArchive reads each source document,
' finds or creates the matching Documents row by document number, and adds instrument, event log
' and link rows for it. It then reads that document's page rows and finds each page's .bin file in
' a folder derived from its object ID. The file is copied, copied without overwrite, or moved
' under the destination resource path, and an Images row is recorded for it. Form controls supply
' the path IDs, image folder, department, instrument, file mode and annotation option, and both
' connections must already be open.
Imports System.IO
Imports System.Data
Imports System.Data.OleDb
Imports System.Deployment.Application

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Real Archives"


    ''' <summary>
    ''' Returns nothing; problems with dates, files and annotations are written through
    ''' WriteLogEntry so the loop can go on to the next page or document. The documents reader stays
    ''' open on conSrc while the pages reader and the path lookups also run on conSrc.
    ''' </summary>
    Sub ConvertRealArchive(ByVal conSrc As OleDbConnection, ByVal condest As OleDbConnection)
        Dim docsCommand As OleDbCommand = New OleDbCommand
        Dim pagesCommand As OleDbCommand = New OleDbCommand
        Dim scmdsrc As OleDbCommand = New OleDbCommand
        Dim initialcommand As OleDbCommand = New OleDbCommand
        Dim CopyFailed As Boolean

        Dim annotations As AXAnnotations = New AXAnnotations
        Dim idrDocs As OleDbDataReader
        Dim idrPages As OleDbDataReader
        Dim initialInstruments As DataTable

        Dim parentFolder As String
        Dim ImageFolder As String
        Dim FullImageFolder As String
        Dim originalFileName As String
        Dim DocNumber As String
        Dim Department As String
        Dim instrument As String

        Dim RecordDateValue As Date
        Dim PageNumber As Integer
        Dim NumberOfPages As Integer
        Dim ExistingDocID As Integer
        Dim DocID As Integer
        Dim ImageID As Integer
        Dim DeptID As Integer
        Dim InstrumentID As Integer
        Dim DeptInstrumentID As Integer
        Dim ObjectID As Integer
        Dim SrcDocID As Integer
        Dim ImagePathID As Integer
        Dim AnnPathID As Integer

        Dim FileNumber As String = String.Empty
        Dim Book As String = String.Empty
        Dim BookPg As String = String.Empty
        Dim PageString As String
        Dim Sender As String
        Dim SenderAddress As String
        Dim newpath As String

        Dim strField1 As String
        Dim RecordDate As String
        Dim strField3 As String

        Dim sqlQuery As String
        Dim AppPath As String
        Dim AnnPath As String
        Dim contdirpath As String
        Dim pth As String

        If txtSrcImages.Text <> "" Then
            ' Val reads the leading number, so "12x" gives 12 and text with no leading digits
            ' gives 0; a blank box falls back to path ID 1 here and 2 for annotations.
            ImagePathID = Val(txtSrcImages.Text & "")
        Else
            ImagePathID = 1
        End If

        If txtAnnPath.Text <> "" Then
            AnnPathID = Val(txtAnnPath.Text & "")
        Else
            AnnPathID = 2
        End If

        DocNumber = txtDocNumber.Text + String.Empty
        ImageFolder = txtImageFolderName.Text + String.Empty

        ' If the box is blank and the application is neither listed name, ImageFolder stays empty
        ' and AppPath below becomes the base path followed by "\\0".
        If String.IsNullOrEmpty(ImageFolder) Then
            If cboApplication.Text = "REAL_ARCHIVE" Then
                ImageFolder = "REAL_ARCHIVE"
            ElseIf cboApplication.Text = "REAL_ARCHIVE2" Then
                ImageFolder = "REAL_ARCHIVE2"
            End If
        Else
            ImageFolder = txtImageFolderName.Text
        End If


        docsCommand.Connection = conSrc
        pagesCommand.Connection = conSrc
        scmdsrc.Connection = conSrc

        initialcommand.Connection = condest

        instrument = cboInstruments.Text
        ' Instruments are loaded once and reloaded only after a new instrument is inserted, so
        ' lookups in the loop read this cached table.
        initialInstruments = GetInstruments(condest)

        sqlQuery = ("SELECT * FROM xtender." & sDTname)
        docsCommand.CommandText = sqlQuery
        idrDocs = docsCommand.ExecuteReader
        While idrDocs.Read

            ' The source docid ties this document to its rows in the pages table queried below.
            SrcDocID = Val(idrDocs.Item("docid") & "")

            strField1 = Trim(idrDocs.Item("field1") & String.Empty)
            RecordDate = idrDocs.Item("field2") & String.Empty
            If Not String.IsNullOrEmpty(RecordDate) Then
                ' A date must parse and fall after 1800 to be kept; "3/5/1750" parses but fails
                ' the year test and is replaced by 1/1/1908, as is a blank field.
                If IsDate(RecordDate) AndAlso Year(DateValue(RecordDate)) > 1800 Then
                    RecordDateValue = DateValue(RecordDate)
                    RecordDate = RecordDateValue.ToShortDateString()
                Else
                    WriteLogEntry(strField1 & "> invalid record date " & RecordDate & ". Defaulting to 1/1/1908.")
                    ' DateValue returns a Date, and assigning it to the String variable converts
                    ' it with the current culture's format.
                    RecordDate = DateValue("1/1/1908")
                End If
            Else
                RecordDate = DateValue("1/1/1908")
            End If
            strField3 = ""
            Book = idrDocs.Item("field3") & ""
            BookPg = idrDocs.Item("field4") & ""

            ' With no department chosen, DeptID is 0 and that value is written into Documents and
            ' DeptInstruments.
            If cboDepartments.Text <> "" Then
                DeptID = GetDeptID(condest, cboDepartments.Text)
            Else
                DeptID = 0
            End If

            NumberOfPages = Val(idrDocs.Item("numobjects") & "")

            DocNumber = strField1
            ' Only the first 20 characters are kept, so two source numbers sharing those
            ' characters resolve to the same destination document.
            If DocNumber.Length > 20 Then
                WriteLogEntry("Truncating DocNumber for doc " & DocNumber)
                DocNumber = DocNumber.Substring(0, 20)
            End If
            UpdateStatus("Converting data for doc " & DocNumber, False)
            ' A result of 0 is taken to mean no destination document has this number yet.
            ExistingDocID = GetDocID(condest, DocNumber)
            DocID = ExistingDocID
            If ExistingDocID = 0 Then
                'insert initial values
                sqlQuery = "INSERT INTO Documents (DocNumber, DepartmentID, Pages, RecordDateTime, FileNumber, CreateDateTime) VALUES ('" & SqlSafe(DocNumber) & "', " & DeptID & ", " & NumberOfPages & ", '" & RecordDate & "', '" & FileNumber & "', '" & Now.ToShortDateString() & " " & Now.ToShortTimeString() & "')"
                initialcommand.CommandText = sqlQuery
                initialcommand.ExecuteNonQuery()

                ' The new row's ID is read back by document number because the insert itself
                ' returns no key.
                DocID = GetDocID(condest, DocNumber)

                'Get Instruments and Add Instrument
                InstrumentID = GetInstrumentID(initialInstruments, instrument)
                ' An instrument not yet in the cache is created as an active document type that
                ' cannot be released, and the cache is rebuilt so its new ID can be found.
                If InstrumentID = 0 Then
                    sqlQuery = ("INSERT INTO Instruments ([Name], [IsDocumentType], [Active], [CanRelease]) Values ('" & SqlSafe(instrument) & "', " & 1 & ", " & 1 & ", " & 0 & ")")
                    initialcommand.CommandText = sqlQuery
                    initialcommand.ExecuteNonQuery()
                    initialInstruments.Clear()
                    initialInstruments = GetInstruments(condest)
                    InstrumentID = GetInstrumentID(initialInstruments, instrument)
                End If

                ' create the eventlog

                sqlQuery = "INSERT INTO EventLog ([Title], [UserID], [EventDateTime], [Details], [ItemType], [ItemID], [Workstation]) VALUES ('Document Created', " & 1 & ", '" & Now.ToLongTimeString() & " " & Now.ToShortDateString & "', 'Document was converted into Document Pro.', " & 2 & ", " & DocID & ", '" & SqlSafe(GetMachineName()) & "')"
                initialcommand.CommandText = sqlQuery
                initialcommand.ExecuteNonQuery()

                sqlQuery = ("SELECT DeptInstrumentID FROM DeptInstruments WHERE DeptID = " & DeptID & " AND  InstrumentID = " & InstrumentID)
                initialcommand.CommandText = sqlQuery
                ' ExecuteScalar gives Nothing when no row matches, and assigning that to an
                ' Integer yields 0, which triggers the insert.
                DeptInstrumentID = (initialcommand.ExecuteScalar)
                If DeptInstrumentID = 0 Then
                    sqlQuery = "INSERT INTO DeptInstruments (DeptID, InstrumentID) VALUES (" & DeptID & ", " & InstrumentID & ")"
                    initialcommand.CommandText = sqlQuery
                    initialcommand.ExecuteNonQuery()
                End If

            Else
                ' An existing document still gets the DocInstruments row below, so it needs the
                ' instrument's ID as well.
                InstrumentID = GetInstrumentID(initialInstruments, instrument)
            End If

            ' add the new additional info
            sqlQuery = "INSERT INTO DocInstruments ([DocID], [InstrumentID], [Book], [Page], [IsPrimary]) VALUES (" & DocID & ", " & InstrumentID & ", '" & SqlSafe(Book) & "', '" & SqlSafe(BookPg) & "', " & 1 & ")"
            ' This row is added for existing documents too, so converting the same document again
            ' adds another DocInstruments row.
            initialcommand.CommandText = sqlQuery
            initialcommand.ExecuteNonQuery()


            ' Pages come back in ObjectID order, which is the order images are copied and Images
            ' rows inserted.
            sqlQuery = "SELECT * FROM xtender." & sDLname & " WHERE DocID = " & SrcDocID & " ORDER BY ObjectID"
            pagesCommand.CommandText = sqlQuery

            idrPages = pagesCommand.ExecuteReader

            'get the source Directory
            sqlQuery = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
            initialcommand.CommandText = sqlQuery
            ' Images are placed under the destination's resource_path option followed by
            ' "\Images\".
            contdirpath = initialcommand.ExecuteScalar & "\Images\"


            ' The department name comes from the destination document, so it reflects the
            ' DepartmentID stored for it.
            Department = GetDeptName(condest, DocID)
            sqlQuery = "SELECT path FROM xtender.ae_paths WHERE pathid = " & ImagePathID
            scmdsrc.CommandText = sqlQuery
            ' Source images live under the selected base path, then the image folder, then a "0"
            ' folder; the per-object subfolder is added per page.
            AppPath = scmdsrc.ExecuteScalar & "\" & ImageFolder & "\0"


            sqlQuery = "SELECT path FROM xtender.ae_paths WHERE pathid = " & AnnPathID
            scmdsrc.CommandText = sqlQuery
            AnnPath = scmdsrc.ExecuteScalar & "\0"
            ' The annotation path is set before any page so AddAnnotations reads from it for every
            ' page of this document.
            annotations.AnnotationsPath = AnnPath

            RecordDateValue = DateValue(RecordDate)
            ' The doubled backslashes are escaped literals in the date format, so department
            ' "Deeds" and date 1/1/1908 give "Deeds\1908\Jan\01", with the month name following
            ' the culture.
            newpath = Department & "\" & Format(RecordDateValue, "yyyy\\MMM\\dd")

            While idrPages.Read
                PageNumber = (Val(idrPages.Item("pagenum") & ""))
                PageString = PageNumber.ToString().PadLeft(4, "0")

                'get all the bin files in ImagePathID and move them to the new path in Docs.
                ObjectID = (Val(idrPages.Item("objectid") & ""))
                CopyFailed = False

                ' Objects are grouped 1024 to a folder: ObjectID 5000 gives Int(4.88) = 4, so the
                ' file is sought in ...\0\4.
                pth = AppPath & "\" & Int(ObjectID / 1024)
                ' This default name is what the Images row gets when no matching .bin file is
                ' found.
                originalFileName = DocNumber & "-" & PageNumber.ToString().PadLeft(4, "0") & ".tif"
                UpdateStatus("Converting images for doc " & DocNumber, False)

                If Directory.Exists(pth) Then
                    Dim allBins = New DirectoryInfo(pth)
                    For Each bin In allBins.GetFiles("*.bin", SearchOption.TopDirectoryOnly)
                        originalFileName = bin.Name 'reset the default file name
                        ' Val reads the leading digits of the file name, so "5000.bin" matches
                        ' object ID 5000.
                        If Val(originalFileName) = idrPages.Item("objectid") Then

                            originalFileName = originalFileName.Substring(0, originalFileName.LastIndexOf("."))
                            originalFileName = DocNumber & "-" & PageNumber.ToString().PadLeft(4, "0") & ".tif"
                            FullImageFolder = contdirpath & newpath
                            If Not (Directory.Exists(FullImageFolder)) Then
                                Directory.CreateDirectory(FullImageFolder)
                            End If
                            If File.Exists(bin.FullName) Then
                                ' radCopy overwrites, radCopySkip copies only when the target is
                                ' absent, and any other choice moves the file out of the source
                                ' folder.
                                If radCopy.Checked Then
                                    ' Only an overwrite of an existing target is guarded; a
                                    ' failure there is logged and marks the page as not copied.
                                    If File.Exists(FullImageFolder & "\" & originalFileName) Then
                                        Try
                                            File.Copy(bin.FullName, FullImageFolder & "\" & originalFileName, True)
                                        Catch ex As Exception
                                            WriteLogEntry("Overwriting file " & originalFileName)
                                            CopyFailed = True
                                        End Try
                                    Else
                                        ' The target is absent here, so this copy is not wrapped
                                        ' and any exception from it leaves the method.
                                        File.Copy(bin.FullName, FullImageFolder & "\" & originalFileName, True)
                                    End If

                                ElseIf radCopySkip.Checked Then
                                    Try
                                        ' Without the overwrite flag File.Copy throws when the
                                        ' target exists, which is how an existing image is
                                        ' skipped.
                                        File.Copy(bin.FullName, FullImageFolder & "\" & originalFileName)
                                    Catch ex As Exception
                                        WriteLogEntry(originalFileName & " image file already exists")
                                        CopyFailed = True
                                    End Try

                                Else
                                    Try
                                        File.Move(bin.FullName, FullImageFolder & "\" & originalFileName)
                                    Catch ex As Exception
                                        WriteLogEntry(originalFileName & " image file already exists")
                                        CopyFailed = True
                                    End Try
                                End If
                                ' Annotations are converted only when the image was placed, keyed
                                ' by the source object ID and written against the new file.
                                If chkConvertAnnotations.Checked AndAlso Not CopyFailed Then
                                    Try
                                        annotations.AddAnnotations(ObjectID, FullImageFolder & "\" & originalFileName, True)
                                    Catch ex As Exception
                                        WriteLogEntry(DocNumber & "> Error converting annotations: " & bin.FullName)
                                    End Try

                                End If
                            Else
                                WriteLogEntry(DocNumber & "> File not found: " & bin.FullName)
                            End If
                            ' The first matching .bin file ends the search for this page.
                            Exit For
                        End If
                        ' Resetting after each non-matching file means a search that finds nothing
                        ' leaves the default name for the Images row.
                        originalFileName = DocNumber & "-" & PageNumber.ToString().PadLeft(4, "0") & ".tif"
                    Next
                Else
                    WriteLogEntry("File not found for doc " & DocNumber)
                End If
                ' The Images row is checked by document and file name even when no file was found,
                ' so a page is recorded once however many times conversion runs.
                ImageID = GetImageID(condest, DocID, originalFileName)
                If ImageID = 0 Then
                    sqlQuery = "INSERT INTO Images ([DocID], [RelativePath], [FileName], [PageNumber]) VALUES (" & DocID & ", '" & SqlSafe(newpath) & "', '" & SqlSafe(originalFileName) & "', " & PageNumber & ")"

                    initialcommand.CommandText = sqlQuery
                    initialcommand.ExecuteNonQuery()
                Else
                    WriteLogEntry("Image table record exists for FileName " & originalFileName)
                End If

            End While

            ' The pages reader is closed before the next document opens a new one on the same
            ' command.
            idrPages.Close()

        End While
        ' The commands are disposed only after all documents are read; the connections are left
        ' open for the caller.
        idrDocs.Close()
        docsCommand.Dispose()
        pagesCommand.Dispose()
        scmdsrc.Dispose()
        initialcommand.Dispose()
    End Sub
#End Region
End Class
