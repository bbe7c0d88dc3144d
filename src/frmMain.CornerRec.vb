' Converts corner-record documents from a source database and image store into a destination
' document database. Each source document row becomes a Documents row and, for a new number only,
' instrument, event log, department-instrument and legal rows. Each page row then has its .bin
' image copied or moved into a dated folder under the destination resource path as a .tif, with
' optional annotation conversion, and is recorded in Images. Form controls supply the path ids,
' date, folder name, instrument, department and copy mode. Both connections must already be open;
' the caller keeps ownership of them.
Imports System.Data
Imports System.Data.OleDb
Imports System.IO
Imports Atalasoft.Annotate
Imports Atalasoft.Imaging
Imports Atalasoft.Imaging.WinControls
Imports Atalasoft.Annotate.Layers
Imports Atalasoft.Imaging.Codec
Imports System.Drawing
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs the whole conversion in one pass over the source document table named by sDTname, with
    ''' a nested reader per document over the page table named by sDLname. Errors outside the Try
    ''' blocks stop the run and leave the readers and commands open.
    ''' </summary>
    Public Sub ConvertCornerRec(ByVal conSrc As OleDbConnection, ByVal condest As OleDbConnection)
        Dim cmdSrc As New OleDbCommand
        Dim cmdSrc2 As New OleDbCommand
        Dim cmdSrc3 As New OleDbCommand
        Dim cmdDest As New OleDbCommand
        Dim myAnnotations As New AXAnnotations
        Dim bCopyFileFailed As Boolean

        Dim dr As OleDbDataReader
        Dim dr2 As OleDbDataReader
        Dim dtInstruments As DataTable


        Dim dateDocDate As Date

        Dim lCity As Integer
        Dim lSubdivision As Integer
        Dim lDept As Integer
        Dim lDocID As Integer
        Dim lDocIDOld As Integer
        Dim lPath As Integer
        Dim lAnnPath As Integer
        Dim lInstrumentID As Integer

        Dim lDeptInstID As Integer
        Dim lImageID As Integer

        Dim lPage As Integer
        Dim sDocNumberMask As String
        Dim sSec As String
        Dim sFileName As String
        Dim sDeptName As String = String.Empty
        Dim sImageFolderName As String
        Dim sDocDate As String
        Dim sComment As String = String.Empty
        Dim sTwp As String
        Dim sBook As String = String.Empty
        Dim sPage As String = String.Empty
        Dim sRge As String
        Dim sFileNumber As String
        Dim sInstrument As String
        Dim sDefaultArtifactsPath As String = String.Empty
        Dim sImageSource As String
        Dim sImageFilePath As String
        Dim sAnnPath As String
        Dim sImageDest As String
        Dim sFolder As String
        Dim sDocNumber As String
        Dim sQuery As String
        Dim lObjectID As Integer
        Dim iImages As Integer
        Dim lXtenderDocID As Integer
        Dim sPageNum As String
        ' City and subdivision are never looked up here, so every Legals row gets 0 for both.
        lSubdivision = 0
        lCity = 0

        ' Both path ids are row keys into ae_paths. A blank box falls back to 1 for images and 2
        ' for annotations; non-numeric text gives 0 through Val.
        If txtSrcImages.Text <> "" Then
            lPath = CInt(Val(txtSrcImages.Text & ""))
        Else
            lPath = 1
        End If

        If txtAnnPath.Text <> "" Then
            lAnnPath = CInt(Val(txtAnnPath.Text & ""))
        Else
            lAnnPath = 2
        End If

        sDocNumberMask = txtDocNumber.Text & String.Empty
        cmdSrc.Connection = conSrc
        cmdSrc2.Connection = conSrc
        cmdSrc3.Connection = conSrc
        cmdDest.Connection = condest

        sInstrument = cboInstruments.Text()
        ' Instruments are cached in a DataTable and reloaded only when a new instrument is
        ' inserted.
        dtInstruments = GetInstruments(condest)


        ' An invalid or blank date falls back to 1/1/1908. Every document in the run shares this
        ' record date, which also names its image folder.
        If IsDate(txtDate.Text) Then
            sDocDate = CStr(DateValue(txtDate.Text))
        Else
            sDocDate = CStr(DateValue("1/1/1908"))
        End If

        sImageFolderName = txtImageFolderName.Text() & String.Empty

        If String.IsNullOrEmpty(sImageFolderName) Then
            sImageFolderName = "CNR_REC"
        Else
            sImageFolderName = txtImageFolderName.Text
        End If


        sQuery = "SELECT * FROM xtender." & sDTname
        cmdSrc.CommandText = sQuery
        dr = cmdSrc.ExecuteReader()
        ' Source columns are read positionally by meaning: field1 is the document number, field2
        ' the section, field3 the township and field4 the range.
        Do While dr.Read
            lXtenderDocID = CInt(Val(dr("docid") & ""))
            sDocNumber = Trim(dr("field1") & "")
            sFileNumber = ""
            sSec = CStr(dr("field2") & "")
            If Not String.IsNullOrEmpty(sSec) Then
                ' Section is padded to two digits, so "5" becomes "05"; an empty section stays
                ' empty.
                sSec = sSec.PadLeft(2, "0"c)
            End If
            sTwp = CStr(dr("field3") & "")
            If sTwp = "0" Then
                sTwp = String.Empty
            End If
            sRge = CStr(dr("field4") & "")
            If sRge = "0" Then
                sRge = String.Empty
            End If

            ' The department is resolved again for every row, by the name shown in the combo box;
            ' a blank box gives department 0.
            If cboDepartments.Text <> "" Then
                lDept = GetDeptID(condest, cboDepartments.Text)
            Else
                lDept = 0
            End If
            iImages = CInt(Val(dr("numobjects") & ""))
            ' DocNumber is cut to its first 20 characters, so two long numbers sharing that prefix
            ' resolve to the same destination document.
            If sDocNumber.Length > 20 Then
                WriteLogEntry("Truncating DocNumber for doc " & sDocNumber)
                sDocNumber = sDocNumber.Substring(0, 20)
                If sFileNumber.Length > 20 Then
                    sFileNumber = sFileNumber.Substring(0, 20)
                End If
            End If
            UpdateStatus("Converting data for doc " & sDocNumber, False)

            ' A result of 0 means no destination document has this number. Only then are the
            ' dependent rows created; for an existing number the code still converts its pages
            ' against the existing id.
            lDocID = GetDocID(condest, sDocNumber)
            lDocIDOld = lDocID
            If lDocID = 0 Then
                sQuery = "INSERT INTO Documents (DocNumber, DepartmentID, Pages, RecordDateTime, FileNumber, CreateDateTime) VALUES ('" & SqlSafe(sDocNumber) & "', " & lDept & ", " & iImages & ", '" & sDocDate & "', '" & SqlSafe(sFileNumber) & "', '" & Now.ToShortDateString & " " & Now.ToShortTimeString & "')"
                cmdDest.CommandText = sQuery
                cmdDest.ExecuteNonQuery()
                ' The new id is read back by number rather than returned by the insert, so this
                ' depends on DocNumber being unique.
                lDocID = GetDocID(condest, sDocNumber)

                lInstrumentID = GetInstrumentID(dtInstruments, sInstrument)
                If lInstrumentID = 0 Then
                    sQuery = "INSERT INTO Instruments ([Name], [IsDocumentType], [Active], [CanRelease]) Values ('" & SqlSafe(sInstrument) & "', " & 1 & ", " & 1 & ", " & 0 & ")"
                    cmdDest.CommandText = sQuery
                    cmdDest.ExecuteNonQuery()
                    dtInstruments.Clear()
                    dtInstruments = GetInstruments(condest)
                    lInstrumentID = GetInstrumentID(dtInstruments, sInstrument)
                End If


                sQuery = "INSERT INTO EventLog ([Title], [UserID], [EventDateTime], [Details], [ItemType], [ItemID], [Workstation]) VALUES ('Document Created', " & 1 & ", '" & Now.ToLongTimeString & " " & Now.ToShortDateString & "', 'Document was converted into Document Pro.', " & 2 & ", " & lDocID & ", '" & GetMachineName() & "')"
                cmdDest.CommandText = sQuery
                cmdDest.ExecuteNonQuery()

                'Add InstrumentType record
                sQuery = "INSERT INTO DocInstruments ([DocID], [InstrumentID], [Book], [Page], [IsPrimary]) VALUES (" & lDocID & ", " & lInstrumentID & ", '" & SqlSafe(sBook) & "', '" & SqlSafe(sPage) & "', " & 1 & ")"
                cmdDest.CommandText = sQuery
                cmdDest.ExecuteNonQuery()

                'add DeptInstrument record if it doesnt exist in DeptInstruments
                sQuery = "SELECT DeptInstrumentID FROM DeptInstruments WHERE DeptID = " & lDept & " AND  InstrumentID = " & lInstrumentID
                cmdDest.CommandText = sQuery
                ' With no matching row ExecuteScalar returns Nothing, and CInt turns that into 0,
                ' which triggers the insert.
                lDeptInstID = CInt(cmdDest.ExecuteScalar())
                If lDeptInstID = 0 Then
                    sQuery = "INSERT INTO DeptInstruments (DeptID, InstrumentID) VALUES (" & lDept & ", " & lInstrumentID & ")"
                    cmdDest.CommandText = sQuery
                    cmdDest.ExecuteNonQuery()
                End If


                sQuery = "INSERT INTO Legals ([DocID], [CityID], [SubdivisionID], [Twp], [Rge], [Sec], [Notes]) VALUES (" & lDocID & ", " & lCity & ", " & lSubdivision & ", '" & SqlSafe(sTwp) & "', '" & SqlSafe(sRge) & "', '" & SqlSafe(sSec) & "', '" & SqlSafe(sComment) & "')"
                cmdDest.CommandText = sQuery
                cmdDest.ExecuteNonQuery()

            Else
                WriteLogEntry("Document record exists for doc " & sDocNumber)
            End If
            sQuery = "SELECT * FROM xtender." & sDLname & " WHERE DocID = " & lXtenderDocID & " ORDER BY ObjectID"
            cmdSrc2.CommandText = sQuery
            dr2 = cmdSrc2.ExecuteReader
            ' The resource path, department name and both source paths are queried again for each
            ' document even though only the department name can change.
            sQuery = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
            cmdDest.CommandText = sQuery
            sDefaultArtifactsPath = CStr(cmdDest.ExecuteScalar() & "\Images\")

            sDeptName = GetDeptName(condest, lDocID)
            sQuery = "SELECT path FROM xtender.ae_paths WHERE pathid = " & lPath
            cmdSrc3.CommandText = sQuery
            ' Images live under the ae_paths path, then the image folder name, then a "0" folder;
            ' annotations live under their own path plus "0".
            sImageFilePath = CStr(cmdSrc3.ExecuteScalar() & "\" & sImageFolderName & "\0")

            sQuery = "SELECT path FROM xtender.ae_paths WHERE pathid = " & lAnnPath
            cmdSrc3.CommandText = sQuery
            sAnnPath = CStr(cmdSrc3.ExecuteScalar() & "\0")
            myAnnotations.AnnotationsPath = sAnnPath


            dateDocDate = CDate(DateValue(sDocDate) & "")
            ' The relative folder is department, year, month abbreviation and day; for department
            ' "Land" and 1/1/1908 it is "Land\1908\Jan\01". The month text follows the current
            ' culture.
            sFolder = sDeptName & "\" & Format(dateDocDate, "yyyy\\MMM\\dd")

            Do While dr2.Read
                lPage = CInt(Val(dr2("pagenum") & ""))
                sPageNum = lPage.ToString.PadLeft(4, "0")
                lObjectID = CInt(Val(dr2("objectid") & ""))
                bCopyFileFailed = False
                ' Source files are bucketed 1024 per subfolder by object id. Object 2500 gives
                ' 2500/1024 = 2.44, which Int floors to 2, so the folder is "...\0\2".
                sImageSource = sImageFilePath & "\" & Int(lObjectID / 1024)
                ' The destination name is the document number, a dash, the page number padded to
                ' four digits, and ".tif". For example, page 3 gives "KEY-0003.tif".
                sFileName = sDocNumber & "-" & lPage.ToString.PadLeft(4, "0") & ".tif"
                UpdateStatus("Converting images for doc " & sDocNumber, False)
                ' Loop thru files and find correct source file
                If Directory.Exists(sImageSource) Then
                    Dim di As New IO.DirectoryInfo(sImageSource)
                    Dim aryFi As IO.FileInfo() = di.GetFiles("*.bin", SearchOption.TopDirectoryOnly)
                    Dim fi As IO.FileInfo
                    For Each fi In aryFi
                        sFileName = fi.Name
                        ' Val reads only the leading number of the file name, so "2500.bin"
                        ' matches object 2500. The first match ends the search.
                        If Val(sFileName) = dr2("objectid") Then
                            sFileName = sFileName.Substring(0, sFileName.LastIndexOf("."))
                            sFileName = sDocNumber & "-" & lPage.ToString.PadLeft(4, "0") & ".tif"
                            sImageDest = sDefaultArtifactsPath & sFolder
                            If Not Directory.Exists(sImageDest) Then
                                Directory.CreateDirectory(sImageDest)
                            End If
                            If File.Exists(fi.FullName) Then
                                ' Copy mode overwrites an existing destination; only that
                                ' overwrite is guarded, and a failed first copy raises out of the
                                ' method. Skip mode copies without overwrite, so an existing file
                                ' throws, is logged and flagged. Any other choice moves the source
                                ' file.
                                If radCopy.Checked = True Then
                                    If File.Exists(sImageDest & "\" & sFileName) Then
                                        Try
                                            File.Copy(fi.FullName, sImageDest & "\" & sFileName, True)
                                        Catch ex As Exception
                                            WriteLogEntry("Overwriting file " & sFileName)
                                            bCopyFileFailed = True
                                        End Try
                                    Else
                                        File.Copy(fi.FullName, sImageDest & "\" & sFileName, True)
                                    End If
                                ElseIf radCopySkip.Checked = True Then
                                    Try
                                        File.Copy(fi.FullName, sImageDest & "\" & sFileName)
                                    Catch ex As Exception
                                        WriteLogEntry(sFileName & " image file already exists")
                                        bCopyFileFailed = True
                                    End Try
                                Else
                                    Try
                                        File.Move(fi.FullName, sImageDest & "\" & sFileName)
                                    Catch ex As Exception
                                        WriteLogEntry(sFileName & " image file already exists")
                                        bCopyFileFailed = True
                                    End Try
                                End If
                                ' Annotations are skipped when the copy or move failed, so they
                                ' are never attached to a stale or missing destination file.
                                If chkConvertAnnotations.Checked = True AndAlso Not bCopyFileFailed Then
                                    Try
                                        ' Annotations are converted for the objectid against the
                                        ' destination file, once the copy or move has placed it.
                                        myAnnotations.AddAnnotations(lObjectID, sImageDest & "\" & sFileName, True)
                                    Catch ex As Exception
                                        WriteLogEntry(sDocNumber & "> Error converting annotations: " & fi.FullName)
                                    End Try
                                End If
                            Else
                                WriteLogEntry(sDocNumber & "> File not found: " & fi.FullName)
                            End If
                            Exit For
                        Else
                            ' The loop sets sFileName to each .bin name it examines, so every
                            ' non-matching file restores the .tif name that the Images lookup
                            ' below needs.
                            sFileName = sDocNumber & "-" & lPage.ToString.PadLeft(4, "0") & ".tif"
                        End If
                    Next
                Else
                    WriteLogEntry("File not found for doc " & sDocNumber)

                End If
                ' The Images row is added whether or not a source file was found. Its key is the
                ' document id and .tif name, so a rerun does not duplicate page rows.
                lImageID = CInt(GetImageID(condest, lDocID, sFileName))
                If lImageID = 0 Then
                    sQuery = "INSERT INTO Images ([DocID], [RelativePath], [FileName], [PageNumber]) VALUES (" & lDocID & ", '" & SqlSafe(sFolder) & "', '" & SqlSafe(sFileName) & "', " & lPage & ")"
                    cmdDest.CommandText = sQuery
                    cmdDest.ExecuteNonQuery()
                Else
                    WriteLogEntry("Image table record exists for FileName " & sFileName)
                End If
            Loop
            ' The page reader is closed before the next document row is read because cmdSrc2 is
            ' reused for the next document.
            dr2.Close()
        Loop
        ' Only the readers and commands are released here; both connections stay open for the
        ' caller.
        dr.Close()
        cmdSrc.Dispose()
        cmdSrc2.Dispose()
        cmdSrc3.Dispose()
        cmdDest.Dispose()
    End Sub


End Class
