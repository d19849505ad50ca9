Imports System.Drawing.Drawing2D

''' <summary>
''' A round button: a disc in the fill colour with a ring in the second colour, and one cell
''' (SpriteRect) of a sprite sheet centred on it. The ring lights up under the mouse.
''' </summary>
Public Class CircleButtonPartClass
    Inherits SubPartClass

    Public SpriteId As Integer
    Public SpriteRect As Rectangle
    Public FillColor As Color
    Public RingColor As Color
    ' The subformation type and people the move-mode logo belongs to (-1 for the other buttons).
    Public SFType As Integer
    Public People As Integer

    Public Sub New(ByVal tspriteId As Integer, ByVal tspriteRect As Rectangle, ByVal tbuttonRect As Rectangle,
                   ByVal tfillColor As Color, ByVal tringColor As Color, ByVal tdescript As String,
                   ByVal parentBitmap As Bitmap, ByVal x As Integer, ByVal y As Integer,
                   Optional ByVal tsfType As Integer = -1, Optional ByVal tpeople As Integer = -1)
        SpriteId = tspriteId
        SpriteRect = tspriteRect
        FillColor = tfillColor
        RingColor = tringColor
        SFType = tsfType
        People = tpeople
        Place(tdescript, tbuttonRect.Width, tbuttonRect.Height, parentBitmap, x, y)
    End Sub

    Protected Overrides Sub PaintOn(ByVal g As Graphics)
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.InterpolationMode = InterpolationMode.HighQualityBicubic
        Using br As New SolidBrush(FillColor)
            g.FillEllipse(br, 1, 1, Width - 3, Height - 3)
        End Using
        Dim ring As Color
        If Hover Then
            ring = ControlPaint.Light(RingColor, 0.8F)
        Else
            ring = RingColor
        End If
        Using p As New Pen(ring, 2)
            g.DrawEllipse(p, 1, 1, Width - 3, Height - 3)
        End Using
        Dim sprite As Bitmap = BitmapStore.GetBitmap(SpriteId, 0)
        If Not IsNothing(sprite) AndAlso SpriteRect.Width > 0 AndAlso SpriteRect.Height > 0 Then
            ' The cell is shrunk when it would not fit inside the disc.
            Dim inner As Double = Math.Max(1, Math.Min(Width, Height) * 0.72)
            Dim scale As Double = Math.Min(1.0, Math.Min(inner / SpriteRect.Width, inner / SpriteRect.Height))
            Dim sw As Integer = CInt(SpriteRect.Width * scale)
            Dim sh As Integer = CInt(SpriteRect.Height * scale)
            g.DrawImage(sprite, New Rectangle((Width - sw) \ 2, (Height - sh) \ 2, sw, sh), SpriteRect, GraphicsUnit.Pixel)
        End If
    End Sub

    Public Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        Return 1
    End Function
End Class
