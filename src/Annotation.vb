''' <summary>
''' Holds one label read from an .ano file: its text, its top-left position in image coordinates and
''' its rotation, along with a helper that measures the text for sizing the drawn box.
''' </summary>
Public Class Annotation
    Private mContent As String
    Private mLeft As Integer
    Private mTop As Integer
    Private mWidth As Integer
    Private mHeight As Integer

    ''' <summary>
    ''' In degrees, already divided down from the file's tenths. AddAnnotations negates it when
    ''' rotation is requested.
    ''' </summary>
    Public Property Rotation As Decimal

    Public Property Content As String
        Get
            Return mContent
        End Get
        Set(value As String)
            mContent = value
        End Set
    End Property

    Public Property Left As Integer
        Get
            Return mLeft
        End Get
        Set(value As Integer)
            mLeft = value
        End Set
    End Property

    Public Property Top As Integer
        Get
            Return mTop
        End Get
        Set(value As Integer)
            mTop = value
        End Set
    End Property

    ''' <summary>
    ''' Measures through a Graphics taken from a scratch bitmap, since MeasureString needs a drawing
    ''' surface. Both are disposed before the size is returned.
    ''' </summary>
    Public Function GetTextSize(f As System.Drawing.Font) As Drawing.SizeF

        Dim bit As New Bitmap(100, 100, Drawing.Imaging.PixelFormat.Format24bppRgb)
        Dim g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bit)
        Dim size As SizeF = g.MeasureString(mContent, f)

        g.Dispose()
        bit.Dispose()

        Return size

    End Function


End Class
