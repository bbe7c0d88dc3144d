''' <summary>
''' Convert through the window, one test per application, then the branches they rest on.
''' </summary>
Public Class ConvertTests

    ''' <summary>
    ''' Rows joins each row's columns with a bar, so every entry reads
    ''' DocNumber|DepartmentID|Pages|RecordDateTime, in DocID order.
    ''' </summary>
    Private Shared Function Docs(ws As Workspace) As List(Of String)
        Return Workspace.Rows(ws.DestDb, "SELECT DocNumber, DepartmentID, Pages, RecordDateTime FROM Documents ORDER BY DocID")
    End Function

    Private Shared Function ImageRows(ws As Workspace) As List(Of String)
        Return Workspace.Rows(ws.DestDb, "SELECT DocID, RelativePath, FileName, PageNumber FROM Images ORDER BY ImageID")
    End Function

    ''' <summary>
    ''' Gives one entry per DocInstruments link, carrying the instrument's name with the link's
    ''' Book, Page and IsPrimary.
    ''' </summary>
    Private Shared Function Links(ws As Workspace) As List(Of String)
        Return Workspace.Rows(ws.DestDb, "SELECT DocID, Name, Book, Page, IsPrimary FROM DocInstruments JOIN Instruments USING (InstrumentID) ORDER BY DocID")
    End Function

    <Fact>
    Public Sub PlatsCreatesDocumentsLegalsAndImages()
        Using ws As New Workspace
            ws.AddApp("PLATS")
            ' AddDoc takes the source id, the page count, then the source fields in order. Here
            ' field2 and field3 become Book and Page. The values 5, 12 and 0 feed the legal, and
            ' the last three give city, subdivision and notes.
            ws.AddDoc(1, 2, "P-100", "B1", "P2", "5", "12", "0", "CITYA", "Oak Sub", "note")
            ws.AddPage(1, 1, 5000, "PLATS")
            ws.AddPage(1, 2, 5001, "PLATS")
            Dim form = ws.OpenForm()

            Dim shown = ws.Convert(form, "PLATS", form.radCopy)

            ' A successful run shows only Done! and logs both its Begin and End lines.
            Assert.Equal({"Done!"}, shown)
            Assert.Equal("Conversion complete!", form.lblStatus.Text)
            Assert.Equal({"P-100|1|2|7/4/2019"}, Docs(ws))
            Assert.Equal({"1|PLAT|B1|P2|1"}, Links(ws))
            Assert.Equal({"1|2"}, Workspace.Rows(ws.DestDb, "SELECT DeptID, InstrumentID FROM DeptInstruments"))
            Assert.Equal({"Document Created|1"}, Workspace.Rows(ws.DestDb, "SELECT Title, ItemID FROM EventLog"))
            ' The legal shows the number rules: section 5 is padded to 05, township 12 stays as
            ' is, and a range of 0 is stored empty.
            Assert.Equal({"1|CITYA|Oak Sub|12||05|note"}, Workspace.Rows(ws.DestDb,
                "SELECT DocID, CityName, SubdivisionName, Twp, Rge, Sec, Notes FROM Legals JOIN Cities USING (CityID) JOIN Subdivisions USING (SubdivisionID)"))
            ' Images go under Department\yyyy\MMM\dd of the record date, 7/4/2019 here, and are
            ' named DocNumber-NNNN by page number.
            Assert.Equal({"1|Recorder\2019\Jul\04|P-100-0001.tif|1", "1|Recorder\2019\Jul\04|P-100-0002.tif|2"}, ImageRows(ws))
            Assert.True(File.Exists(ws.Target("Recorder", #7/4/2019#, "P-100-0002.tif")))
            Assert.Contains("Begin conversion", ws.Log)
            Assert.Contains("End conversion", ws.Log)
        End Using
    End Sub

    <Fact>
    Public Sub CornerRecordsCreateDocumentsWithLegals()
        Using ws As New Workspace
            ws.AddApp("CRN_REC")
            ws.AddDoc(1, 1, "CR-7", "7", "0", "33")
            ws.AddPage(1, 1, 300, "CNR_REC")
            Dim form = ws.OpenForm()

            ws.Convert(form, "CRN_REC", form.radCopy)

            Assert.Equal({"CR-7|1|1|7/4/2019"}, Docs(ws))
            ' With no Book or Page field, the PLAT link has both empty. CityID and SubdivisionID
            ' are 0 when no city or subdivision is given.
            Assert.Equal({"1|PLAT|||1"}, Links(ws))
            ' Field 7 becomes section 07, 0 becomes a blank township and 33 the range, following
            ' the same padding and zero rules as PLATS.
            Assert.Equal({"1|0|0||33|07|"}, Workspace.Rows(ws.DestDb, "SELECT DocID, CityID, SubdivisionID, Twp, Rge, Sec, Notes FROM Legals"))
            Assert.Equal({"1|Recorder\2019\Jul\04|CR-7-0001.tif|1"}, ImageRows(ws))
            Assert.True(File.Exists(ws.Target("Recorder", #7/4/2019#, "CR-7-0001.tif")))
        End Using
    End Sub

    <Fact>
    Public Sub TractsNumberDocumentsFromTheMaskAndKeepNotes()
        Using ws As New Workspace
            ws.AddApp("TRACT")
            ws.AddDoc(1, 1, "34", "B12")
            ws.AddDoc(2, 1, "35", "B12")
            ws.AddPage(1, 1, 3000, "TRACT")
            ws.AddPage(2, 1, 3001, "TRACT")
            Dim form = ws.OpenForm()

            ' The mask places field values by [fieldN], so fields 34 and B12 give B12-34.
            ws.Convert(form, "TRACT", form.radCopy, "[field2]-[field1]")

            Assert.Equal({"B12-34|1|1|7/4/2019", "B12-35|1|1|7/4/2019"}, Docs(ws))
            ' Notes keep field1 unchanged, even though it also feeds the document number.
            Assert.Equal({"34", "35"}, Workspace.Rows(ws.DestDb, "SELECT Notes FROM Documents ORDER BY DocID"))
            Assert.Equal({"1|PLAT|B12||1", "2|PLAT|B12||1"}, Links(ws))
            ' Both documents share one PLAT instrument row rather than adding one each.
            Assert.Equal({"1|1"}, Workspace.Rows(ws.DestDb, "SELECT COUNT(*), COUNT(DISTINCT InstrumentID) FROM Instruments WHERE Name = 'PLAT'"))
            Assert.True(File.Exists(ws.Target("Recorder", #7/4/2019#, "B12-35-0001.tif")))
        End Using
    End Sub

    <Fact>
    Public Sub RealTakesTheRecordDateFromTheSourceRow()
        Using ws As New Workspace
            ws.AddApp("REAL")
            ' For REAL, field2 is the record date, which also picks the image folder. Rejected
            ' dates fall back to 1/1/1908, with a log line naming the document.
            ws.AddDoc(1, 1, "R-1", "3/15/1999", "BK", "PG")
            ws.AddDoc(2, 1, "R-2", "1/1/1750")
            ' R-3 has no page, yet its document is still created.
            ws.AddDoc(3, 1, "R-3", "someday")
            ws.AddPage(1, 1, 100, "REAL")
            ws.AddPage(2, 1, 101, "REAL")
            Dim form = ws.OpenForm()

            ws.Convert(form, "REAL", form.radCopy)

            Assert.Equal({"R-1|1|1|3/15/1999", "R-2|1|1|1/1/1908", "R-3|1|1|1/1/1908"}, Docs(ws))
            Assert.Equal("1|PLAT|BK|PG|1", Links(ws)(0))
            Assert.Contains("R-2> invalid record date 1/1/1750. Defaulting to 1/1/1908.", ws.Log)
            Assert.Contains("R-3> invalid record date someday. Defaulting to 1/1/1908.", ws.Log)
            Assert.True(File.Exists(ws.Target("Recorder", #3/15/1999#, "R-1-0001.tif")))
            Assert.True(File.Exists(ws.Target("Recorder", #1/1/1908#, "R-2-0001.tif")))
        End Using
    End Sub

    <Theory>
    <InlineData("REAL_ARCHIVE")>
    <InlineData("REAL_ARCHIVE2")>
    Public Sub RealArchivesReadTheirOwnImageFolder(app As String)
        Using ws As New Workspace
            ws.AddApp(app)
            ws.AddDoc(1, 1, "RA-1", "2/3/1985", "BK", "PG")
            ' RA-2 has no page, so only RA-1's image row appears, while both documents are
            ' created.
            ws.AddDoc(2, 1, "RA-2", "1/1/1700")
            ws.AddPage(1, 1, 2048, app)
            Dim form = ws.OpenForm()

            ws.Convert(form, app, form.radCopy)

            Assert.Equal({"RA-1|1|1|2/3/1985", "RA-2|1|1|1/1/1908"}, Docs(ws))
            Assert.Equal("1|PLAT|BK|PG|1", Links(ws)(0))
            Assert.Contains("RA-2> invalid record date 1/1/1700. Defaulting to 1/1/1908.", ws.Log)
            Assert.Equal({"1|Recorder\1985\Feb\03|RA-1-0001.tif|1"}, ImageRows(ws))
            Assert.True(File.Exists(ws.Target("Recorder", #2/3/1985#, "RA-1-0001.tif")))
        End Using
    End Sub

    <Fact>
    Public Sub MiscNumbersDocumentsFromTheMask()
        Using ws As New Workspace
            ws.AddApp("MISC")
            ws.AddDoc(1, 1, "12", "345")
            ws.AddPage(1, 1, 77, "MISC")
            Dim form = ws.OpenForm()

            ' Field1 and field2 feed both the mask and the PLAT link's Book and Page.
            ws.Convert(form, "MISC", form.radCopy, "[field1]-[field2]")

            Assert.Equal({"12-345|1|1|7/4/2019"}, Docs(ws))
            Assert.Equal({"1|PLAT|12|345|1"}, Links(ws))
            Assert.Equal({"1|Recorder\2019\Jul\04|12-345-0001.tif|1"}, ImageRows(ws))
            Assert.True(File.Exists(ws.Target("Recorder", #7/4/2019#, "12-345-0001.tif")))
        End Using
    End Sub

    <Fact>
    Public Sub WardCountyNumbersDocumentsFromTheMask()
        Using ws As New Workspace
            ws.AddApp("WARD_COUNTY")
            ws.AddDoc(1, 1, "9", "88")
            ws.AddPage(1, 1, 1500, "SAMPLE_COUNTY")
            Dim form = ws.OpenForm()

            ' Literal text in the mask, such as the leading W, passes through. The pages come from
            ' the SAMPLE_COUNTY folder.
            ws.Convert(form, "WARD_COUNTY", form.radCopy, "W[field1]-[field2]")

            Assert.Equal({"W9-88|1|1|7/4/2019"}, Docs(ws))
            Assert.Equal({"1|PLAT|9|88|1"}, Links(ws))
            Assert.Equal({"1|Recorder\2019\Jul\04|W9-88-0001.tif|1"}, ImageRows(ws))
        End Using
    End Sub

    <Fact>
    Public Sub UccTakesDateFileNumberAndParty()
        Using ws As New Workspace
            ws.AddApp("UCC")
            ' Field1 is the party, trimmed of its surrounding spaces, and field2 the record date.
            ' The document number also becomes the FileNumber.
            ws.AddDoc(1, 1, "U-1", " Acme Corp ", "6/30/2005")
            ws.AddDoc(2, 1, "U-2", "Bob", "13/45/2000")
            ws.AddPage(1, 1, 40, "UCC")
            Dim form = ws.OpenForm()

            ws.Convert(form, "UCC", form.radCopy)

            ' 13/45/2000 is not a valid date, so U-2 falls back to 1/1/1908.
            Assert.Equal({"U-1|1|1|6/30/2005", "U-2|1|1|1/1/1908"}, Docs(ws))
            Assert.Equal({"U-1", "U-2"}, Workspace.Rows(ws.DestDb, "SELECT FileNumber FROM Documents ORDER BY DocID"))
            Assert.Equal({"1|Acme Corp|1|1", "2|Bob|1|1"}, Workspace.Rows(ws.DestDb, "SELECT DocID, PartyName, PartyType, SortOrder FROM Parties ORDER BY DocID"))
            Assert.Contains("U-2> invalid record date 13/45/2000. Defaulting to 1/1/1908.", ws.Log)
            Assert.True(File.Exists(ws.Target("Recorder", #6/30/2005#, "U-1-0001.tif")))
        End Using
    End Sub

    <Fact>
    Public Sub GrantorGranteeCountsUpFromTheDocNumberAndNeedsOne()
        Using ws As New Workspace
            ws.AddApp("GRANTOR-GRANTEE")
            ws.AddApp("OTHER")
            ws.AddDoc(1, 1, "x", "PG1", "BK1")
            ws.AddDoc(2, 1, "y", "PG2", "BK2")
            ws.AddPage(1, 1, 10, "GRANTOR-GRANTEE")
            ws.AddPage(2, 1, 11, "GRANTOR-GRANTEE")
            Dim form = ws.OpenForm()

            ' Without a numeric Document Number, the run stops after Begin conversion, before any
            ' document is written.
            Assert.Equal({"Please enter a numeric value in the Document Number field"}, ws.Convert(form, "GRANTOR-GRANTEE", form.radCopy))
            Assert.Empty(Docs(ws))
            Assert.Contains("Begin conversion", ws.Log)
            Assert.DoesNotContain("End conversion", ws.Log)

            ' The refusal holds for that run alone: a run of another application still ends.
            Assert.Equal({"Done!"}, ws.Convert(form, "OTHER", form.radCopy))
            Assert.Contains("End conversion", ws.Log)

            ' With 5 as the number, documents count up from 6 and are padded to three digits: 006,
            ' then 007. The field1 values x and y play no part in the numbering.
            ws.Convert(form, "GRANTOR-GRANTEE", form.radCopy, "5")

            Assert.Equal({"006|1|1|7/4/2019", "007|1|1|7/4/2019"}, Docs(ws))
            ' Here field3 is the Book and field2 the Page, the reverse of PLATS.
            Assert.Equal({"1|PLAT|BK1|PG1|1", "2|PLAT|BK2|PG2|1"}, Links(ws))
            Assert.Equal({"1|Recorder\2019\Jul\04|006-0001.tif|1", "2|Recorder\2019\Jul\04|007-0001.tif|1"}, ImageRows(ws))
            Assert.True(File.Exists(ws.Target("Recorder", #7/4/2019#, "007-0001.tif")))
        End Using
    End Sub

    <Theory>
    <InlineData("PLATS")>
    <InlineData("CRN_REC")>
    <InlineData("TRACT")>
    <InlineData("REAL")>
    <InlineData("REAL_ARCHIVE")>
    <InlineData("MISC")>
    <InlineData("UCC")>
    <InlineData("WARD_COUNTY")>
    Public Sub NullSourceFieldsDoNotStopTheRun(app As String)
        Using ws As New Workspace
            ws.AddApp(app)
            ' A source row with no fields at all must not stop the run; its document gets an empty
            ' DocNumber.
            ws.AddDoc(1, 0)
            ws.AddDoc(2, 0, "N-2", "Bob")
            Dim form = ws.OpenForm()

            Assert.Equal({"Done!"}, ws.Convert(form, app, form.radCopy, "[field1]"))

            Assert.Equal({"", "N-2"}, Workspace.Rows(ws.DestDb, "SELECT DocNumber FROM Documents ORDER BY DocID"))
        End Using
    End Sub

    <Fact>
    Public Sub RealArchiveLinksAnExistingFirstDocumentToItsInstrument()
        Using ws As New Workspace
            ws.AddApp("REAL_ARCHIVE")
            ' A document RA-1 and a PLAT instrument already exist in the destination. The run must
            ' link that document to that instrument instead of adding either again.
            ws.AddDoc(1, 0, "RA-1", "2/3/1985", "BK", "PG")
            Workspace.Exec(ws.DestDb, "INSERT INTO Documents (DocNumber) VALUES ('RA-1')")
            Workspace.Exec(ws.DestDb, "INSERT INTO Instruments (Name) VALUES ('PLAT')")
            Dim form = ws.OpenForm()

            ws.Convert(form, "REAL_ARCHIVE", form.radCopy)

            ' A single link on DocID 1 shows the existing rows were reused.
            Assert.Equal({"1|PLAT|BK|PG|1"}, Links(ws))
        End Using
    End Sub

    <Fact>
    Public Sub GenericPassConvertsNewAndExistingDocuments()
        Using ws As New Workspace
            ws.AddApp("OTHER")
            ws.AddDoc(1, 2, "G-1")
            ws.AddDoc(2, 1, "G-2")
            ws.AddPage(1, 1, 5000, Nothing)
            ws.AddPage(1, 2, 5001, Nothing)
            ws.AddPage(2, 1, 6000, Nothing)
            ws.AddDoc(3, 1, "G-3")
            ws.AddPage(3, 1, 7000, Nothing)
            ' G-2 already exists with department 2 and its own date. Its image therefore goes
            ' under Clerk\2001\Feb\03, and it keeps that date instead of the run's.
            Workspace.Exec(ws.DestDb, "INSERT INTO Documents (DocNumber, DepartmentID, RecordDateTime) VALUES ('G-2', 2, '2/3/2001')")
            ' The trigger makes the insert of G-3 fail. The run must log it, skip G-3's image and
            ' still finish with Done!.
            Workspace.Exec(ws.DestDb, "CREATE TRIGGER refuse BEFORE INSERT ON Documents WHEN NEW.DocNumber = 'G-3' BEGIN SELECT RAISE(ABORT, 'refused'); END")
            Dim form = ws.OpenForm()

            ' An empty record date gives new documents 1/1/1908, which also names their image
            ' folder.
            Assert.Equal({"Done!"}, ws.Convert(form, "OTHER", form.radCopy, recordDate:=""))

            ' G-2 keeps DocID 1 from before the run. G-1 is the only document created, so only it
            ' gets a PLAT link and a Document Created event.
            Assert.Equal({"G-2|2|1|2/3/2001", "G-1|1|2|1/1/1908"}, Docs(ws))
            Assert.Equal({"2|PLAT|||1"}, Links(ws))
            Assert.Equal({"Document Created|2"}, Workspace.Rows(ws.DestDb, "SELECT Title, ItemID FROM EventLog"))
            ' Image rows follow the source order, G-1 before G-2, each pointing at its own
            ' document's department and date folder.
            Assert.Equal({"2|Recorder\1908\Jan\01|G-1-0001.tif|1", "2|Recorder\1908\Jan\01|G-1-0002.tif|2", "1|Clerk\2001\Feb\03|G-2-0001.tif|1"}, ImageRows(ws))
            Assert.True(File.Exists(ws.Target("Clerk", #2/3/2001#, "G-2-0001.tif")))
            Assert.True(File.Exists(ws.Target("Recorder", #1/1/1908#, "G-1-0002.tif")))
            Assert.Contains("Could not complete document creation for document G-3", ws.Log)
            Assert.False(File.Exists(ws.Target("Recorder", #1/1/1908#, "G-3-0001.tif")))
        End Using
    End Sub

    <Fact>
    Public Sub ImageModesReRunsAndMissingFiles()
        Using ws As New Workspace
            ws.AddApp("PLATS")
            ws.AddDoc(1, 2, "P-1")
            Dim bin = ws.AddPage(1, 1, 5000, "PLATS")
            ' AddPage returns the source file's path. Deleting the folder of page 2 makes its file
            ' missing while page 1's file stays, as the later Move asserts show.
            Directory.Delete(Path.GetDirectoryName(ws.AddPage(1, 2, 9000, "PLATS")), True)
            Dim target = ws.Target("Recorder", #7/4/2019#, "P-1-0001.tif")
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.WriteAllText(target, "old")
            Dim form = ws.OpenForm()

            ' radCopySkip leaves the existing target as it is and logs that, then logs the missing
            ' file. Both image rows are still recorded.
            ws.Convert(form, "PLATS", form.radCopySkip)
            Assert.Equal("old", File.ReadAllText(target))
            Assert.Contains("P-1-0001.tif image file already exists", ws.Log)
            Assert.Contains("File not found for doc P-1", ws.Log)
            Assert.Equal({"1|Recorder\2019\Jul\04|P-1-0001.tif|1", "1|Recorder\2019\Jul\04|P-1-0002.tif|2"}, ImageRows(ws))

            ' A second run with radCopy overwrites the target with the source bytes and reuses the
            ' existing document record.
            ws.Convert(form, "PLATS", form.radCopy)
            Assert.Equal(File.ReadAllBytes(bin), File.ReadAllBytes(target))
            Assert.Contains("Document record exists for doc P-1", ws.Log)

            File.Delete(target)
            ' radMove removes the source file. Across all three runs there is still one document
            ' and two image rows, so reruns add no duplicates.
            ws.Convert(form, "PLATS", form.radMove)
            Assert.False(File.Exists(bin))
            Assert.True(File.Exists(target))
            Assert.Equal(1, Docs(ws).Count)
            Assert.Equal(2, ImageRows(ws).Count)
        End Using
    End Sub

End Class
