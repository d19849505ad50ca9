''' <summary>
''' A caption-only button: the text centred in its rectangle, in one colour, and in the hover
''' colour under the mouse. The parent draws any box behind it.
''' </summary>
Public Class PlainTextButtonPartClass
    Inherits SubPartClass

    Public Text As String
    Public TextColor As Color
    Public HoverColor As Color

    Public Sub New(ByVal trect As Rectangle, ByVal ttext As String, ByVal tcolor As Color, ByVal thoverColor As Color,
                   ByVal tdescript As String, ByVal parentBitmap As Bitmap, ByVal x As Integer, ByVal y As Integer)
        Text = ttext
        TextColor = tcolor
        HoverColor = thoverColor
        SetFont(Nothing, 11)
        Place(tdescript, trect.Width, trect.Height, parentBitmap, x, y)
    End Sub

    Protected Overrides Sub PaintOn(ByVal g As Graphics)
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
        Dim col As Color
        If Hover Then
            col = HoverColor
        Else
            col = TextColor
        End If
        DrawCentred(g, Text, ButFont, col, New RectangleF(0, 0, Width, Height))
    End Sub

    Public Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        Return 1
    End Function
End Class
