' Stand-in for the Atalasoft imaging and annotation SDK, which no registry serves. Only the
' members AXAnnotations calls. An opened TIFF keeps its own pages; the annotations are written into
' it as an XMP packet (TIFF tag 700, XMLPACKET) with BitMiracle.LibTiff.NET.
Imports System.Drawing
Imports System.Security
Imports System.Text
Imports BitMiracle.LibTiff.Classic
Imports Atalasoft.Imaging
Imports Atalasoft.Annotate.UI
Imports Atalasoft.Annotate.Formatters

Namespace Atalasoft.Imaging

    ''' <summary>
    ''' A TIFF file's bytes, with its horizontal and vertical resolution read from the file.
    ''' </summary>
    Public Class AtalaImage
        Friend ReadOnly Data As Byte()
        Public ReadOnly Property Resolution As PointF

        Friend Sub New(data As Byte())
            Me.Data = data
            Using tif = Tiff.ClientOpen("image", "r", New MemoryStream(data), New TiffStream())
                If tif Is Nothing Then Throw New InvalidDataException("Not a TIFF image.")
                Resolution = New PointF(Dpi(tif, TiffTag.XRESOLUTION), Dpi(tif, TiffTag.YRESOLUTION))
            End Using
        End Sub

        Private Shared Function Dpi(tif As Tiff, tag As TiffTag) As Single
            Dim value = tif.GetField(tag)
            If value Is Nothing Then Return 96
            Return value(0).ToFloat()
        End Function
    End Class

End Namespace

Namespace Atalasoft.Imaging.Codec

    Public Enum TiffCompression
        NoCompression = 1
        Group3FaxEncoding = 2
        Group4FaxEncoding = 3
    End Enum

    Public Class TiffEncoder
        Public Property Compression As TiffCompression
        Public Property Xmp As String

        Public Sub New(compression As TiffCompression)
            Me.Compression = compression
        End Sub

        ''' <summary>
        ''' Writes the image's TIFF to the stream with Xmp in its first directory.
        ''' </summary>
        Public Sub Save(stream As Stream, image As AtalaImage, progress As Object)
            ' Save ignores Compression and the progress argument. It copies the opened TIFF's
            ' bytes unchanged and only rewrites the XMLPACKET tag of the first directory, so pages
            ' keep whatever compression they already had. Atalasoft's TiffEncoder, by contrast,
            ' encodes the image with the compression it was given.
            Dim buffer As New MemoryStream()
            buffer.Write(image.Data, 0, image.Data.Length)
            buffer.Position = 0
            Using tif = Tiff.ClientOpen("image", "r+", buffer, New TiffStream())
                Dim packet As Byte() = Encoding.UTF8.GetBytes(If(Xmp, ""))
                tif.SetField(TiffTag.XMLPACKET, packet.Length, packet)
                tif.RewriteDirectory()
            End Using
            Dim result As Byte() = buffer.ToArray()
            stream.Write(result, 0, result.Length)
            stream.SetLength(stream.Position)
        End Sub
    End Class

End Namespace

Namespace Atalasoft.Annotate

    Public Class AnnotationFont
        Public ReadOnly Property Name As String
        Public ReadOnly Property Size As Single

        Public Sub New(name As String, size As Single)
            Me.Name = name
            Me.Size = size
        End Sub
    End Class

    Public Class AnnotationBrush
        Public ReadOnly Property Color As Color

        Public Sub New(color As Color)
            Me.Color = color
        End Sub
    End Class

End Namespace

Namespace Atalasoft.Annotate.UI

    Public Class TextAnnotation
        Public Property Text As String
        Public Property Location As PointF
        Public Property Size As SizeF
        Public Property Rotation As Single
        Public Property Font As AnnotationFont
        Public Property Fill As AnnotationBrush
        Public Property AllowClickThrough As Boolean
    End Class

    Public Class LayerAnnotation
        Public ReadOnly Property Items As New List(Of TextAnnotation)
    End Class

    Public Class AnnotationLayers
        Public ReadOnly Property Layers As New List(Of LayerAnnotation)
        Public Property CurrentLayer As LayerAnnotation

        Public Function Save(formatter As XmpFormatter) As String
            Return formatter.Format(Layers)
        End Function
    End Class

    ''' <summary>
    ''' Holds one opened image and the annotation layers drawn over it.
    ''' </summary>
    Public Class AnnotateViewer
        Implements IDisposable

        Public ReadOnly Property Image As AtalaImage
        Public ReadOnly Property Annotations As New AnnotationLayers

        Public Sub Open(fileName As String)
            _Image = New AtalaImage(File.ReadAllBytes(fileName))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace

Namespace Atalasoft.Annotate.Formatters

    ''' <summary>
    ''' Writes the layers and their text annotations as XMP (RDF/XML), inside an xpacket wrapper
    ''' when CreateXmpPacket is set.
    ''' </summary>
    Public Class XmpFormatter
        Public Property CreateXmpPacket As Boolean

        Friend Function Format(layers As List(Of LayerAnnotation)) As String
            Dim xmp As New StringBuilder()
            If CreateXmpPacket Then xmp.Append("<?xpacket begin=""" & ChrW(&HFEFF) & """ id=""W5M0MpCehiHzreSzNTczkc9d""?>")
            xmp.Append("<x:xmpmeta xmlns:x=""adobe:ns:meta/""><rdf:RDF xmlns:rdf=""http://www.w3.org/1999/02/22-rdf-syntax-ns#"">")
            xmp.Append("<rdf:Description rdf:about="""" xmlns:ann=""urn:dalsara:annotations""><ann:Layers><rdf:Seq>")
            For Each layer In layers
                xmp.Append("<rdf:li rdf:parseType=""Resource""><ann:Items><rdf:Seq>")
                For Each item In layer.Items
                    xmp.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                        "<rdf:li ann:Type=""Text"" ann:Text=""{0}"" ann:X=""{1}"" ann:Y=""{2}"" ann:Width=""{3}"" ann:Height=""{4}"" ann:Rotation=""{5}"" ann:FontName=""{6}"" ann:FontSize=""{7}"" ann:Fill=""{8}""/>",
                        SecurityElement.Escape(item.Text), item.Location.X, item.Location.Y, item.Size.Width, item.Size.Height,
                        item.Rotation, SecurityElement.Escape(item.Font.Name), item.Font.Size, ColorTranslator.ToHtml(item.Fill.Color))
                Next
                xmp.Append("</rdf:Seq></ann:Items></rdf:li>")
            Next
            xmp.Append("</rdf:Seq></ann:Layers></rdf:Description></rdf:RDF></x:xmpmeta>")
            If CreateXmpPacket Then xmp.Append("<?xpacket end=""w""?>")
            Return xmp.ToString()
        End Function
    End Class

End Namespace
