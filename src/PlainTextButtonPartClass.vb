''' <summary>
''' A caption-only button: the text centred in its rectangle, in one colour, and in the hover
''' colour under the mouse. The parent draws any box behind it.
''' </summary>
Public Class PlainTextButtonPartClass
    Inherits SubPartClass

    Public Text As String
    Public TextColor As Color
    Public HoverColor As Color
    Private ButFont As Font

    Public Sub New(ByVal trect As Rectangle, ByVal ttext As String, ByVal tcolor As Color, ByVal thoverColor As Color,
                   ByVal tdescript As String, ByVal parentBitmap As Bitmap, ByVal x As Integer, ByVal y As Integer)
        Width = trect.Width
        Height = trect.Height
        Text = ttext
        TextColor = tcolor
        HoverColor = thoverColor
        Descript = tdescript
        ButFont = DefaultFont(11, True)
        TakeBackground(parentBitmap, x, y)
    End Sub

    Public Overrides Function Paint() As Bitmap
        Dim bmp As Bitmap = NewCanvas()
        Using g As Graphics = Graphics.FromImage(bmp)
            g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
            DrawCentred(g, Text, ButFont, If(Hover, HoverColor, TextColor), New RectangleF(0, 0, Width, Height))
        End Using
        Return bmp
    End Function

    Public Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        Return 1
    End Function

    Public Overrides Sub Dispose()
        ButFont.Dispose()
        MyBase.Dispose()
    End Sub
End Class
