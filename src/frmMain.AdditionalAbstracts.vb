' Converts supplemental abstract rows from the source's xtender tables into the destination's
' document tables and copies or moves their page images. A reader walks the table named by sDTname
' in docid order. The first row of each doc number creates a Documents row with its instrument,
' event log and DocInstruments rows, unless the selected department already holds that number. For
' each new document, the page list comes from the table named by sDLname, and each page's .bin
' file is found in an object-id bucket folder, placed as a .tif under the resource path and
' recorded in Images. The cmd commands query the source connection and the com commands the
' destination, and the reader stays open on the source while the other source queries run.
Option Explicit On

Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.IO
Imports System.IO.Directory
Imports System.Deployment
Imports System.Deployment.Application


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    '############################################
    ' SUPPLEMENTAL ABSTRACTS
    '############################################

    Public Sub ConvertAdditionalAbstracts(conSrc As OleDbConnection, conDest As OleDbConnection)

        ' The names cross the connections: comSrc and comDest are both bound to conDest, while
        ' cmdSrc and cmdDest are both bound to conSrc, so check which connection a command uses
        ' before adding SQL to it.
        Dim comSrc As New OleDbCommand
        Dim comDest As New OleDbCommand
        Dim cmdSrc As New OleDbCommand
        Dim cmdDest As New OleDbCommand

        Dim sdaObjects As OleDbDataAdapter
        Dim sdrAddlAbstracts As OleDbDataReader

        Dim sourceDateTime As Date

        Dim stCreateDate As String
        Dim stCreateTime As String

        Dim dtDocs As DataTable
        Dim dtObjects As DataTable

        Dim iExistingDocID As Integer
        Dim dtPtTansferDateTime As Date

        Dim iDeptID As Integer
        Dim iDocID As Integer
        Dim iFracID As Integer
        Dim iInstrID As Integer

        Dim iNewDeptID As Integer
        Dim iObjectID As Integer

        Dim iDeptName As String

        Dim iDeptAbbrev As String

        Dim lPageNum As Integer
        Dim lObjectID As Integer


        Dim aRow As DataRow
        Dim sDocNumber As String
        Dim sFileName As String


        Dim iSourcePath As Integer
        Dim iDestinationPath As Integer
        Dim iSrcDocID As Integer
        Dim iImageID As Integer

        Dim iImageCount As Integer = 0
        Dim iObjectCount As Integer


        Dim sDept As String

        Dim sDestPath As String

        Dim stDept As String


        Dim sRelativePath As String
        Dim sPageNum As String
        Dim sTargetFile As String
        Dim sDT As String

        Dim sTargetPath As String
        Dim sSourcePath As String

        Dim sPath As String
        Dim sSQL As String

        Dim bSkipped As Boolean


        sdaObjects = New OleDbDataAdapter
        dtDocs = New DataTable
        dtObjects = New DataTable

        iObjectCount = 0

        ' Val turns an empty or non-numeric box into 0, but the empty case is handled below by
        ' falling back to a fixed path id.
        iSourcePath = Val("" & txtSrcImages.Text)
        iDestinationPath = Val("" & txtAnnPath.Text)


        ' setup the commands on both connections
        cmdDest.Connection = conSrc
        cmdSrc.Connection = conSrc

        comSrc.Connection = conDest
        comDest.Connection = conDest

        Dim sPageName As String
        Dim sPageNumber As String

        Dim sInstrumentName As String


        Dim sebNum As String

        Dim sLastDocNumber As String

        Dim sBook As String


        Dim sPage As String = ""

        Dim sScannedBy As String
        Dim dtRecordDate As Date

        Dim sScanTime As String

        Dim sAgency As String

        
        Dim iFlagAction As Integer

        Dim sBookType As String

        Dim sAssessorNumber As String
        Dim sFlag As String


        Dim sIFolder As String

        Dim sFullName As String
        Dim sInstrumentType As String


        Dim iNumPages As Integer


        Dim sStampDocNumber As String


        ' get the file path for the images
        sSQL = "SELECT OptionValue FROM Options WHERE " _
            & "OptionKey = '" & "resource_path" & "'"
        comDest.CommandText = sSQL
        ' The destination's resource_path option is the root for converted images. A missing
        ' option concatenates as empty, leaving a bare "\Images\".
        sIFolder = comDest.ExecuteScalar & "\Images\"



        If txtSrcImages.Text = "" Then
            sSQL = "SELECT path FROM xtender.ae_paths WHERE pathid = 2"
        Else
            sSQL = "SELECT path FROM xtender.ae_paths WHERE pathid = " & iSourcePath
        End If

        cmdSrc.CommandText = sSQL


        ' "\0" is appended to the stored ae_paths root. This value is replaced for each page
        ' before any image search uses it.
        sSourcePath = cmdSrc.ExecuteScalar & "\0"

        If txtAnnPath.Text = "" Then
            sSQL = "SELECT path FROM xtender.ae_paths WHERE pathid = 2"
        Else
            sSQL = "SELECT path FROM xtender.ae_paths WHERE pathid = " & iDestinationPath
        End If

        cmdSrc.CommandText = sSQL
        sTargetPath = cmdSrc.ExecuteScalar & "\0"

        ' Collect Deed/Lien Notes
        sSQL = "SELECT * FROM xtender." & sDTname & " where field2 <> ''" _
          & " ORDER BY docid"
        ' Columns of the abstract table as used below: field1 doc number, field2 instrument name,
        ' field3 record date, field4 instrument type, field5 assessor number. Ordering by docid
        ' keeps the rows of one document next to each other, which the sLastDocNumber check relies
        ' on.
        cmdSrc.CommandText = sSQL

        sdrAddlAbstracts = cmdSrc.ExecuteReader

        ' Pass One

        While sdrAddlAbstracts.Read

            sDocNumber = "" & sdrAddlAbstracts("field1")
            ' Looked up for every row. For a new document it is replaced after the insert, and it
            ' identifies the document for the assessor and image rows.
            iDocID = GetDocID(conDest, sDocNumber)

            sInstrumentType = "" & sdrAddlAbstracts("field4")
            sInstrumentName = "" & sdrAddlAbstracts("field2")


            iSrcDocID = Val("" & sdrAddlAbstracts("docid"))

            ' numobjects becomes the page count stored on the new Documents row. A null count
            ' gives 0.
            iNumPages = Val("" & sdrAddlAbstracts("numobjects"))

            sAssessorNumber = "" & sdrAddlAbstracts("field5")
            ' DateValue parses with the current culture. A null or unparseable field3 is taken as
            ' the earliest date, so the fallback below logs it and uses 1/1/1900.
            If IsDate(sdrAddlAbstracts("field3")) Then dtRecordDate = DateValue(sdrAddlAbstracts("field3")) Else dtRecordDate = Date.MinValue

            If dtRecordDate.Year < 1800 Then
                ' DANGER
                ' invalid date will prevent conversion
                WriteLogEntry(sDocNumber _
                  & "> invalid record date " & dtRecordDate _
                  & ". Defaulting to 1/1/1900.")
                ' The string is converted to a Date through the current culture.
                dtRecordDate = "1/1/1900"
            End If


            If "" & sInstrumentName = "" Then
                sBook = ""
                sInstrumentName = ""
            Else
                ' Splits field2 from the right. "ABC-12-34" gives sPage "-34", then sBook "-12",
                ' leaving the name "ABC"; the result is name "34-ABC" and book "12". A part that
                ' is missing stays empty rather than keeping an earlier row's value.
                sPage = ""
                sBook = ""
                If sInstrumentName.Contains("-") Then
                    sPage = "" & sInstrumentName.Substring(sInstrumentName.LastIndexOf("-"), sInstrumentName.Length - sInstrumentName.LastIndexOf("-"))
                    sInstrumentName = "" & sInstrumentName.Substring(0, sInstrumentName.Length - sPage.Length)
                End If
                If sInstrumentName.Contains("-") Then
                    sBook = "" & sInstrumentName.Substring(sInstrumentName.LastIndexOf("-"), sInstrumentName.Length - sInstrumentName.LastIndexOf("-"))
                    sInstrumentName = "" & sInstrumentName.Substring(0, sInstrumentName.Length - sBook.Length)
                End If
                sInstrumentName = sPage.Replace("-", "") & "-" & sInstrumentName
                sBook = sBook.Replace("-", "")
            End If


            ' The department is the same for every row: whatever the combo box shows.
            sAgency = "" & cboDepartments.Text

            ' Pass Two
            If sDocNumber <> sLastDocNumber Then

                ' get the new dept id
                ' iDeptID = 0 means no department selected; import go to unindexed

                If cboDepartments.Text <> "" Then

                    ' When no department is selected, iDeptID and iExistingDocID keep their
                    ' earlier values, which start at 0, so documents go in with department 0.
                    iDeptID = GetDeptID(conDest, sAgency)

                    ' iExistingDocID = 0 means no doc and no conflict. If doc exists in dept, it will be
                    ' checked for existing instrument and the instrument reference will be added
                    ' as a primary doc ref
                    sSQL = "SELECT DocID FROM Documents WHERE DocNumber = ?" _
                      & " AND DepartmentID = " & iDeptID

                    comDest.CommandText = sSQL
                    ' OleDb binds "?" placeholders by position, not by the parameter name.
                    comDest.Parameters.AddWithValue("@DocNumber", sDocNumber)

                    ' A missing row gives Nothing, which "" & turns into "", and Val into 0,
                    ' meaning no conflict.
                    iExistingDocID = Val("" & comDest.ExecuteScalar)
                    ' comDest is reused for every statement, so leftover parameters would bind to
                    ' the placeholders of the next one.
                    comDest.Parameters.Clear()

                End If


                UpdateStatus("Converting records and images for doc " & sDocNumber, False)

                ' Add the doc record
                If iExistingDocID = 0 Then

                    ' Both dates are embedded as text in the current culture's short format, so
                    ' the destination must parse that format.
                    sSQL = "INSERT INTO Documents ([DocNumber], [DepartmentID], " _
                     & "[RecordDateTime], [Pages], [CreateDateTime]) VALUES (" _
                     & "?, " & iDeptID & ", " _
                     & "'" & dtRecordDate & "', " & iNumPages & ", '" _
                     & Now.ToShortDateString & " " & Now.ToShortTimeString & "')"

                    comDest.CommandText = sSQL
                    comDest.Parameters.AddWithValue("@DocNumber", sDocNumber)

                    comDest.ExecuteNonQuery()
                    comDest.Parameters.Clear()

                    ' Re-reads the number to get the identity assigned by the insert. The first
                    ' GetDocID call for a new number finds nothing.
                    iDocID = GetDocID(conDest, sDocNumber)

                    ' CREATE NEW INSTRUMENT IF IT DOES NOT EXIST
                    iInstrID = GetInstrumentID(conDest, sInstrumentType)
                    ' A zero result is taken as "no such instrument type", so the type is inserted
                    ' once and looked up again for its new id.
                    If iInstrID = 0 Then
                        sSQL = "INSERT INTO Instruments ([Name], [IsDocumentType], " _
                          & "[Active], [CanRelease]) VALUES ('" _
                          & SqlSafe(sInstrumentType) & "', " _
                          & 1 & ", " & 1 & ", " & 0 & ")"

                        comDest.CommandText = sSQL
                        comDest.ExecuteNonQuery()

                        iInstrID = GetInstrumentID(conDest, sInstrumentType)

                    End If

                    ' Logs a creation event against the new document, stamped with the current
                    ' time and this machine's name.
                    sSQL = "INSERT INTO Eventlog ([Title], [UserID], [EventDateTime], " _
                      & "[Details], [ItemType], [ItemID], [Workstation]) VALUES ('Document " _
                      & "Created', " & 1 & ", '" & Now.ToShortDateString & " " _
                      & Now.ToLongTimeString & "', 'Document was converted into " _
                      & "Document Pro.', " & 2 _
                      & ", " & iDocID & ", '" & GetMachineName() & "')"


                    comDest.CommandText = sSQL
                    comDest.ExecuteNonQuery()

                    ' ADD AN INSTRUMENT IF EXISTS AND DOC/INSTRUMENT DOES NOT EXIST
                    sSQL = "INSERT INTO DocInstruments ([DocID], [InstrumentID], " _
                      & "[Book], [Page], [IsPrimary]) VALUES (" _
                      & iDocID & ", " & iInstrID & ", ?, " _
                      & "?, " & 1 & ")"

                    comDest.CommandText = sSQL
                    ' By position, the first placeholder (Book) gets the rebuilt instrument name,
                    ' for example "34-ABC", and the second (Page) gets the book part, "12".
                    comDest.Parameters.AddWithValue("@Book", sInstrumentName)
                    comDest.Parameters.AddWithValue("@Page", sBook)
                    comDest.ExecuteNonQuery()
                    comDest.Parameters.Clear()


                Else
                    ' warn accordingly
                    If sLastDocNumber <> sDocNumber Then _
                      WriteLogEntry(sDocNumber & "> duplicate doc number in dept " & iDeptID)


                End If

            End If


            ' Updated after the comparison above, so the next row with the same number skips
            ' document creation.
            sLastDocNumber = sDocNumber

            ' Attachments are written only for documents created in this run. A doc number already
            ' in the department gets neither assessor numbers nor images.
            If iExistingDocID = 0 Then

                ' we have a document record
                ' write additional records
                If Not "" & sAssessorNumber = "" Then
                    ' WRITE ASSESSOR
                    sSQL = "INSERT INTO AssessorNumbers ([DocID], [AssessorNumber], " _
                      & "[FromReceipt]) VALUES (" & iDocID & ", '" & SqlSafe(sAssessorNumber) & "', " _
                      & 0 & ")"
                    comDest.CommandText = sSQL

                    comDest.ExecuteNonQuery()
                End If


                ' Fill appends rows, so the previous document's pages must be cleared first.
                dtObjects.Clear()

                sSQL = "SELECT pagenum, objectid FROM xtender." & sDLname _
                  & " WHERE docid = " & iSrcDocID

                cmdDest.CommandText = sSQL

                sdaObjects.SelectCommand = cmdDest
                sdaObjects.Fill(dtObjects)

                If dtObjects.Rows.Count > 0 Then

                    For Each aRow In dtObjects.Rows

                        sSQL = "SELECT OptionValue FROM Options WHERE " _
                           & "OptionKey = '" & "resource_path" & "'"
                        comDest.CommandText = sSQL
                        sIFolder = comDest.ExecuteScalar & "\Images\"


                        ' set dept name
                        iDeptName = GetDeptName(conDest, iDocID)
                        ' With the box empty, the per-page image root uses path id 6, not the path
                        ' id 2 used before the loop.
                        If txtSrcImages.Text = "" Then
                            sSQL = "SELECT path FROM xtender.ae_paths WHERE pathid = 6"
                        Else
                            sSQL = "SELECT path FROM xtender.ae_paths WHERE pathid = " & iSourcePath
                        End If

                        cmdDest.CommandText = sSQL
                        sSourcePath = cmdDest.ExecuteScalar & "\0"

                        ' The doubled backslash escapes a literal backslash in the format, so a
                        ' record date of 5 March 2021 in department Deeds gives
                        ' "Deeds\2021\Mar\05". The month abbreviation follows the current culture.
                        sRelativePath = "" & iDeptName & "\" & Format(dtRecordDate, "yyyy\\MMM\\dd")

                        lPageNum = Val("" & aRow("pagenum"))
                        ' sBook is reused here as the four-digit page number, for example 7 gives
                        ' "0007". This is safe because the DocInstruments row was already written.
                        sBook = lPageNum.ToString.PadLeft(4, CChar("0"))
                        lObjectID = Val("" & aRow("objectid"))
                        bSkipped = False

                        ' Objects are bucketed 1024 to a folder. Int floors the quotient, so
                        ' object 5000 gives 5000/1024 = 4.88, which floors to folder "4".
                        sDestPath = sSourcePath & "\" & Int(lObjectID / 1024)


                        sFileName = "" & sDocNumber & "-" & lPageNum.ToString.PadLeft(4, CChar("0")) & ".tif"

                        If Directory.Exists(sDestPath) Then

                            Dim fInfo As New System.IO.DirectoryInfo(sDestPath)
                            Dim fileItem As System.IO.FileInfo

                            ' Only the bucket's top level is searched, for the .bin file whose
                            ' leading number equals the object id. Val("5000.bin") reads 5000.
                            For Each fileItem In fInfo.GetFiles("*.bin", System.IO.SearchOption.TopDirectoryOnly)

                                sFileName = fileItem.Name

                                If Val(sFileName) = lObjectID Then

                                    sFileName = sFileName.Substring(0, sFileName.LastIndexOf("."))


                                    ' The destination name ignores the source file name: doc
                                    ' number, dash, padded page, .tif, for example
                                    ' "D123-0007.tif".
                                    sFileName = "" & sDocNumber & "-" & lPageNum.ToString.PadLeft(4, CChar("0")) & ".tif"

                                    sDestPath = sIFolder & sRelativePath

                                    If Not Directory.Exists(sDestPath) Then
                                        Directory.CreateDirectory(sDestPath)
                                    End If

                                    If File.Exists(fileItem.FullName) Then
                                        ' Copy mode overwrites an existing target. Any copy
                                        ' failure is logged and marks the page skipped.
                                        If radCopy.Checked Then
                                            If File.Exists("" & sDestPath & "\" & sFileName) Then
                                                Try
                                                    File.Copy(fileItem.FullName, "" & sDestPath & "\" & sFileName, True)
                                                Catch ex As Exception
                                                    WriteLogEntry("Overwriting file " & sFileName)
                                                    bSkipped = True
                                                End Try
                                            Else
                                                File.Copy(fileItem.FullName, "" & sDestPath & "\" & sFileName, True)
                                            End If
                                        Else

                                            ' Copy-skip mode passes no overwrite flag, so an
                                            ' existing target throws and is logged as already
                                            ' present.
                                            If radCopySkip.Checked Then

                                                Try
                                                    File.Copy(fileItem.FullName, "" & sDestPath & "\" & sFileName)
                                                Catch ex As Exception
                                                    WriteLogEntry(sFileName & " image file already exists")
                                                    bSkipped = True

                                                End Try

                                            Else

                                                Try
                                                    ' With neither copy option chosen, the source file
                                                    ' is moved. File.Move throws if the target exists,
                                                    ' and the source then stays in place.
                                                    File.Move(fileItem.FullName, "" & sDestPath & "\" & sFileName)
                                                Catch ex As Exception
                                                    WriteLogEntry(sFileName & " image file already exists")
                                                    bSkipped = True

                                                End Try

                                            End If

                                        End If

                                    Else
                                        WriteLogEntry(sDocNumber & "> File not found: " _
                                          & fileItem.FullName & " page " & lPageNum)
                                    End If

                                    ' Stops at the first matching file, so sFileName keeps the
                                    ' .tif name for the Images row.
                                    Exit For

                                Else
                                    sFileName = "" & sDocNumber & "-" & lPageNum.ToString.PadLeft(4, CChar("0")) & ".tif"

                                End If

                            Next

                        Else
                            ' The Images row below is written even when the bucket folder is
                            ' missing or a copy failed.
                            WriteLogEntry("File not found for doc " & sDocNumber _
                               & " page " & lPageNum)
                        End If


                        ' A nonzero id means this document already has an image with this file
                        ' name. The check keeps a second row from being added when the same page
                        ' is processed again.
                        iImageID = GetImageID(conDest, iDocID, sFileName)

                        ' get the image id, will need below
                        If iImageID = 0 Then
                            'write one image record
                            sSQL = "INSERT INTO Images ([DocID], [RelativePath], " _
                             & "[FileName], [PageNumber]) VALUES (" & iDocID & ", " _
                             & "'" & SqlSafe(sRelativePath) & "', " _
                             & "'" & SqlSafe(sFileName) & "', " & lPageNum & ")"

                            comDest.CommandText = sSQL
                            comDest.ExecuteNonQuery()

                        Else
                            WriteLogEntry("Image table record exists for FileName " & sFileName)
                        End If

                    Next
                End If

            End If

        End While


        ' clean up
        comSrc.Dispose()


        comDest.Dispose()


        cmdDest.Dispose()


        cmdSrc.Dispose()

        ' The reader is closed only after every row has been read.
        sdrAddlAbstracts.Close()

    End Sub

End Class
