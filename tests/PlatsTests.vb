Public Class ConvertTests

    <Fact>
    Public Sub PlatsCreatesDocumentsLegalsAndImages()
        Using ws As New Workspace
            ws.AddApp("PLATS")
            ws.AddDoc(1, 2, "P-100", "B1", "P2", "5", "12", "0", "CITYA", "Oak Sub", "note")
            ws.AddPage(1, 1, 5000, "PLATS")
            ws.AddPage(1, 2, 5001, "PLATS")
            Dim form = ws.OpenForm()

            Dim shown = ws.Convert(form, "PLATS", form.radCopy)

            Assert.Equal({"Done!"}, shown)
            Assert.Equal("Conversion complete!", form.lblStatus.Text)
            Assert.Equal({"P-100|1|2|7/4/2019"}, Workspace.Rows(ws.DestDb, "SELECT DocNumber, DepartmentID, Pages, RecordDateTime FROM Documents"))
            Assert.Equal({"2|PLAT"}, Workspace.Rows(ws.DestDb, "SELECT InstrumentID, Name FROM Instruments WHERE Name = 'PLAT'"))
            Assert.Equal({"1|2|B1|P2|1"}, Workspace.Rows(ws.DestDb, "SELECT DocID, InstrumentID, Book, Page, IsPrimary FROM DocInstruments"))
            Assert.Equal({"1|2"}, Workspace.Rows(ws.DestDb, "SELECT DeptID, InstrumentID FROM DeptInstruments"))
            Assert.Equal({"Document Created|1"}, Workspace.Rows(ws.DestDb, "SELECT Title, ItemID FROM EventLog"))
            Assert.Equal({"1|CITYA|Oak Sub|12||05|note"}, Workspace.Rows(ws.DestDb,
                "SELECT DocID, CityName, SubdivisionName, Twp, Rge, Sec, Notes FROM Legals JOIN Cities USING (CityID) JOIN Subdivisions USING (SubdivisionID)"))
            Assert.Equal({"1|Recorder\2019\Jul\04|P-100-0001.tif|1", "1|Recorder\2019\Jul\04|P-100-0002.tif|2"},
                         Workspace.Rows(ws.DestDb, "SELECT DocID, RelativePath, FileName, PageNumber FROM Images ORDER BY PageNumber"))
            Assert.True(File.Exists(ws.Target("Recorder", #7/4/2019#, "P-100-0002.tif")))
            Assert.Contains("Begin conversion", ws.Log)
            Assert.Contains("End conversion", ws.Log)
        End Using
    End Sub

End Class
