''' <summary>
''' A sprite button with a caption: the sprite in a height x height square at the left and, when
''' the button is wider than that, the caption beside it. State 1 = off (greyed).
''' </summary>
Public Class BradatroButtonFlexPartClass
    Inherits SubPartClass

    Public SpriteId As Integer
    Public Text As String
    Public State As Integer
    Public Style As Integer

    Public Sub New(ByVal tspriteId As Integer, ByVal ttext As String, ByVal tstate As Integer, ByVal tdescript As String,
                   ByVal parentBitmap As Bitmap, ByVal x As Integer, ByVal y As Integer, ByVal tstyle As Integer,
                   ByVal twidth As Integer, ByVal theight As Integer)
        SpriteId = tspriteId
        Text = ttext
        State = tstate
        Style = tstyle
        SetFont(Nothing, 11)
        Place(tdescript, twidth, theight, parentBitmap, x, y)
    End Sub

    Protected Overrides Sub PaintOn(ByVal g As Graphics)
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
        If Width > Height Then
            ' The caption area shares the button's frame.
            Using br As New SolidBrush(Color.FromArgb(If(Hover And State = 0, 230, 200), 30, 30, 30))
                g.FillRectangle(br, Height, 0, Width - Height - 1, Height - 1)
            End Using
            Using p As New Pen(If(Style = 2, Color.FromArgb(255, 170, 50, 40), Color.FromArgb(255, 110, 110, 100)))
                g.DrawRectangle(p, 0, 0, Width - 1, Height - 1)
            End Using
            Dim col As Color = If(State = 1, Color.DimGray, If(Hover, Color.White, Color.LightGray))
            DrawCentred(g, Text, ButFont, col, New RectangleF(Height, 0, Width - Height, Height))
        End If
        BradatroButtonPartClass.DrawSpriteButton(g, SpriteId, New Rectangle(0, 0, Height, Height), State, Style, Hover)
    End Sub

    Public Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        Return If(State = 1, 0, 1)
    End Function
End Class
