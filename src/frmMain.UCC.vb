' ConvertUCC copies every document row from the source xtender table named by sDTname into the
' destination database. For a document number that is not there yet, it inserts the Documents,
' Instruments (when needed), EventLog, DocInstruments, DeptInstruments and Parties rows. For every
' document, new or existing, it then reads that document's page objects from the sDLname table and
' finds each object's .bin file in a 1024-per-folder source layout. It copies or moves that file
' into a dated destination folder as a .tif, optionally converts its annotations, and adds an
' Images row. One destination command, cmdExists, carries all destination writes and lookups, so
' its parameter list is cleared around each parameterized statement.
Option Explicit On
Imports System.IO
Imports System.Data.OleDb

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Both connections are used for ExecuteReader, ExecuteScalar and ExecuteNonQuery without being
    ''' opened here, so the caller must pass open connections.
    ''' </summary>
    Public Sub ConvertUCC(ByVal conSrc As OleDbConnection, ByVal condest As OleDbConnection)
        Dim cmdSrc1 As New OleDbCommand
        Dim cmdSrc2 As New OleDbCommand
        Dim cmdSrc3 As New OleDbCommand
        Dim cmdExists As New OleDbCommand
        Dim axannt As New AXAnnotations
        Dim drDocs As OleDbDataReader
        Dim drImages As OleDbDataReader
        Dim dtInstruments As DataTable
        Dim dtRecord As DateTime
        Dim dtFileDate As DateTime
        Dim nDocID As Integer
        Dim nSrcDocID As Integer
        Dim nDestDepartmentID As Integer
        Dim nInstrumentID As Integer
        Dim nPageCount As Integer
        Dim nImageID As Integer
        Dim nPageNumber As Integer
        Dim nSrcObjectID As Integer
        Dim nSrcPathID As Integer
        Dim nAnnPathID As Integer
        Dim sDestDeptName As String
        Dim nDestDocID As Integer
        Dim nDeptInstrumentID As Integer
        Dim sDocNumber As String
        Dim sFileNumber As String
        Dim sSrcDocNumber As String
        Dim sSrcPage As String
        Dim sAnnPath As String
        Dim sDestImagePath As String
        Dim sDestImageFolder As String
        Dim sDestRelativePath As String
        Dim sImageName As String
        Dim sInstrument As String
        Dim sRecordDate As String
        Dim sPartyName As String = String.Empty
        Dim sSQL As String
        Dim sSrcImagePath As String
        Dim sSrcObjectPath As String
        Dim sImageFolderName As String
        Dim dtDirInfo As DirectoryInfo
        Dim dtFileInfo As FileInfo
        Dim nSortOrder As Integer
        Dim sBook As String = String.Empty
        Dim sPage As String = String.Empty
        ' None of nSortOrder, sBook or sPage changes below, so each new document gets one party
        ' with sort order 1 and a DocInstruments row with empty book and page.
        nSortOrder = 1

        ' Get the source folder name
        If Not txtSrcImages.Text = "" Then
            ' Val reads leading digits, so "3" gives path ID 3, while text with no leading number
            ' gives 0 and the path lookup then asks for pathid 0.
            nSrcPathID = Val(txtSrcImages.Text & "")
        Else
            ' Blank boxes fall back to path ID 1 for images and 2 for annotations.
            nSrcPathID = 1
        End If

        ' Get the annotation folder name
        If Not txtAnnPath.Text = "" Then
            nAnnPathID = Val(txtAnnPath.Text & "")
        Else
            nAnnPathID = 2
        End If

        ' assign the single document number
        sDocNumber = txtDocNumber.Text & String.Empty

        ' Assign connection strings to the objects
        cmdSrc1.Connection = conSrc
        cmdSrc2.Connection = conSrc
        cmdSrc3.Connection = conSrc
        ' cmdExists runs on the destination connection and handles every destination insert and
        ' scalar lookup in this method.
        cmdExists.Connection = condest
        sInstrument = cboInstruments.Text
        ' The instrument table is loaded once and reloaded only after a new instrument row is
        ' inserted.
        dtInstruments = GetInstruments(condest)
        sImageFolderName = txtImageFolderName.Text & String.Empty
        If String.IsNullOrEmpty(sImageFolderName) Then
            ' The folder name becomes the middle segment of the source image path built further
            ' down.
            sImageFolderName = "UCC"
        Else
            sImageFolderName = txtImageFolderName.Text
        End If

        ' Get a distinct list of all the documents
        sSQL = "SELECT * FROM xtender." & sDTname

        ' Assign the query to the command object
        cmdSrc1.CommandText = sSQL

        ' Assign the datareader result set from the query to the docs object
        drDocs = cmdSrc1.ExecuteReader

        ' Loop through all the records in the result set
        Do While drDocs.Read
            ' Assign fields from result set to more meaningful variables
            nSrcDocID = Val(drDocs("docid") & "")
            sSrcDocNumber = Trim(drDocs("field1") & "")
            sRecordDate = drDocs("field3") & String.Empty
            If Not String.IsNullOrEmpty(sRecordDate) Then
                ' A date is kept only if it parses and its year is after 1800, so "3/5/1750" is
                ' logged and replaced with 1/1/1908; sRecordDate stays a string either way.
                If IsDate(sRecordDate) AndAlso Year(DateValue(sRecordDate)) > 1800 Then
                    dtFileDate = DateValue(sRecordDate)
                    sRecordDate = dtFileDate.ToShortDateString
                Else
                    WriteLogEntry(sSrcDocNumber & "> invalid record date " & sRecordDate & ". Defaulting to 1/1/1908.")
                    sRecordDate = DateValue("1/1/1908")
                End If
            Else
                sRecordDate = DateValue("1/1/1908")
            End If
            sFileNumber = sSrcDocNumber
            sPartyName = Trim(drDocs("field2") & String.Empty)

            ' Assign the department ID
            If Not cboDepartments.Text = "" Then
                ' Nothing in the loop changes cboDepartments, so every document gets the same
                ' department ID, or 0 when the box is blank.
                nDestDepartmentID = GetDeptID(condest, cboDepartments.Text)
            Else
                nDestDepartmentID = 0
            End If

            nPageCount = Val(drDocs("numobjects") & "")

            ' clean up doc number
            If sSrcDocNumber.Length > 20 Then
                WriteLogEntry("Truncating DocNumber for doc " & sSrcDocNumber)
                sSrcDocNumber = sSrcDocNumber.Substring(0, 20)
                sFileNumber = sFileNumber.Substring(0, 20)
            End If

            UpdateStatus("Converting data for doc " & sSrcDocNumber, False)

            ' Get the Document Pro doc ID if it exists
            nDestDocID = GetDocID(condest, sSrcDocNumber)
            ' A zero result is treated as "not in the destination yet".
            nDocID = nDestDocID

            ' Only new documents get their metadata rows; existing ones are logged but still go
            ' through image processing below.
            If nDestDocID = 0 Then
                ' Insert the document record
                sSQL = "INSERT INTO Documents (DocNumber, DepartmentID, Pages, RecordDateTime, FileNumber, " _
                & "CreateDateTime) VALUES (?, " & nDestDepartmentID & ", " & nPageCount & ", ?, ?, ?)"
                cmdExists.CommandText = sSQL
                cmdExists.Parameters.Clear()
                cmdExists.Parameters.AddWithValue("@DocNumber", sSrcDocNumber)
                cmdExists.Parameters.AddWithValue("@RecordDateTime", CStr(sRecordDate))
                cmdExists.Parameters.AddWithValue("@FileNumber", sFileNumber)
                cmdExists.Parameters.AddWithValue("@CreateDateTime", Now.ToShortDateString & " " & Now.ToShortTimeString)
                cmdExists.ExecuteNonQuery()
                ' The parameters are cleared because the following statements on cmdExists are
                ' plain concatenated SQL with no placeholders.
                cmdExists.Parameters.Clear()

                ' The new document's ID is read back by its doc number after the insert.
                nDestDocID = GetDocID(condest, sSrcDocNumber)

                ' Need to make sure the instrument is in the table
                nInstrumentID = GetInstrumentID(dtInstruments, sInstrument)
                ' Zero means the combo's instrument is not in the cached table, so it is inserted
                ' with IsDocumentType 1, Active 1 and CanRelease 0.
                If nInstrumentID = 0 Then
                    ' add the instrument type
                    sSQL = "INSERT INTO Instruments ([Name], [IsDocumentType], [Active], [CanRelease]) Values ('" _
                    & SqlSafe(sInstrument) & "', " _
                    & 1 & ", " & 1 & ", " & 0 & ")"
                    cmdExists.CommandText = sSQL
                    cmdExists.ExecuteNonQuery()

                    dtInstruments.Clear()
                    ' The table is reloaded so the lookup can return the ID the insert just
                    ' created.
                    dtInstruments = GetInstruments(condest)
                    nInstrumentID = GetInstrumentID(dtInstruments, sInstrument)

                End If

                ' Log the event
                sSQL = "INSERT INTO EventLog ([Title], [UserID], [EventDateTime], [Details], [ItemType], " _
                & "[ItemID], [Workstation]) VALUES ('Document Created', " _
                & 1 & ", '" & Now.ToLongTimeString & " " & Now.ToShortDateString & "', " _
                & "'Document was converted into Document Pro.', " & 2 & ", " & nDestDocID & ", '" _
                & GetMachineName() & "')"
                ' The event row records user 1, item type 2 and the new document ID as its item.
                cmdExists.CommandText = sSQL
                cmdExists.ExecuteNonQuery()

                ' insert the document instrument record
                sSQL = "INSERT INTO DocInstruments ([DocID], [InstrumentID], [Book], [Page], [IsPrimary]) VALUES (" _
                & nDestDocID & ", " & nInstrumentID & ", '" _
                & SqlSafe(sBook) & "', '" & SqlSafe(sPage) & "', " & 1 & ")"

                cmdExists.CommandText = sSQL
                cmdExists.ExecuteNonQuery()


                sSQL = "SELECT DeptInstrumentID FROM DeptInstruments WHERE DeptID = " & nDestDepartmentID _
                & " AND  InstrumentID = " & nInstrumentID
                cmdExists.CommandText = sSQL
                ' ExecuteScalar returns Nothing when no row matches, and that converts to 0 here,
                ' which triggers the insert below.
                nDeptInstrumentID = cmdExists.ExecuteScalar

                ' if no record exists then create the dept instrument record
                If nDeptInstrumentID = 0 Then
                    ' insert the dept instrument record
                    sSQL = "INSERT INTO DeptInstruments (DeptID, InstrumentID) VALUES (" _
                    & nDestDepartmentID & ", " & nInstrumentID & ")"

                    cmdExists.CommandText = sSQL
                    cmdExists.ExecuteNonQuery()
                End If

                ' Insert a party record
                sSQL = "INSERT INTO Parties ([DocID], [PartyName], [PartyType], [SortOrder]) VALUES (" _
                & CStr(nDestDocID) & ", '" & SqlSafe(sPartyName) & "', " _
                & 1 & ", " & nSortOrder & ")"
                ' Each new document gets one party of type 1, taken from field2.
                cmdExists.CommandText = sSQL
                cmdExists.ExecuteNonQuery()
            Else
                WriteLogEntry("Document record exists for doc " & sSrcDocNumber)
            End If


            ' Query the object table for the current document
            sSQL = "SELECT * FROM xtender." & sDLname & " WHERE DocID = " & nSrcDocID & " ORDER BY ObjectID"

            ' Assign the query to the object
            cmdSrc2.CommandText = sSQL

            ' Assign the query result to the datareader object
            drImages = cmdSrc2.ExecuteReader

            ' Get the destination resource path
            sSQL = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
            cmdExists.CommandText = sSQL
            ' For a resource path of "D:\Res" this gives "D:\Res\Images\", onto which the relative
            ' folder is appended.
            sDestImagePath = cmdExists.ExecuteScalar & "\Images\"

            ' Get the destination department name
            sDestDeptName = GetDeptName(condest, nDestDocID)

            ' Get the source folder path
            sSQL = "SELECT path FROM xtender.ae_paths WHERE pathid = " & nSrcPathID
            cmdSrc3.CommandText = sSQL
            ' For a path of "E:\ax" and folder "UCC" this gives "E:\ax\UCC\0", under which object
            ' subfolders are numbered.
            sSrcImagePath = cmdSrc3.ExecuteScalar & "\" & sImageFolderName & "\" & "0"

            ' Get the annotation folder path
            sSQL = "SELECT path FROM xtender.ae_paths WHERE pathid = " & nAnnPathID
            cmdSrc3.CommandText = sSQL
            sAnnPath = cmdSrc3.ExecuteScalar & "\0"
            ' The shared annotation object is re-pointed for each document before any page uses
            ' it.
            axannt.AnnotationsPath = sAnnPath

            ' Determine the destination relative path
            dtRecord = DateValue(sRecordDate) & ""

            ' Each doubled backslash in the format is an escaped literal backslash, so 5 Mar 2015
            ' yields "Dept\2015\Mar\05", with the month abbreviation following the current
            ' culture.
            sDestRelativePath = sDestDeptName & "\" & Format(dtRecord, "yyyy\\MMM\\dd")

            Do While drImages.Read
                ' Assign the source information so we can build the source file name
                nPageNumber = Val(drImages("pagenum") & "")
                sSrcPage = nPageNumber.ToString.PadLeft(4, "0"c)
                nSrcObjectID = Val(drImages("objectid") & "")
                ' The flag is reset for each page, so annotation conversion depends only on this
                ' page's copy or move.
                Dim blnCopyFailed As Boolean = False

                ' Assign path for where the images are located
                sSrcObjectPath = sSrcImagePath & "\" & Int(nSrcObjectID / 1024)

                ' Build the destination file name
                sImageName = sSrcDocNumber & "-" _
                & nPageNumber.ToString.PadLeft(4, "0"c) & ".tif"

                UpdateStatus("Converting images for doc " & sSrcDocNumber, False)

                ' Get a list of source objects in the current source object path
                If Directory.Exists(sSrcObjectPath) Then
                    dtDirInfo = New DirectoryInfo(sSrcObjectPath)

                    ' Only .bin files directly in the bucket folder are examined, not subfolders.
                    For Each dtFileInfo In dtDirInfo.GetFiles("*.bin", SearchOption.TopDirectoryOnly)
                        sImageName = dtFileInfo.Name

                        ' Check whether the source file belongs to the current object
                        If Val(sImageName) = drImages("objectid") Then
                            sImageName = sImageName.Substring(0, sImageName.LastIndexOf("."))

                            ' Build the destination file name now that we have the objectid
                            sImageName = sSrcDocNumber & "-" _
                            & nPageNumber.ToString.PadLeft(4, "0"c) & ".tif"

                            sDestImageFolder = sDestImagePath & sDestRelativePath
                            If Not Directory.Exists(sDestImageFolder) Then
                                ' create the directory
                                Directory.CreateDirectory(sDestImageFolder)
                            End If

                            If File.Exists(dtFileInfo.FullName) Then
                                ' radCopy overwrites an existing target, radCopySkip leaves an
                                ' existing target alone, and any other choice moves the source
                                ' file.
                                If radCopy.Checked Then
                                    If File.Exists(sDestImageFolder & "\" & sImageName) Then
                                        Try
                                            ' When the target already exists, a failed overwrite
                                            ' is logged and marks the copy as failed.
                                            File.Copy(dtFileInfo.FullName, sDestImageFolder & "\" & sImageName, True)
                                        Catch ex As Exception
                                            WriteLogEntry("Overwriting file " & sImageName)
                                            blnCopyFailed = True
                                        End Try
                                    Else
                                        ' This copy has no Try, so an exception here leaves
                                        ' ConvertUCC without closing its readers or disposing its
                                        ' commands.
                                        File.Copy(dtFileInfo.FullName, sDestImageFolder & "\" & sImageName, True)
                                    End If
                                ElseIf radCopySkip.Checked Then
                                    Try
                                        ' Without the overwrite argument, File.Copy throws when
                                        ' the target exists; that is caught, logged and flagged.
                                        File.Copy(dtFileInfo.FullName, sDestImageFolder & "\" & sImageName)
                                    Catch ex As Exception
                                        WriteLogEntry(sImageName & " image file already exists")
                                        blnCopyFailed = True
                                    End Try

                                Else
                                    Try
                                        ' File.Move throws when the target exists, and in that
                                        ' case the source file stays where it was.
                                        File.Move(dtFileInfo.FullName, sDestImageFolder & "\" & sImageName)
                                    Catch ex As Exception
                                        WriteLogEntry(sImageName & " image file already exists")
                                        blnCopyFailed = True
                                    End Try
                                End If
                                ' Runs on the destination path once the copy or move above has
                                ' placed the file; failures are logged and do not stop the page.
                                If chkConvertAnnotations.Checked AndAlso Not blnCopyFailed Then
                                    ' Convert annotations
                                    Try
                                        ' Annotations for the source object are applied to the
                                        ' file at its destination path.
                                        axannt.AddAnnotations(nSrcObjectID, sDestImageFolder & "\" & sImageName, True)
                                    Catch ex As Exception
                                        WriteLogEntry(sSrcDocNumber & "> Error converting annotations: " & dtFileInfo.FullName)

                                    End Try
                                End If
                            Else
                                ' Log that the source file could not be found
                                WriteLogEntry(sSrcDocNumber & "> File not found: " & dtFileInfo.FullName)

                            End If
                            ' Only the first matching file is used for each page; the remaining
                            ' files in the folder are not examined.
                            Exit For
                        End If

                        ' The name is restored after each non-matching file, so whichever way the
                        ' loop ends, the Images row below gets the generated doc-page name.
                        sImageName = sSrcDocNumber & "-" _
                        & nPageNumber.ToString.PadLeft(4, "0"c) & ".tif"

                    Next
                Else
                    ' Log that the directory could not be found for the associated image
                    WriteLogEntry("File not found for doc " & sSrcDocNumber)

                End If


                ' The Images row is added even when no file was found or copied; the lookup by doc
                ' ID and file name prevents duplicates on a rerun.
                nImageID = GetImageID(condest, nDestDocID, sImageName)
                If nImageID = 0 Then
                    ' Insert the image record
                    sSQL = "INSERT INTO Images ([DocID], [RelativePath], [FileName], [PageNumber]) VALUES (" _
                    & nDestDocID & ", ?, ?, " & nPageNumber & ")"
                    cmdExists.CommandText = sSQL
                    cmdExists.Parameters.Clear()
                    cmdExists.Parameters.AddWithValue("@RelativePath", sDestRelativePath)
                    cmdExists.Parameters.AddWithValue("@FileName", sImageName)
                    cmdExists.ExecuteNonQuery()
                    cmdExists.Parameters.Clear()
                Else
                    WriteLogEntry("Image table record exists for FileName " & sImageName)
                End If
            Loop
            ' The image reader is closed before the next document so cmdSrc2 can execute again.
            drImages.Close()
        Loop
        ' This cleanup runs only when both loops finish; an uncaught exception skips it.
        drDocs.Close()
        cmdSrc1.Dispose()
        cmdSrc2.Dispose()
        cmdSrc3.Dispose()
        cmdExists.Dispose()
    End Sub

End Class
