' Copies discharge records from the source xtender tables into the destination document database,
' and puts each page image under the destination resource folder. An outer loop over source
' document rows finds or creates a Documents row and, for new ones, its instrument, event log,
' department link and department party rows, then adds a title party. An inner loop over that
' document's page rows finds the matching .bin file, copies or moves it to a dated folder, and
' records an Images row. lDocID and the party counter i carry over from one source row to the
' next, and the instrument table dt is reloaded whenever a new instrument is inserted.
Imports System.Data.OleDb
Imports Atalasoft.Annotate
Imports Atalasoft.Annotate.Layers
Imports System.IO

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


#Region "Converting Document Types & Images"

    ''' <summary>
    ''' Options come from the form's controls. Each destination row is found by its DocNumber or
    ''' image file name before it is inserted, so a rerun adds only what is still missing.
    ''' </summary>
    Sub ConvertDischarge(ByVal conSrc As OleDbConnection, ByVal condest As OleDbConnection)

        Dim sSQL As String

        Dim conSrcTemp As New OleDbCommand
        Dim conSrcTemp2 As New OleDbCommand
        Dim conSrcTemp3 As New OleDbCommand
        Dim cmdDestTemp As New OleDbCommand

        Dim rsDD As OleDbDataReader
        Dim rsDI As OleDbDataReader
        Dim dt As DataTable
        Dim indexdate As Date

        Dim DocCount, ret As Integer, iDeptID As Integer, iDocID As Integer, i As Integer
        Dim strInstNum, strDocNum, newdoc, newpath, destpath, newimage As String
        Dim lDocID As Integer, lImageID As Integer, lPages As Integer
        Dim iObjectID As Integer
        Dim SrcID, DestID As Integer
        Dim sFilePath As String
        Dim bError As Boolean
        ' Written as the type-1 party with SortOrder 1 on every newly created document.
        Dim strDept As String = "U.S. MILITARY"
        Dim newtitle As String
        Dim DeptPath As String
        Dim iSrcDocID As Integer
        Dim strSrc As String
        Dim strDest As String
        Dim iPage As Integer
        Dim strDocTitle As String
        Dim AXAnnotate As New AXAnnotations
        Dim strPath As String
        Dim strImagePath As String
        Dim strAnnPath As String
        Dim strInstrument As String
        Dim strBook As String
        Dim strPage As String
        Dim iInstrumentID As Integer
        Dim sRecordDate As String

        ' Val of an empty box gives 0, but these ids are used only when their box has text;
        ' otherwise fixed path ids apply further down.
        SrcID = Val(txtSrcImages.Text & "")
        DestID = Val(txtAnnPath.Text & "")

        conSrcTemp.Connection = conSrc
        conSrcTemp2.Connection = conSrc
        conSrcTemp3.Connection = conSrc

        cmdDestTemp.Connection = condest


        strInstrument = cboInstruments.Text

        ' Instrument lookups run against this table in memory rather than querying the destination
        ' for each record.
        dt = GetInstruments(condest)


        ' A date that cannot be parsed falls back to 1/1/1900, which also sets the dated image
        ' folder further down.
        If IsDate(txtDate.Text) Then
            sRecordDate = DateValue(txtDate.Text)
        Else
            sRecordDate = DateValue("1/1/1900")
        End If


        ' With no department chosen, 0 is written as DepartmentID and used for the DeptInstruments
        ' link.
        If cboDepartments.Text <> "" Then
            iDeptID = GetDeptID(condest, cboDepartments.Text)
        Else
            iDeptID = 0
        End If


        ' Sorting by book and page puts rows that build the same DocNumber next to each other,
        ' which the party counter relies on.
        sSQL = "SELECT * FROM xtender." & sDTname & " ORDER BY field4, field5"

        conSrcTemp.CommandText = sSQL

        rsDD = conSrcTemp.ExecuteReader

        While rsDD.Read

            strInstNum = rsDD("field1") & ""
            strDocTitle = rsDD("field2") & ""
            strDocNum = rsDD("field3") & ""
            strBook = rsDD("field4") & ""
            strPage = rsDD("field5") & ""
            iSrcDocID = Val(rsDD("docid") & "")

            'create doc num
            newdoc = "ML-" & strBook & "-" & strPage
            ' The source object count is stored as the document's Pages value.
            DocCount = Val(rsDD("numobjects") & "")
            newtitle = strInstNum & ", " & strDocTitle & " " & strDocNum

            ' Book "ABCDEFGHIJ" and page "1234567" give "ML-ABCDEFGHIJ-1234567", 21 characters,
            ' cut to "ML-ABCDEFGHIJ-123456". Rows that truncate to the same number are merged into
            ' one document.
            If newdoc.Length > 20 Then
                WriteLogEntry("Truncating DocNumber for doc " & newdoc)
                newdoc = newdoc.Substring(0, 20)
            End If

            UpdateStatus("Converting discharge for " & newtitle, False)

            'Check For existing DOC Number already in the DB
            iDocID = GetDocID(condest, newdoc)

            If iDocID = 0 Then

                ' The counter starts again for each document, so each later record for the same
                ' DocNumber adds a type-2 party with SortOrder 2, 3 and so on.
                i = 1


                sSQL = "INSERT INTO Documents (DocNumber, DepartmentID, Pages, RecordDateTime, CreateDateTime) " & _
                "VALUES ('" & SqlSafe(newdoc) & "', " & iDeptID & ", " & DocCount & ", '" & sRecordDate & "', '" & Now.ToShortDateString & " " & Now.ToShortTimeString & "')"

                cmdDestTemp.CommandText = sSQL
                cmdDestTemp.ExecuteNonQuery()


                ' The new ID is read back by DocNumber, so the DocNumber must match exactly what
                ' was just inserted.
                lDocID = GetDocID(condest, newdoc)
                iInstrumentID = GetInstrumentID(dt, strInstrument)

                ' An instrument missing from the cache is inserted as an active document type, and
                ' the table is reloaded so its new ID can be found.
                If iInstrumentID = 0 Then
                    sSQL = "INSERT INTO Instruments ([Name], [IsDocumentType], [Active], [CanRelease]) Values ('" & SqlSafe(strInstrument) & "', " & 1 & ", " & 1 & ", " & 0 & ")"

                    cmdDestTemp.CommandText = sSQL
                    cmdDestTemp.ExecuteNonQuery()

                    dt.Clear()
                    dt = GetInstruments(condest)

                    iInstrumentID = GetInstrumentID(dt, strInstrument)

                End If

                ' The user, item type and workstation values are fixed; the item ID ties the entry
                ' to the new document.
                sSQL = "INSERT INTO EventLog ([Title], [UserID], [EventDateTime], [Details], [ItemType], [ItemID], [Workstation]) " & _
                "VALUES ('Document Created', " & 1 & ", '" & Now.ToLongTimeString & " " & Now.ToShortDateString & _
                "', 'Document was converted into Document Pro.', " & 2 & ", " & lDocID & ", '" & GetMachineName() & "')"


                cmdDestTemp.CommandText = sSQL
                cmdDestTemp.ExecuteNonQuery()


                ' The book and page from the source row become the document's primary instrument
                ' reference.
                sSQL = "INSERT INTO DocInstruments ([DocID], [InstrumentID], [Book], [Page], [IsPrimary]) " & _
                       "VALUES (" & lDocID & ", " & iInstrumentID & ", '" & SqlSafe(strBook) & "', '" & SqlSafe(strPage) & "', " & 1 & ")"


                cmdDestTemp.CommandText = sSQL
                cmdDestTemp.ExecuteNonQuery()


                sSQL = "SELECT DeptInstrumentID FROM DeptInstruments WHERE DeptID = " & iDeptID & " AND  InstrumentID = " & iInstrumentID


                cmdDestTemp.CommandText = sSQL
                ' When no row matches, ExecuteScalar returns Nothing, which converts to 0 and
                ' triggers the insert.
                ret = cmdDestTemp.ExecuteScalar

                If ret = 0 Then
                    sSQL = "INSERT INTO DeptInstruments (DeptID, InstrumentID) VALUES (" & iDeptID & ", " & iInstrumentID & ")"
                    cmdDestTemp.CommandText = sSQL

                    cmdDestTemp.ExecuteNonQuery()

                End If

                ' Type-1 and type-2 parties each number from 1, so SortOrder 1 can appear twice on
                ' one document.
                sSQL = "INSERT INTO Parties (Docid, PartyName, PartyType, SortOrder) VALUES ( " & _
                       lDocID & ", '" & SqlSafe(strDept) & "', 1, 1)"


                cmdDestTemp.CommandText = sSQL
                cmdDestTemp.ExecuteNonQuery()

            Else
                WriteLogEntry("Document record exists for doc " & newdoc)
                ' A document from an earlier run numbers its parties from 1 again, not on from the
                ' document before it.
                If iDocID <> lDocID Then i = 1
                ' From here on lDocID refers to the existing document, and the next row compares
                ' against it.
                lDocID = iDocID
            End If

            ' A rerun finds the party it wrote before under the same number and adds it only once.
            cmdDestTemp.CommandText = "SELECT COUNT(*) FROM Parties WHERE Docid = ? AND PartyType = 2 AND SortOrder = ?"
            ' OleDb binds ? markers by position, so Docid must be added before SortOrder.
            cmdDestTemp.Parameters.AddWithValue("@Docid", lDocID)
            cmdDestTemp.Parameters.AddWithValue("@SortOrder", i)
            ret = Val(cmdDestTemp.ExecuteScalar & "")
            ' The command is reused for plain concatenated SQL, so its parameters are cleared
            ' here.
            cmdDestTemp.Parameters.Clear()

            sSQL = "INSERT INTO Parties (Docid, PartyName, PartyType, SortOrder) VALUES ( " & _
                   lDocID & ", '" & SqlSafe(newtitle) & "', 2, " & i & ")"


            cmdDestTemp.CommandText = sSQL
            ' The title party is added only when the count query found none.
            If ret = 0 Then cmdDestTemp.ExecuteNonQuery()


            ' The next source row with the same DocNumber gets the next SortOrder.
            i = i + 1
            '------Images----
            sSQL = "SELECT * FROM xtender." & sDLname & " WHERE docid = " & iSrcDocID & " ORDER BY objectid"


            conSrcTemp2.CommandText = sSQL

            ' Each document opens its own page reader, which is closed once all its pages are
            ' handled.
            rsDI = conSrcTemp2.ExecuteReader

            sSQL = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"

            cmdDestTemp.CommandText = sSQL

            ' Destination images go under the resource path's Images folder, then the department
            ' and dated folders.
            strPath = cmdDestTemp.ExecuteScalar & "\Images\"
            DeptPath = GetDeptName(condest, lDocID)

            'source path for images
            If txtSrcImages.Text = "" Then
                ' An empty box falls back to path id 4 for images, and 5 for annotations below.
                sSQL = "SELECT path FROM xtender.ae_paths WHERE pathid = 4"
            Else
                sSQL = "SELECT path FROM xtender.ae_paths WHERE pathid = " & SrcID
            End If

            conSrcTemp3.CommandText = sSQL

            ' A "\0" level is appended, so pages are looked for under path\0\<folder>.
            strImagePath = conSrcTemp3.ExecuteScalar & "\0"

            'source path for annotations
            If txtAnnPath.Text = "" Then
                sSQL = "SELECT path FROM xtender.ae_paths WHERE pathid = 5"
            Else
                sSQL = "SELECT path FROM xtender.ae_paths WHERE pathid = " & DestID
            End If

            conSrcTemp3.CommandText = sSQL

            strAnnPath = conSrcTemp3.ExecuteScalar & "\0"

            indexdate = CDate(DateValue(sRecordDate) & "")

            ' The format gives year, abbreviated month name and two-digit day folders, each
            ' separated by a backslash.
            newpath = DeptPath & "\" & Format(indexdate, "yyyy\\MMM\\dd")

            While rsDI.Read

                iPage = Val(rsDI("pagenum") & "")
                ' From here on strPage holds the zero-padded page number, not the source field5
                ' value.
                strPage = iPage.ToString.PadLeft(4, "0")
                iObjectID = Val(rsDI("objectid") & "")
                bError = False

                ' Source pages sit in folders of 1024 object ids each, so objectid 5000 gives
                ' 5000/1024 = 4.88, Int gives 4, and the folder is strImagePath\4.
                sFilePath = strImagePath & "\" & Int(iObjectID / 1024)
                ' Page 7 of doc ML-123-45 is named ML-123-45-0007.tif. This name is kept even when
                ' no file is found, so the Images row is still written.
                newimage = newdoc & "-" & iPage.ToString.PadLeft(4, "0") & ".tif"

                If Directory.Exists(sFilePath) Then
                    Dim DirInfo As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(sFilePath)

                    For Each filInfo As FileInfo In DirInfo.GetFiles("*.bin", SearchOption.TopDirectoryOnly)

                        newimage = filInfo.Name

                        ' Val reads the leading digits, so "5000.bin" gives 5000 and matches
                        ' objectid 5000.
                        If Val(newimage) = rsDI("objectid") Then


                            newimage = newimage.Substring(0, newimage.LastIndexOf("."))

                            newimage = newdoc & "-" & iPage.ToString.PadLeft(4, "0") & ".tif"

                            destpath = strPath & newpath

                            If Not Directory.Exists(destpath) Then
                                Directory.CreateDirectory(destpath)
                            End If

                            'Check for existing image file
                            If File.Exists(filInfo.FullName) Then
                                ' The radio buttons choose between copying over an existing file,
                                ' copying while skipping an existing one, and moving.
                                If radCopy.Checked = True Then


                                    If File.Exists(destpath & "\" & newimage) Then

                                        Try
                                            File.Copy(filInfo.FullName, destpath & "\" & newimage, True)
                                        Catch ex As Exception
                                            WriteLogEntry("Overwriting file " & newimage)
                                            bError = True
                                        End Try

                                    Else
                                        File.Copy(filInfo.FullName, destpath & "\" & newimage, True)
                                    End If

                                ElseIf radCopySkip.Checked = True Then

                                    Try
                                        ' Without the overwrite flag, an existing destination file
                                        ' makes Copy throw. The page is then logged and its
                                        ' annotations skipped.
                                        File.Copy(filInfo.FullName, destpath & "\" & newimage)
                                    Catch ex As Exception
                                        WriteLogEntry(newimage & " image file already exists")
                                        bError = True
                                    End Try

                                Else

                                    Try
                                        ' Move throws when the destination exists, and the source
                                        ' file then stays where it is.
                                        File.Move(filInfo.FullName, destpath & "\" & newimage)
                                    Catch ex As Exception
                                        WriteLogEntry(newimage & " image file already exists")
                                        bError = True
                                    End Try

                                End If

                                ' Annotations are applied only to a file that was just placed
                                ' without error. A failure here is logged and does not stop the
                                ' page loop.
                                If chkConvertAnnotations.Checked = True AndAlso Not bError Then
                                    Try
                                        AXAnnotate.AddAnnotations(iObjectID, destpath & "\" & newimage, True)
                                    Catch ex As Exception
                                        WriteLogEntry(newdoc & "> Error converting annotations: " & filInfo.FullName)
                                    End Try
                                End If
                            Else
                                WriteLogEntry(newdoc & "> File not found: " & filInfo.FullName)
                            End If

                            ' Only the first .bin file whose number matches the object id is used.
                            Exit For
                        End If

                        ' The name is reset after each file that did not match, so a failed search
                        ' leaves the default page name in place.
                        newimage = newdoc & "-" & iPage.ToString.PadLeft(4, "0") & ".tif"
                    Next
                Else
                    WriteLogEntry("File not found for doc " & newdoc)
                End If

                'Insert Images in Image table

                lImageID = GetImageID(condest, lDocID, newimage)
                ' An Images row that already exists for this document and file name is logged, not
                ' duplicated.
                If lImageID = 0 Then

                    sSQL = "INSERT INTO Images ([DocID], [RelativePath], [FileName], [PageNumber]) VALUES (" & _
                    lDocID & ", '" & SqlSafe(newpath) & "', '" & SqlSafe(newimage) & "', " & iPage & ")"

                    cmdDestTemp.CommandText = sSQL
                    cmdDestTemp.ExecuteNonQuery()

                Else
                    WriteLogEntry("Image table record exists for doc " & newdoc & " page " & iPage)
                End If

            End While

            ' The reader is closed before the next document reuses conSrcTemp2 for its own page
            ' reader.
            rsDI.Close()

        End While

        rsDD.Close()

        ' The commands are disposed here; the connections were passed in and are left open for the
        ' caller.
        conSrcTemp.Dispose()
        conSrcTemp2.Dispose()
        conSrcTemp3.Dispose()

        cmdDestTemp.Dispose()

    End Sub

#End Region

End Class
