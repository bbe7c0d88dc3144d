''' <summary>
''' Checks that AXAnnotations turns a page's annotation file into an XMP packet embedded in that
''' page's TIFF. It is tested both through a direct call and through a conversion run with the
''' annotations box checked. Each test builds a throwaway Workspace, writes source TIFFs and
''' annotation files into it, and reads the result back with Workspace.Xmp. The asserts treat Xmp as
''' null for a file without a packet. PLATS pages find their annotation files by image id under the
''' Annotations folder. The generic pass with chkAnnIDs looks them up by the page's own annotation
''' id in the Generic folder.
''' </summary>
Public Class AnnotationTests

    <Fact>
    Public Sub AddAnnotationsEmbedsEachLabelOrLeavesTheImageAlone()
        Using ws As New Workspace
            Dim tif = Path.Combine(ws.Root, "page.tif")
            Workspace.MakeTiff(tif)
            Workspace.MakeAno(Workspace.AnoFile(ws.Annotations, 5000), 450, "APPROVED", "Lot 7")
            Dim converter As New AXAnnotations With {.AnnotationsPath = ws.Annotations}

            Dim before = File.ReadAllBytes(tif)
            ' Image 5001 has no annotation file, so the call must report False and leave the TIFF
            ' byte for byte as it was.
            Assert.False(converter.AddAnnotations(5001, tif, False))
            Assert.Equal(before, File.ReadAllBytes(tif))

            Assert.True(converter.AddAnnotations(5000, tif, False))
            Dim xmp = Workspace.Xmp(tif)
            ' Each label of the one annotation file must become its own text item inside a full
            ' xpacket wrapper.
            Assert.StartsWith("<?xpacket", xmp)
            Assert.Contains("ann:Text=""APPROVED""", xmp)
            Assert.Contains("ann:Text=""Lot 7""", xmp)
            Assert.Contains("ann:X=""555"" ann:Y=""288""", xmp)
            Assert.Contains("ann:Rotation=""0""", xmp)
            ' Asking for rotation on the same file replaces the earlier packet. The test pairs the
            ' 450 passed to MakeAno with a rotation of -45 here.
            Assert.True(converter.AddAnnotations(5000, tif, True))
            Assert.Contains("ann:Rotation=""-45""", Workspace.Xmp(tif))
            ' After the XMP tag is rewritten, the page must still decode, with the width and
            ' sample pixel the test expects.
            Using page As New Drawing.Bitmap(tif)
                Assert.Equal(8, page.Width)
                Assert.Equal(210, page.GetPixel(0, 7).R)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ConversionEmbedsLabelsOfPagesWithAnoFiles()
        Using ws As New Workspace
            ws.AddApp("PLATS")
            ws.AddDoc(1, 3, "P-1")
            ws.AddPage(1, 1, 5000, "PLATS")
            Dim plain = ws.AddPage(1, 2, 5001, "PLATS")
            ws.AddPage(1, 3, 5002, "PLATS")
            ' PLATS pages look for their annotation files in subfolder 0 of the Annotations
            ' folder, keyed by image id.
            Dim folder = Path.Combine(ws.Annotations, "0")
            Workspace.MakeAno(Workspace.AnoFile(folder, 5000), 900, "APPROVED")
            Dim cut = Workspace.AnoFile(folder, 5002)
            Workspace.MakeAno(cut, 900, "CUT SHORT")
            ' Cutting the file to its first 36 bytes makes it unreadable. The run must log an
            ' error for P-1 and still copy that page, as the P-1-0003 assert checks.
            File.WriteAllBytes(cut, File.ReadAllBytes(cut).Take(36).ToArray())
            Dim form = ws.OpenForm()
            form.chkConvertAnnotations.Checked = True

            ws.Convert(form, "PLATS", form.radCopy)

            Dim xmp = Workspace.Xmp(ws.Target("Recorder", #7/4/2019#, "P-1-0001.tif"))
            Assert.Contains("ann:Text=""APPROVED""", xmp)
            ' The PLATS pass rotates even though chkRotateAnnotation is unchecked, unlike the
            ' generic pass in the next test.
            Assert.Contains("ann:Rotation=""-90""", xmp)
            ' A page with no annotation file must arrive byte for byte identical to its source.
            Assert.Equal(File.ReadAllBytes(plain), File.ReadAllBytes(ws.Target("Recorder", #7/4/2019#, "P-1-0002.tif")))
            Assert.Contains("P-1> Error converting annotations: ", ws.Log)
            Assert.True(File.Exists(ws.Target("Recorder", #7/4/2019#, "P-1-0003.tif")))
            Assert.Equal(3, Workspace.Rows(ws.DestDb, "SELECT ImageID FROM Images").Count)
        End Using
    End Sub

    <Fact>
    Public Sub GenericPassTakesAnnotationIdsAndRotatesOnlyWhenAsked()
        Using ws As New Workspace
            ws.AddApp("OTHER")
            ws.AddDoc(1, 1, "G-1")
            ' The fifth argument gives page 1 annotation id 7000. Page 2 gets none, so its target
            ' must carry no XMP at all.
            ws.AddPage(1, 1, 5000, Nothing, 7000)
            ws.AddPage(1, 2, 5001, Nothing)
            Workspace.MakeAno(Workspace.AnoFile(ws.Generic, 7000), 900, "BY ID")
            Dim target = ws.Target("Recorder", #7/4/2019#, "G-1-0001.tif")
            Dim form = ws.OpenForm()
            form.chkConvertAnnotations.Checked = True
            form.chkAnnIDs.Checked = True

            ws.Convert(form, "OTHER", form.radCopy)
            Assert.Contains("ann:Text=""BY ID""", Workspace.Xmp(target))
            Assert.Contains("ann:Rotation=""0""", Workspace.Xmp(target))
            Assert.Null(Workspace.Xmp(ws.Target("Recorder", #7/4/2019#, "G-1-0002.tif")))

            ' A second run over the same targets must rewrite the packet, this time rotated.
            form.chkRotateAnnotation.Checked = True
            ws.Convert(form, "OTHER", form.radCopy)
            Assert.Contains("ann:Rotation=""-90""", Workspace.Xmp(target))
        End Using
    End Sub

    ''' <summary>
    ''' Each row pairs an application with the source folder its pages are read from and the file
    ''' name its first page gets. GRANTOR-GRANTEE names files by a running number, so its target is
    ''' 001 rather than S-1.
    ''' </summary>
    <Theory>
    <InlineData("PLATS", "PLATS", "S-1")>
    <InlineData("CRN_REC", "CNR_REC", "S-1")>
    <InlineData("TRACT", "TRACT", "S-1")>
    <InlineData("REAL", "REAL", "S-1")>
    <InlineData("REAL_ARCHIVE", "REAL_ARCHIVE", "S-1")>
    <InlineData("MISC", "MISC", "S-1")>
    <InlineData("UCC", "UCC", "S-1")>
    <InlineData("WARD_COUNTY", "SAMPLE_COUNTY", "S-1")>
    <InlineData("GRANTOR-GRANTEE", "GRANTOR-GRANTEE", "001")>
    Public Sub SkippedImagesGetNoAnnotations(app As String, folder As String, name As String)
        Using ws As New Workspace
            ws.AddApp(app)
            ws.AddDoc(1, 1, "S-1", "7/4/2019", "7/4/2019")
            ws.AddPage(1, 1, 300, folder)
            Workspace.MakeAno(Workspace.AnoFile(Path.Combine(ws.Annotations, "0"), 300), 900, "APPROVED")
            Dim target = ws.Target("Recorder", #7/4/2019#, name & "-0001.tif")
            ' The target is made before the run so that radCopySkip finds it already present. No
            ' packet may then be added to the skipped file, even though an annotation file exists
            ' for it.
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            Workspace.MakeTiff(target)
            Dim form = ws.OpenForm()
            form.chkConvertAnnotations.Checked = True

            ws.Convert(form, app, form.radCopySkip, "[field1]")

            Assert.Contains(name & "-0001.tif image file already exists", ws.Log)
            Assert.Null(Workspace.Xmp(target))
        End Using
    End Sub

End Class
