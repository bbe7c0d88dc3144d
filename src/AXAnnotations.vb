' Reads text labels out of a binary .ano file and stamps them as text annotations onto a TIFF
' image, which is then saved back into the same file with the annotations carried as XMP.
' AddAnnotations builds the .ano path from the object ID with the base-32 helpers and calls
' GetAnnotations to scan the file's bytes for label records. It then places each label on a viewer
' layer and re-encodes the image. AscToHex and HexToInt join pairs of bytes into 16-bit numbers
' during the scan. AnnotationsPath has to be set first, because it is the root of every lookup.
Imports System.IO
Imports Atalasoft.Imaging.Codec
Imports Atalasoft.Annotate.Formatters
Imports Atalasoft.Annotate.UI
Imports System.Runtime.Serialization

Public Class AXAnnotations
    ''' <summary>
    ''' Root folder holding the numbered subfolders of .ano files, read only by AddAnnotations when
    ''' it builds the path.
    ''' </summary>
    Private mAnnPath As String

    Public Property AnnotationsPath As String
        Get
            Return mAnnPath
        End Get
        Set(value As String)
            mAnnPath = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True only when the object's .ano file exists and yields at least one label,
    ''' otherwise NewImage is left untouched. NewImage is both the image opened and the file
    ''' rewritten in place.
    ''' </summary>
    Public Function AddAnnotations(ObjectID As Integer, NewImage As String, Rotate As Boolean) As Boolean
        Dim ann As Annotation
        Dim annlist As List(Of Annotation)
        Dim success As Boolean = False
        Dim aView As AnnotateViewer
        Dim fs As FileStream
        Dim sz As SizeF
        Dim textlabel As TextAnnotation

        Dim Encoder As New TiffEncoder(CType(2, TiffCompression))
        Dim Formatter As New XmpFormatter
        Formatter.CreateXmpPacket = True

        ' The subfolder is the ID divided by 1024 with the fraction dropped, turned into a string:
        ' ID 1000 gives "0", ID 5000 gives "4".
        Dim rKey As String = Fix(ObjectID / 1024)

        ' The name is "05", the ID in base 32 left-padded with zeros to six characters, then
        ' ".ano". ID 1000 is "V8" in base 32, so the file is "050000V8.ano".
        Dim annfile As String = "05" & DecToBase32(ObjectID).PadLeft(6, "0"c) & ".ano"

        If File.Exists(mAnnPath & "\" & rKey & "\" & annfile) = True Then
            aView = New AnnotateViewer

            annlist = GetAnnotations(mAnnPath & "\" & rKey & "\" & annfile)

            If annlist.Count > 0 Then
                aView.Open(NewImage)
                ' The font scales with the image's horizontal resolution, so labels keep a similar
                ' physical size: a 300 dpi image gives 33.
                Dim fontSize As Int32 = aView.Image.Resolution.X * 0.11

                ' A layer and a current layer are made sure of here because the loop adds every
                ' label to CurrentLayer.Items, which needs a target.
                If aView.Annotations.Layers.Count = 0 Then
                    aView.Annotations.Layers.Add(New LayerAnnotation)
                End If
                If aView.Annotations.CurrentLayer Is Nothing Then
                    aView.Annotations.CurrentLayer = aView.Annotations.Layers(0)
                End If

                For Each ann In annlist
                    textlabel = New TextAnnotation
                    ' The stored angle is applied negated, and labels stay unrotated whenever
                    ' Rotate is False.
                    If Rotate Then
                        If ann.Rotation <> 0 Then
                            textlabel.Rotation = Convert.ToSingle(-ann.Rotation)
                        End If
                    End If
                    textlabel.AllowClickThrough = False
                    ' The X and Y read from the .ano file are used directly as image coordinates.
                    textlabel.Location = New PointF(ann.Left, ann.Top)
                    textlabel.Font = New Atalasoft.Annotate.AnnotationFont("Arial", fontSize)
                    textlabel.Fill = New Atalasoft.Annotate.AnnotationBrush(Color.Silver)
                    textlabel.Text = ann.Content
                    ' The box is sized by GDI+ measuring the text in the same font name and size
                    ' as the label, then grown by 1% so it is slightly larger than the measured
                    ' text.
                    Using measureFont As New System.Drawing.Font("Arial", fontSize)
                        sz = ann.GetTextSize(measureFont)
                    End Using
                    sz.Height *= 1.01
                    sz.Width *= 1.01
                    textlabel.Size = sz
                    aView.Annotations.CurrentLayer.Items.Add(textlabel)
                Next

                success = True

                fs = New FileStream(NewImage, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.Read)

                ' The annotations travel inside the TIFF as an XMP packet, so the encoder's Xmp
                ' must be set before Save writes the image.
                Encoder.Xmp = aView.Annotations.Save(Formatter)
                Encoder.Save(fs, aView.Image, Nothing)
                ' Cuts off what is left of the old file when the saved image is smaller.
                fs.SetLength(fs.Position)
                fs.Close()
                fs.Dispose()

            End If

            ' The viewer is created and disposed only inside the branch where the .ano file
            ' exists.
            aView.Dispose()

        End If

        Return success

    End Function

    ''' <summary>
    ''' Finds a fixed start marker and then the end marker after it. The character two past the end
    ''' marker is a record type, and only type 1 is read as a label. Its fields are little-endian
    ''' 16-bit X and Y, two skipped bytes, a 16-bit rotation in tenths of a degree, four more
    ''' skipped bytes, a one-byte length and that many characters of text. An empty list comes back
    ''' when the file is missing or holds no such record.
    ''' </summary>
    Private Function GetAnnotations(AnnotationFile As String) As List(Of Annotation)
        Dim annotes As New List(Of Annotation)
        Dim startmark As String = Chr(255) & Chr(1) & Chr(0) & Chr(0) & Chr(0)
        Dim endofannmark As String = Chr(0) & Chr(0) & Chr(0) & Chr(255) & Chr(255)
        Dim str As String = String.Empty
        Dim ann As Annotation
        Dim labelXstr As String
        Dim labelYstr As String
        Dim labelX As Integer
        Dim labelY As Integer
        Dim rotationstr As String
        Dim rotation As Integer
        Dim labeltextlength As Integer
        Dim labeltext As String
        Dim found As Boolean = True
        Dim fs As FileStream
        Dim br As BinaryReader
        Dim fb() As Byte
        Dim fc() As Char
        Dim temp As String
        Dim Charsonpage As Integer
        Dim indexA As Integer
        Dim Astr, Bstr As String

        fc = startmark.ToArray

        If File.Exists(AnnotationFile) = True Then
            fs = New FileStream(AnnotationFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            br = New BinaryReader(fs)
            fb = br.ReadBytes(CInt(fs.Length))
            ' Offsets into str are also used as offsets into fb below, so each byte has to decode
            ' to exactly one character: the ANSI code page that Chr and Asc use does, where UTF-7
            ' would take a '+' as the start of an encoded run.
            str = System.Text.Encoding.GetEncoding(Globalization.CultureInfo.CurrentCulture.TextInfo.ANSICodePage).GetString(fb)

            br.Close()
            fs.Close()

            ' Each pass searches from one past the current offset, so scanning resumes after the
            ' last label, or after the type character when it isn't 1. The loop ends once a search
            ' fails and indexA becomes -1.
            Do While found = True

                ' Ordinal, so the markers' NUL bytes are matched and not skipped as ignorable.
                indexA = str.IndexOf(startmark, indexA + 1, StringComparison.Ordinal)

                Charsonpage = str.Length

                If indexA > 0 Then
                    indexA = indexA + startmark.Length
                    indexA = str.IndexOf(endofannmark, indexA, StringComparison.Ordinal)
                    If indexA > 0 Then
                        indexA = indexA + endofannmark.Length
                        indexA = indexA + 2
                        temp = str.Substring(indexA, 1)
                        If Asc(temp) = 1 Then
                            indexA = indexA + 1
                            ' The low byte comes first: bytes 34h then 12h become "12" & "34",
                            ' parsed as 1234h = 4660.
                            Astr = AscToHex(Asc(str.Substring(indexA + 1, 1)))
                            Bstr = AscToHex(Asc(str.Substring(indexA, 1)))
                            labelXstr = Astr & Bstr
                            labelX = HexToInt(labelXstr)
                            indexA = indexA + 2
                            Astr = AscToHex(Asc(str.Substring(indexA + 1, 1)))
                            Bstr = AscToHex(Asc(str.Substring(indexA, 1)))
                            labelYstr = Astr & Bstr
                            labelY = HexToInt(labelYstr)
                            indexA = indexA + 4
                            Astr = AscToHex(fb(indexA + 1))
                            Bstr = AscToHex(fb(indexA))
                            rotationstr = Astr & Bstr
                            rotation = HexToInt(rotationstr)
                            indexA = indexA + 6
                            ' The length is a single character, so one label carries at most 255
                            ' characters.
                            labeltextlength = Asc(str.Substring(indexA, 1))
                            indexA = indexA + 1
                            labeltext = str.Substring(indexA, labeltextlength)

                            ann = New Annotation
                            ann.Content = labeltext
                            ann.Left = labelX
                            ann.Top = labelY
                            ' Rotation is stored in tenths of a degree, so a raw 900 becomes 90
                            ' degrees.
                            ann.Rotation = rotation / 10
                            annotes.Add(ann)
                        End If
                    End If
                End If

                If indexA <= 0 Then found = False

            Loop

        End If

        Return annotes

    End Function

    ''' <summary>
    ''' Inverse of DecToBase32. Digits 0-9 keep their value and letters count from A=10 to V=31,
    ''' each weighted by a power of 32 from the right: "V8" gives 31*32+8 = 1000.
    ''' </summary>
    Private Function Base32ToDec(ByVal sBase32 As String) As Integer
        Dim iAf As Integer = 1
        Dim iLen As Integer
        Dim dPosValue As Double
        Dim dResult As Double
        Dim sBase32Char As String
        Dim Base32CharToDec As Integer
        Dim i As Integer

        iLen = sBase32.Length
        i = iAf

        Do While i <= iLen
            sBase32Char = sBase32.Substring(i - 1, 1)
            dPosValue = 32 ^ (sBase32.Length - i)
            If IsNumeric(sBase32Char) Then
                Base32CharToDec = Val(sBase32Char)
            Else
                Base32CharToDec = Asc(sBase32Char.ToUpper) - 55
            End If
            dResult += Base32CharToDec * dPosValue
            i += 1
        Loop

        Return dResult

    End Function

    ''' <summary>
    ''' Divides by 32 repeatedly and turns each fractional part back into a remainder digit. It
    ''' stops once the quotient drops below 32, and that quotient becomes the leading digit. For
    ''' 1000, 1000/32 = 31.25 gives digit 8, then 31 gives V, so the result is "V8". Zero or
    ''' negative input returns an empty string.
    ''' </summary>
    Private Function DecToBase32(ByVal lDec As Double) As String
        Dim sH32 As String = ""
        Dim dRest As Double
        Dim lDecCurValue As Double

        lDecCurValue = lDec

        Do While lDecCurValue > 0
            lDecCurValue /= 32
            dRest = lDecCurValue - Fix(lDecCurValue)
            dRest *= 32
            sH32 = Trim(GetB32Char(dRest) & sH32)
            If Fix(lDecCurValue) < 32 Then
                sH32 = Trim(GetB32Char(Fix(lDecCurValue)) & sH32)
                lDecCurValue = 0
            Else
                lDecCurValue = Fix(lDecCurValue)
            End If
        Loop

        Return sH32
    End Function

    ''' <summary>
    ''' Values below 10 go through Str, which puts a leading space before non-negative numbers, so
    ''' the caller's Trim is needed. Values 10 to 31 become A through V through character code plus
    ''' 55.
    ''' </summary>
    Private Function GetB32Char(ByVal lValue As Object) As String

        If lValue < 10 Then
            GetB32Char = Str(lValue)

        Else
            GetB32Char = Chr(lValue + 55)

        End If


    End Function

    ''' <summary>
    ''' Always two uppercase hex digits per byte, so two results can be concatenated and parsed by
    ''' HexToInt as one 16-bit number.
    ''' </summary>
    Private Function AscToHex(ByVal b As Byte) As String
        Return String.Format("{0:x2}", b).ToUpper
    End Function

    Private Function HexToInt(ByVal s As String) As Integer
        Return Convert.ToInt32(s, 16)
    End Function


End Class
