' Migrates document records and page images from the source database's xtender tables into a
' destination document database, one source document row at a time. For each source row it assigns
' a new sequential document number from the form's seed, then creates the Documents, EventLog and
' DocInstruments rows, plus Instruments and DeptInstruments rows where they are missing. It then
' walks that document's page rows. Each page's .bin file is found in a folder bucket derived from
' its object id, copied or moved into a dated folder under the destination resource path with a
' docnumber-page .tif name, optionally given annotations, and recorded in Images. Form controls
' supply paths, department, instrument, record date and copy mode, and mWarning is cleared at the
' start and set when the run is refused.
Imports System.IO
Imports System.Data.OleDb

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Takes an open source connection holding the xtender tables and an open destination
    ''' connection. cmd1, cmdPages and CMDFilePath run on the source and cmd2 on the destination;
    ''' separate source commands are used because the document reader stays open while the page and
    ''' path queries run.
    ''' </summary>
    Public Sub ConvertGrantorGrantee(ByVal conSrc As OleDbConnection, ByVal condest As OleDbConnection)
        Dim cmd1 As New OleDbCommand
        Dim cmdPages As New OleDbCommand
        Dim CMDFilePath As New OleDbCommand
        Dim cmd2 As New OleDbCommand
        Dim drDocs As OleDbDataReader, drPage As OleDbDataReader
        Dim bOverwriteError As Boolean

        Dim ann As New AXAnnotations

        Dim sFileNumber As String = ""
        Dim sSQL As String = String.Empty
        Dim sImageFolder5 As String = String.Empty
        Dim sFile As String = String.Empty
        Dim sDocNumSeed As String = String.Empty
        Dim sDocNumber As String = ""

        Dim lInstrumentID As Integer = 0
        Dim lDeptID As Integer = 0 'The department that we are tagged to
        Dim lDeptInstrumentID As Integer = 0
        Dim sInstrumentName As String = ""

        Dim dtInstruments As DataTable
        Dim sRecordDate As String = ""
        Dim dtRecordDate As Date

        Dim lImageObjectID As Integer = 0
        Dim lPageNumber As Integer = 0
        Dim lDocumentID As Integer = 0
        Dim lNewDocID As Integer = 0
        Dim lOldDocID As Integer = 0
        Dim lImageID As Integer = 0
        Dim lImagePathID As Integer = 0
        Dim lPages As Integer = 0
        Dim lAnnPathID As Integer = 0
        Dim sAnnPath As String = ""
        Dim strBook As String = ""
        Dim strPage As String = String.Empty
        Dim sPagePadded As String = ""
        Dim sPathBase As String = ""
        Dim sDepartmentName As String = ""
        Dim sImageRelativePath As String = ""
        Dim sSubFolder As String = ""

        ' Path ids index xtender.ae_paths. An empty box falls back to id 1 for images and 2 for
        ' annotations, while non-numeric text becomes 0 through Val.
        If txtSrcImages.Text <> "" Then
            lImagePathID = Val(txtSrcImages.Text & "")
        Else
            lImagePathID = 1
        End If

        If txtAnnPath.Text <> "" Then
            lAnnPathID = Val(txtAnnPath.Text & "")
        Else
            lAnnPathID = 2
        End If

        sDocNumSeed = txtDocNumber.Text & String.Empty

        cmd1.Connection = conSrc
        cmdPages.Connection = conSrc
        CMDFilePath.Connection = conSrc
        cmd2.Connection = condest

        mWarning = False

        sInstrumentName = cboInstruments.Text

        ' Instruments are loaded once into a table and searched in memory; the table is reloaded
        ' only after a new instrument is inserted.
        dtInstruments = GetInstruments(condest)

        ' One record date applies to every converted document, and an empty or unparsable date
        ' falls back to 1/1/1908. It is kept as a string so it can be concatenated into the insert
        ' and parsed back later for the folder path.
        If IsDate(txtDate.Text) Then
            sRecordDate = DateValue(txtDate.Text)
        Else
            sRecordDate = DateValue("1/1/1908")
        End If

        'First handle the Documents
        Dim sImagePathBase As String = ""

        ' The document reader is opened before the seed check, so the early exit below must close
        ' it along with the commands.
        sSQL = "SELECT * FROM xtender." & sDTname
        cmd1.CommandText = sSQL
        drDocs = cmd1.ExecuteReader

        ' Only an empty seed is refused. Text such as "abc" passes and Val turns it into 0, so
        ' numbering starts at 001.
        If txtDocNumber.Text = "" Then

            MessageBox.Show("Please enter a numeric value in the Document Number field")
            mWarning = True
            drDocs.Close()
            cmd1.Dispose()
            cmdPages.Dispose()
            CMDFilePath.Dispose()
            cmd2.Dispose()
            Exit Sub
        End If

        ' Instrument folder sits under the source image path and defaults to GRANTOR-GRANTEE.
        Dim sInstrumentFolder As String = txtImageFolderName.Text & String.Empty
        If String.IsNullOrEmpty(sInstrumentFolder) Then
            sInstrumentFolder = "GRANTOR-GRANTEE"
        Else
            sInstrumentFolder = txtImageFolderName.Text
        End If

        Dim lDocSeed As Integer = Val(sDocNumSeed & String.Empty)

        Do While drDocs.Read
            lOldDocID = Val(drDocs("docid") & "")
            ' The seed is incremented before use, so a seed of 100 gives the first document 101,
            ' and a seed of 5 gives 6, padded to "006".
            lDocSeed += 1
            sDocNumber = lDocSeed.ToString
            sDocNumber = sDocNumber.PadLeft(3, "0"c)
            sFileNumber = ""
            strBook = drDocs("field3") & ""
            strPage = drDocs("field2") & ""
            ' The department is looked up again for each document from the combo box; an empty
            ' choice leaves department 0.
            If cboDepartments.Text <> "" Then
                lDeptID = GetDeptID(condest, cboDepartments.Text)
            Else
                lDeptID = 0
            End If
            lPages = Val(drDocs("numobjects") & "")
            ' DocNumber is cut to its first 20 characters, and the cut is logged.
            If sDocNumber.Length > 20 Then
                WriteLogEntry("Truncating DocNumber for doc " & sDocNumber)
                sDocNumber = sDocNumber.Substring(0, 20)
            End If
            UpdateStatus("Converting data for doc " & sDocNumber, False)

            ' A result of 0 means no destination document has this number. An existing document is
            ' reused, so its pages are still copied and indexed, but no header, instrument, event
            ' or department rows are written for it again.
            lDocumentID = GetDocID(condest, sDocNumber)
            lNewDocID = lDocumentID

            If lDocumentID = 0 Then

                ' FileNumber is always empty here. CreateDateTime is built from the current short
                ' date and time.
                sSQL = "INSERT INTO Documents (DocNumber, DepartmentID, Pages, RecordDateTime, FileNumber, CreateDateTime)" & _
                                " VALUES ('" & sDocNumber & "', " & lDeptID & ", " & lPages & ", '" & sRecordDate & "', '" & sFileNumber & "', '" & Now.ToShortDateString & " " & Now.ToShortTimeString & "')"

                cmd2.CommandText = sSQL
                cmd2.ExecuteNonQuery()

                ' The new id is read back by document number because the insert returns none.
                lNewDocID = GetDocID(condest, sDocNumber)

                'Get The Instrument Record Or Enter If Not Found
                lInstrumentID = GetInstrumentID(dtInstruments, sInstrumentName)
                If lInstrumentID = 0 Then
                    'Insert and requery
                    sSQL = "INSERT INTO Instruments ([Name], [IsDocumentType], [Active], [CanRelease])" & _
                            " Values ('" & SqlSafe(sInstrumentName) & "', " & 1 & ", " & 1 & ", " & 0 & ")"
                    cmd2.CommandText = sSQL
                    cmd2.ExecuteNonQuery()
                    dtInstruments.Clear()
                    dtInstruments = GetInstruments(condest)
                    lInstrumentID = GetInstrumentID(dtInstruments, sInstrumentName)
                End If
                ' Each newly created document gets one event row tied to its new id and this
                ' machine's name.
                sSQL = "INSERT INTO EventLog ([Title], [UserID], [EventDateTime], [Details], [ItemType], [ItemID], [Workstation])" & _
                         " VALUES ('Document Created', " & 1 & ", '" & Now.ToLongTimeString & " " & Now.ToShortDateString() & "', 'Document was converted into Document Pro.'," & _
                         " " & 2 & ", " & lNewDocID & ", '" & GetMachineName() & "')"
                cmd2.CommandText = sSQL
                cmd2.ExecuteNonQuery()

                'when is IsPrimary set to true?
                sSQL = "INSERT INTO DocInstruments ([DocID], [InstrumentID], [Book], [Page], [IsPrimary]) VALUES (" & _
                    lNewDocID & ", " & lInstrumentID & ", '" & SqlSafe(strBook) & "', '" & SqlSafe(strPage) & "', " & 1 & ")"
                cmd2.CommandText = sSQL
                cmd2.ExecuteNonQuery()

                sSQL = "SELECT DeptInstrumentID FROM DeptInstruments WHERE DeptID = " & lDeptID & " AND " & _
                " InstrumentID = " & lInstrumentID
                cmd2.CommandText = sSQL
                ' ExecuteScalar returns Nothing when no row matches, and CInt(Nothing) gives 0,
                ' which the check below treats as a missing pair.
                lDeptInstrumentID = CInt(cmd2.ExecuteScalar)
                If lDeptInstrumentID = 0 Then 'Apparently this dept/instrument combo isnt in the table yet
                    sSQL = "INSERT INTO DeptInstruments (DeptID, InstrumentID) VALUES (" & lDeptID & ", " & lInstrumentID & ")"
                    cmd2.CommandText = sSQL
                    cmd2.ExecuteNonQuery()
                End If
            Else
                WriteLogEntry("Document record exists for doc " & sDocNumber)
            End If

            ' Pages are filtered by the source docid, and ordering by ObjectID sets the order of
            ' copies and Images inserts.
            sSQL = "SELECT * FROM xtender." & sDLname & " WHERE DocID = " & lOldDocID & " ORDER BY ObjectID"
            cmdPages.CommandText = sSQL
            drPage = cmdPages.ExecuteReader


            sSQL = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
            cmd2.CommandText = sSQL
            ' Target images go under the Images subfolder of the destination's resource_path
            ' option.
            sImageFolder5 = cmd2.ExecuteScalar & "\Images\"

            sDepartmentName = GetDeptName(condest, lNewDocID)

            'Determine image path
            sSQL = "SELECT path FROM xtender.ae_paths WHERE pathid = " & lImagePathID
            CMDFilePath.CommandText = sSQL
            ' Source images live under the ae_paths path, then the instrument folder, then "0";
            ' the per-page bucket is added below.
            sImagePathBase = CMDFilePath.ExecuteScalar & "\" & sInstrumentFolder & "\" & "0"

            'Determine annotations path
            sSQL = "SELECT path FROM xtender.ae_paths WHERE pathid = " & lAnnPathID
            CMDFilePath.CommandText = sSQL
            sAnnPath = CMDFilePath.ExecuteScalar & "\0"
            ' The annotations path is set for each document before its pages are processed, since
            ' AddAnnotations below relies on it.
            ann.AnnotationsPath = sAnnPath

            dtRecordDate = CDate(DateValue(sRecordDate) & "")

            ' The relative path is the department name followed by year, abbreviated month and day
            ' folders, and the same string is stored in Images.
            sImageRelativePath = sDepartmentName & "\" & Format(dtRecordDate, "yyyy\\MMM\\dd")
            Do While drPage.Read
                lPageNumber = Val(drPage("pagenum") & "")
                sPagePadded = lPageNumber.ToString.PadLeft(4, "0"c)
                lImageObjectID = Val(drPage("objectid") & "")
                bOverwriteError = False

                ' Source files are bucketed 1024 objects per folder. Object 2050 gives 2050/1024 ≈
                ' 2.002, and Int gives 2, so the folder is ...\0\2.
                sPathBase = sImagePathBase & "\" & Int(lImageObjectID / 1024)
                ' The target name is the document number plus a four-digit page, e.g. doc 006 page
                ' 3 gives 006-0003.tif. It is set before the search so the name holds even when no
                ' .bin matches.
                sFile = sDocNumber & "-" & lPageNumber.ToString.PadLeft(4, "0"c) & ".tif"

                UpdateStatus("Converting images for doc " & sDocNumber, False)
                If System.IO.Directory.Exists(sPathBase) Then
                    Dim oDir As New DirectoryInfo(sPathBase)
                    Dim oFileInfo As FileInfo
                    Dim oFilesInfo() As FileInfo
                    Dim lFI As Integer = 0
                    oFilesInfo = oDir.GetFiles("*.bin", SearchOption.TopDirectoryOnly)

                    While lFI < oFilesInfo.Length
                        oFileInfo = oFilesInfo(lFI)
                        sFile = oFileInfo.Name
                        ' Val reads the leading digits of the file name, so "2050.bin" matches
                        ' object 2050. The first match ends the search through Exit While.
                        If Val(sFile) = drPage("objectid") Then
                            sFile = sFile.Substring(0, sFile.LastIndexOf("."))
                            sFile = sDocNumber & "-" & lPageNumber.ToString.PadLeft(4, "0"c) & ".tif"
                            sSubFolder = sImageFolder5 & sImageRelativePath
                            If Not System.IO.Directory.Exists(sSubFolder) Then
                                'Now copy this file and write the database record for the image
                                System.IO.Directory.CreateDirectory(sSubFolder)
                            End If
                            If System.IO.File.Exists(oFileInfo.FullName) Then
                                ' radCopy overwrites. radCopySkip copies without overwrite, so an
                                ' existing target throws and is logged. Otherwise the file is
                                ' moved, which also fails if the target exists. Any failure sets
                                ' bOverwriteError.
                                If radCopy.Checked Then
                                    If System.IO.File.Exists(sSubFolder & "\" & sFile) Then
                                        Try
                                            System.IO.File.Copy(oFileInfo.FullName, sSubFolder & "\" & sFile, True)
                                        Catch ex As Exception
                                            WriteLogEntry("Overwriting file " & sFile)
                                            bOverwriteError = True
                                        End Try
                                    Else
                                        System.IO.File.Copy(oFileInfo.FullName, sSubFolder & "\" & sFile, True)
                                    End If
                                ElseIf radCopySkip.Checked Then
                                    Try
                                        System.IO.File.Copy(oFileInfo.FullName, sSubFolder & "\" & sFile)
                                    Catch ex As Exception
                                        WriteLogEntry(sFile & " image file already exists")
                                        bOverwriteError = True
                                    End Try
                                Else
                                    Try
                                        System.IO.File.Move(oFileInfo.FullName, sSubFolder & "\" & sFile)
                                    Catch ex As Exception
                                        WriteLogEntry(sFile & " image file already exists")
                                        bOverwriteError = True
                                    End Try
                                End If

                                ' Annotations are converted only when the image itself landed
                                ' without error, keyed by the source object id and written against
                                ' the new tif.
                                If chkConvertAnnotations.Checked AndAlso Not bOverwriteError Then
                                    'Load the annotation for the original binary file
                                    Try
                                        ann.AddAnnotations(lImageObjectID, sSubFolder & "\" & sFile, True)
                                    Catch ex As Exception
                                        WriteLogEntry(sDocNumber & "> Error converting annotations: " & oFileInfo.FullName)
                                    End Try

                                End If
                            Else
                                WriteLogEntry(sDocNumber & "> File not found: " & oFileInfo.FullName)
                            End If

                            Exit While
                        End If
                        ' Restores the target name after a non-matching file name was put in
                        ' sFile, so the Images row below always uses docnumber-page.tif.
                        sFile = sDocNumber & "-" & lPageNumber.ToString.PadLeft(4, "0"c) & ".tif"
                        lFI += 1
                    End While

                Else
                    WriteLogEntry("File not found for doc " & sDocNumber)
                End If

                ' The Images row is inserted whether or not a .bin was found or copied. The lookup
                ' by document and file name keeps reruns from adding duplicates.
                lImageID = GetImageID(condest, lNewDocID, sFile)
                If lImageID = 0 Then 'Check to see if the image already exists for the document in the image table
                    ' OleDb binds ? placeholders by position, so the AddWithValue order must match
                    ' the column order; the parameter names are only labels.
                    sSQL = "INSERT INTO Images ([DocID], [RelativePath], [FileName], [PageNumber]) VALUES (?, ?, ?, ?)"
                    cmd2.CommandText = sSQL
                    ' cmd2 is shared with the concatenated statements, so its parameters are
                    ' cleared before and after this insert.
                    cmd2.Parameters.Clear()
                    cmd2.Parameters.AddWithValue("@DocID", lNewDocID)
                    cmd2.Parameters.AddWithValue("@RelativePath", sImageRelativePath)
                    cmd2.Parameters.AddWithValue("@FileName", sFile)
                    cmd2.Parameters.AddWithValue("@PageNumber", lPageNumber)
                    cmd2.ExecuteNonQuery()
                    cmd2.Parameters.Clear()
                Else
                    WriteLogEntry("Image table record exists for FileName " & sFile)
                End If
            Loop
            ' The page reader is closed before the next document so cmdPages can run again.
            drPage.Close()
        Loop
        drDocs.Close()

        ' Only the commands are disposed; both connections are left open for the caller.
        cmd1.Dispose()
        cmdPages.Dispose()
        CMDFilePath.Dispose()
        cmd2.Dispose()

    End Sub
End Class
