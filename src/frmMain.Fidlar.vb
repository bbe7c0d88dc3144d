' Copies documents from a source database into the destination document tables and image folders.
' Each source document row gets a destination Documents record, and a new record also gets an
' instrument, an event log entry and instrument links. The document's object rows are then read in
' ObjectID order. Each object's .bin file is found in a numbered subfolder, copied or moved to a
' date-based folder under a .tif name, optionally has annotations converted, and is recorded in
' Images. Form controls supply the path ids, folder name, date, department, instrument and
' transfer mode, and a nested reader is opened on conSrc while the outer one is still open.
Imports System.IO
Imports Atalasoft.Imaging
Imports Atalasoft.Annotate
Imports Atalasoft.Utils
Imports System.Data.OleDb

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Both connections must already be open, because the commands run without ever opening them;
    ''' conSrc is only read from and condest receives all inserts.
    ''' </summary>
    Public Sub ConvertFidlar(ByVal conSrc As OleDbConnection, ByVal condest As OleDbConnection)
        'one by one get all doc # and doc id from source. assign records from destination.

        Dim SRCdtcmd As New OleDbCommand
        Dim SRClscmd As New OleDbCommand
        Dim PATHcmd As New OleDbCommand
        Dim DESTcmd As New OleDbCommand
        Dim dtadapt As New OleDbDataAdapter
        Dim drSrcDT, drSrcLs As OleDbDataReader
        Dim dt As New DataTable
        Dim dtInstruments As DataTable
        Dim aXAnnotations As New AXAnnotations
        Dim bSkipOverwrite As Boolean
        Dim sSQL As String
        Dim sDocFilter As String = String.Empty
        Dim spage As String = String.Empty
        Dim CaseNumber As String = String.Empty
        Dim dtmDate As Date
        Dim iSrcDocID, iDestDocID, iDocID, iDeptID, iInstrumentID As Integer
        Dim iDeptInstID, iPageNum, iObjectID, iImageID, iSrcPath, iAnnPathID, iNumObjects As Integer
        Dim sSrcPath, sDocNumber, sInstrument, sDepartment, sFoldername, sDate, sMinor, sFileNumber, sbook, spage2 As String
        Dim sDestPath, sAnnPath, sRelPath, sPathDATSL, sKey, sImgFile, sSrcFolder, sDestFolder As String

        ' Val reads leading digits, so text that is not numeric gives 0; an empty box defaults the
        ' image path id to 1 here and the annotation path id to 2 below.
        If txtSrcImages.Text <> "" Then
            iSrcPath = Val(txtSrcImages.Text & "")
        Else
            iSrcPath = 1
        End If

        If txtAnnPath.Text <> "" Then
            iAnnPathID = Val(txtAnnPath.Text & "")
        Else
            iAnnPathID = 2
        End If

        sDocFilter = txtDocNumber.Text & String.Empty
        SRCdtcmd.Connection = conSrc
        SRClscmd.Connection = conSrc
        PATHcmd.Connection = conSrc
        DESTcmd.Connection = condest
        sInstrument = cboInstruments.Text
        ' Instruments are loaded once and reloaded only after a new instrument is inserted, so
        ' lookups inside the loop see that insert.
        dtInstruments = GetInstruments(condest)
        sFoldername = txtImageFolderName.Text & String.Empty
        ' An empty folder name falls back to "REAL", which becomes a segment of the source image
        ' path built further down.
        If String.IsNullOrEmpty(sFoldername) Then
            sFoldername = "REAL"
        Else
            sFoldername = txtImageFolderName.Text
        End If

        sSQL = "SELECT * FROM xtender." & sDTname
        SRCdtcmd.CommandText = sSQL
        dtadapt.SelectCommand = SRCdtcmd
        dtadapt.Fill(dt)
        ' This reader drives the outer loop, one pass per source document row.
        drSrcDT = SRCdtcmd.ExecuteReader

        While drSrcDT.Read
            ' docid keys the object query below, and field1 is taken as the document number after
            ' trimming.
            iSrcDocID = Val(drSrcDT.Item("docid") & "")
            sDocNumber = Trim(drSrcDT.Item("field1") & String.Empty)

            ' Every document gets the same date from txtDate; it is kept only if it parses and its
            ' year is after 1800, so "13/45/2020" is logged and replaced by 1/1/1908.
            sDate = txtDate.Text
            If Not String.IsNullOrEmpty(sDate) Then
                If IsDate(sDate) AndAlso Year(DateValue(sDate)) > 1800 Then
                    Dim dtmTemp As Date = DateValue(sDate)
                    sDate = dtmTemp.ToShortDateString
                Else
                    WriteLogEntry(sDocNumber & "> invalid record date " & sDate & ". Defaulting to 1/1/1908.")
                    sDate = DateValue("1/1/1908")
                End If
            Else
                sDate = DateValue("1/1/1908")
            End If

            sFileNumber = ""
            sbook = drSrcDT.Item("field3") & ""
            spage = drSrcDT.Item("field4") & ""

            ' The department id is looked up again for each document; with no department chosen it
            ' is 0.
            If cboDepartments.Text <> "" Then
                iDeptID = GetDeptID(condest, cboDepartments.Text)
            Else
                iDeptID = 0
            End If

            iNumObjects = Val(drSrcDT.Item("numobjects") & "")

            ' Document numbers are capped at 20 characters, so a 25-character number keeps its
            ' first 20 and the lookup and inserts below use that shortened value.
            If sDocNumber.Length > 20 Then
                WriteLogEntry("Truncating DocNumber for doc " & sDocNumber)
                sDocNumber = sDocNumber.Substring(0, 20)
            End If

            UpdateStatus("Converting data for doc " & sDocNumber, False)
            ' A result of 0 is treated as no destination record; after the insert the id is read
            ' again so the child rows get the new DocID.
            iDocID = GetDocID(condest, sDocNumber)
            iDestDocID = iDocID

            'check if doc record exists
            If iDocID = 0 Then
                'insert doc record
                sSQL = "INSERT INTO Documents (DocNumber, DepartmentID, Pages, RecordDateTime, FileNumber, CreateDateTime) VALUES ('" & SqlSafe(sDocNumber) & "', " & iDeptID & ", " & iNumObjects & ", '" & sDate & "', '" & sFileNumber & "', '" & Now.ToShortDateString & " " & Now.ToShortTimeString & "')"
                DESTcmd.CommandText = sSQL
                DESTcmd.ExecuteNonQuery()
                iDestDocID = GetDocID(condest, sDocNumber)

                'check if instrument exists
                iInstrumentID = GetInstrumentID(dtInstruments, sInstrument)

                ' A missing instrument is created, then the table is reloaded so GetInstrumentID
                ' can return the new id.
                If iInstrumentID = 0 Then
                    'create instrument record
                    sSQL = "INSERT INTO Instruments ([Name], [IsDocumentType], [Active], [CanRelease]) Values ('" & SqlSafe(sInstrument) & "', " & 1 & ", " & 1 & ", " & 0 & ")"
                    DESTcmd.CommandText = sSQL
                    DESTcmd.ExecuteNonQuery()
                    dtInstruments.Clear()
                    dtInstruments = GetInstruments(condest)
                    iInstrumentID = GetInstrumentID(dtInstruments, sInstrument)
                End If

                'add event for creation
                sSQL = "INSERT INTO EventLog ([Title], [UserID], [EventDateTime], [Details], [ItemType], [ItemID], [Workstation]) VALUES ('Document Created', " & 1 & ", '" & Now.ToLongTimeString & " " & Now.ToShortDateString & "', 'Document was converted into Document Pro.', " & 2 & ", " & iDestDocID & ", '" & GetMachineName() & "')"
                DESTcmd.CommandText = sSQL
                DESTcmd.ExecuteNonQuery()

                'add instrument record for doc instruments
                sSQL = "INSERT INTO DocInstruments ([DocID], [InstrumentID], [Book], [Page], [IsPrimary]) VALUES (" & iDestDocID & ", " & iInstrumentID & ", '" & SqlSafe(sbook) & "', '" & SqlSafe(spage) & "', " & 1 & ")"
                DESTcmd.CommandText = sSQL
                DESTcmd.ExecuteNonQuery()

                sSQL = "SELECT DeptInstrumentID FROM DeptInstruments WHERE DeptID = " & iDeptID & " AND  InstrumentID = " & iInstrumentID
                DESTcmd.CommandText = sSQL
                ' ExecuteScalar gives Nothing when no row matches, and that converts to 0 in the
                ' Integer, which triggers the association insert.
                iDeptInstID = DESTcmd.ExecuteScalar()
                'add dept instrument association if it doesn't exist
                If iDeptInstID = 0 Then
                    sSQL = "INSERT INTO DeptInstruments (DeptID, InstrumentID) VALUES (" & iDeptID & ", " & iInstrumentID & ")"
                    DESTcmd.CommandText = sSQL
                    DESTcmd.ExecuteNonQuery()
                End If

            Else
                ' An existing document skips all of the record inserts above but still goes
                ' through the image pass below.
                WriteLogEntry("Document record exists for doc " & sDocNumber)
            End If

            ' Object rows are ordered by ObjectID, and their pagenum sets the page part of each
            ' image name.
            sSQL = "SELECT * FROM xtender." & sDLname & " WHERE DocID = " & iSrcDocID & " ORDER BY ObjectID"
            SRClscmd.CommandText = sSQL
            drSrcLs = SRClscmd.ExecuteReader

            sSQL = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
            DESTcmd.CommandText = sSQL
            ' The destination root is the resource_path option plus "\Images\", read again for
            ' each document.
            sDestPath = DESTcmd.ExecuteScalar & "\Images\"
            sDepartment = GetDeptName(condest, iDestDocID)

            sSQL = "SELECT path FROM xtender.ae_paths WHERE pathid = " & iSrcPath
            PATHcmd.CommandText = sSQL
            ' A path "D:\data" with folder REAL gives "D:\data\REAL\0", and the object subfolder
            ' is appended to that; the annotation path is built the same way without the folder.
            sSrcPath = PATHcmd.ExecuteScalar & "\" & sFoldername & "\0"
            sSQL = "SELECT path FROM xtender.ae_paths WHERE pathid = " & iAnnPathID
            PATHcmd.CommandText = sSQL
            sAnnPath = PATHcmd.ExecuteScalar & "\0"
            dtmDate = DateValue(sDate) & ""
            ' In Format, "\\" yields a literal backslash, so 1/1/1908 with department Deeds gives
            ' "Deeds\1908\Jan\01", where the month abbreviation follows the current culture.
            sRelPath = sDepartment & "\" & Format(dtmDate, "yyyy\\MMM\\dd")

            While drSrcLs.Read
                iPageNum = Val(drSrcLs.Item("pagenum") & "")
                spage2 = iPageNum.ToString.PadLeft(4, "0")
                iObjectID = Val(drSrcLs.Item("objectid") & "")
                bSkipOverwrite = False
                ' Objects are grouped 1024 per subfolder, so object 5000 gives Int(4.88) = 4 and
                ' the folder "...\0\4".
                sSrcFolder = sSrcPath & "\" & Int(iObjectID / 1024)
                ' This expected name, such as "123-0003.tif" for page 3, is what the Images row
                ' gets even when no source file is found.
                sImgFile = sDocNumber & "-" & iPageNum.ToString.PadLeft(4, "0") & ".tif"

                UpdateStatus("Converting images for doc " & sDocNumber, False)
                If Directory.Exists(sSrcFolder) Then
                    Dim DirInfo As New IO.DirectoryInfo(sSrcFolder)
                    Dim aryFiles() As IO.FileInfo
                    Dim file1 As IO.FileInfo

                    aryFiles = DirInfo.GetFiles("*.bin", SearchOption.TopDirectoryOnly)
                    For Each file1 In aryFiles
                        sImgFile = file1.Name
                        ' Val reads the leading number of a name such as "5000.bin" and compares
                        ' it with the object id; Exit For stops at the first match.
                        If Val(sImgFile) = drSrcLs.Item("objectid") Then
                            sImgFile = sImgFile.Substring(0, sImgFile.LastIndexOf("."))
                            sImgFile = sDocNumber & "-" & iPageNum.ToString.PadLeft(4, "0") & ".tif"
                            sDestFolder = sDestPath & sRelPath
                            If Not Directory.Exists(sDestFolder) Then Directory.CreateDirectory(sDestFolder)
                            If File.Exists(file1.FullName) Then
                                ' Copy mode overwrites, and a failed overwrite is logged and skips
                                ' annotations. Copy-skip copies without overwrite, so an existing
                                ' file throws and is logged. Any other mode moves the file, which
                                ' fails and leaves the source in place when the target exists.
                                If radCopy.Checked Then
                                    If File.Exists(sDestFolder & "\" & sImgFile) Then
                                        Try
                                            File.Copy(file1.FullName, sDestFolder & "\" & sImgFile, True)
                                        Catch ex As Exception
                                            WriteLogEntry("Overwriting file " & sImgFile)
                                            bSkipOverwrite = True
                                        End Try
                                    Else
                                        File.Copy(file1.FullName, sDestFolder & "\" & sImgFile, True)
                                    End If
                                ElseIf radCopySkip.Checked Then
                                    Try
                                        File.Copy(file1.FullName, sDestFolder & "\" & sImgFile)
                                    Catch ex As Exception
                                        WriteLogEntry(sImgFile & " image file already exists")
                                        bSkipOverwrite = True
                                    End Try
                                Else
                                    Try
                                        File.Move(file1.FullName, sDestFolder & "\" & sImgFile)
                                    Catch ex As Exception
                                        WriteLogEntry(sImgFile & " image file already exists")
                                        bSkipOverwrite = True
                                    End Try
                                End If
                                ' Annotations are tied to the object id and written to the
                                ' destination file name, once the copy or move has placed it.
                                If chkConvertAnnotations.Checked AndAlso Not bSkipOverwrite Then
                                    ' A failed annotation conversion is only logged, so the image
                                    ' still gets its Images row and the loop carries on.
                                    Try
                                        aXAnnotations.AddAnnotations(iObjectID, sDestFolder & "\" & sImgFile, True)
                                    Catch ex As Exception
                                        WriteLogEntry(sDocNumber & "> Error converting annotations: " & file1.FullName)
                                    End Try
                                End If
                            Else
                                WriteLogEntry(sDocNumber & "> File not found: " & file1.FullName)
                            End If
                            Exit For
                        Else
                            ' The loop overwrote sImgFile with each .bin name, so resetting it
                            ' here makes sure the Images lookup below always uses the .tif name.
                            sImgFile = sDocNumber & "-" & iPageNum.ToString.PadLeft(4, "0") & ".tif"
                        End If
                    Next
                Else
                    ' A missing object folder is only logged, and the Images row is still added
                    ' for the expected name.
                    WriteLogEntry("File not found for doc " & sDocNumber)
                End If

                ' A result of 0 means there is no row for this DocID and file name, so rerunning
                ' the conversion does not duplicate Images rows.
                iImageID = GetImageID(condest, iDestDocID, sImgFile)
                If iImageID = 0 Then
                    'add new image table row
                    sSQL = "INSERT INTO Images ([DocID], [RelativePath], [FileName], [PageNumber]) VALUES (" & iDestDocID & ", '" & SqlSafe(sRelPath) & "', '" & SqlSafe(sImgFile) & "', " & iPageNum & ")"
                    DESTcmd.CommandText = sSQL
                    DESTcmd.ExecuteNonQuery()
                Else
                    WriteLogEntry("Image table record exists for FileName " & sImgFile)
                End If

            End While
            ' The inner reader is closed for each document so that SRClscmd can run a new reader
            ' on the next pass.
            drSrcLs.Close()
        End While
        drSrcDT.Close()

        ' Only the commands are disposed; both connections stay open for the caller.
        SRCdtcmd.Dispose()
        SRClscmd.Dispose()
        PATHcmd.Dispose()
        DESTcmd.Dispose()
    End Sub

End Class
