Public Class AnnotationTests

    <Fact>
    Public Sub AddAnnotationsEmbedsEachLabelOrLeavesTheImageAlone()
        Using ws As New Workspace
            Dim tif = Path.Combine(ws.Root, "page.tif")
            Workspace.MakeTiff(tif)
            Workspace.MakeAno(Workspace.AnoFile(ws.Annotations, 5000), "APPROVED", "Lot 7")
            Dim converter As New AXAnnotations With {.AnnotationsPath = ws.Annotations}

            Dim before = File.ReadAllBytes(tif)
            Assert.False(converter.AddAnnotations(5001, tif, False))
            Assert.Equal(before, File.ReadAllBytes(tif))

            Assert.True(converter.AddAnnotations(5000, tif, False))
            Dim xmp = Workspace.Xmp(tif)
            Assert.StartsWith("<?xpacket", xmp)
            Assert.Contains("ann:Text=""APPROVED""", xmp)
            Assert.Contains("ann:Text=""Lot 7""", xmp)
            Assert.Contains("ann:X=""528"" ann:Y=""288""", xmp)
            Assert.Contains("ann:Rotation=""0""", xmp)
            Using page As New Drawing.Bitmap(tif)
                Assert.Equal(8, page.Width)
                Assert.Equal(210, page.GetPixel(0, 7).R)
            End Using
        End Using
    End Sub

End Class
