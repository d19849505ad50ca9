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
        ' Sets ButFont, the font PaintOn uses for the caption; Place comes after, so the font is
        ' in place before the button is laid out.
        SetFont(Nothing, 11)
        Place(tdescript, twidth, theight, parentBitmap, x, y)
    End Sub

    Protected Overrides Sub PaintOn(ByVal g As Graphics)
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
        ' The caption panel is drawn only when the button is wider than tall; a square button
        ' shows just the sprite. With Width 120 and Height 29, the caption rectangle runs from x
        ' 29 and is 91 wide.
        If Width > Height Then
            ' The caption area shares the button's frame.
            Dim alpha As Integer
            If Hover And State = 0 Then
                alpha = 230
            Else
                alpha = 200
            End If
            Using br As New SolidBrush(Color.FromArgb(alpha, 30, 30, 30))
                g.FillRectangle(br, Height, 0, Width - Height - 1, Height - 1)
            End Using
            Dim edge As Color
            If Style = 2 Then
                edge = Color.FromArgb(255, 170, 50, 40)
            Else
                edge = Color.FromArgb(255, 110, 110, 100)
            End If
            ' The outer frame is drawn before the sprite square, so DrawSpriteButton's own frame
            ' overlays its left part.
            Using p As New Pen(edge)
                g.DrawRectangle(p, 0, 0, Width - 1, Height - 1)
            End Using
            Dim col As Color
            If State = 1 Then
                col = Color.DimGray
            ElseIf Hover Then
                col = Color.White
            Else
                col = Color.LightGray
            End If
            DrawCentred(g, Text, ButFont, col, New RectangleF(Height, 0, Width - Height, Height))
        End If
        BradatroButtonPartClass.DrawSpriteButton(g, SpriteId, New Rectangle(0, 0, Height, Height), State, Style, Hover)
    End Sub

    ''' <summary>
    ''' The click position and button are ignored: an off button (State 1) returns 0, any other
    ''' state 1.
    ''' </summary>
    Public Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        If State = 1 Then
            Return 0
        Else
            Return 1
        End If
    End Function
End Class
