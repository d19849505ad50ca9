Imports System.Drawing.Drawing2D

''' <summary>
''' A square sprite button (size x size): the sprite fitted in a dark frame, lit under the mouse,
''' greyed out when the state is 1 (off).
''' </summary>
Public Class BradatroButtonPartClass
    Inherits SubPartClass

    Public SpriteId As Integer
    ' 0 = usable, 1 = off (greyed).
    Public State As Integer
    ' 1 = plain frame, 2 = red frame (the attack look).
    Public Style As Integer

    Public Sub New(ByVal tspriteId As Integer, ByVal tstate As Integer, ByVal tdescript As String, ByVal parentBitmap As Bitmap,
                   ByVal x As Integer, ByVal y As Integer, Optional ByVal tstyle As Integer = 1, Optional ByVal tsize As Integer = 29)
        SpriteId = tspriteId
        State = tstate
        Style = tstyle
        Place(tdescript, tsize, tsize, parentBitmap, x, y)
    End Sub

    Protected Overrides Sub PaintOn(ByVal g As Graphics)
        ' Place made the button tsize x tsize, so the Height x Height square covers the whole
        ' button.
        DrawSpriteButton(g, SpriteId, New Rectangle(0, 0, Height, Height), State, Style, Hover)
    End Sub

    ''' <summary>
    ''' The click position and button are ignored: an off button returns 0 and any other state
    ''' returns 1.
    ''' </summary>
    Public Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        If State = 1 Then
            Return 0
        Else
            Return 1
        End If
    End Function

    ''' <summary>Draws a framed sprite button into r (shared with BradatroButtonFlexPartClass).</summary>
    Public Shared Sub DrawSpriteButton(ByVal g As Graphics, ByVal spriteId As Integer, ByVal r As Rectangle,
                                       ByVal state As Integer, ByVal style As Integer, ByVal hover As Boolean)
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.InterpolationMode = InterpolationMode.HighQualityBicubic
        Dim fill As Color = Color.FromArgb(220, 30, 30, 30)
        ' Hover brightens the fill only on a usable button, so an off button never reacts to the
        ' mouse.
        If hover And state = 0 Then fill = Color.FromArgb(230, 70, 70, 60)
        Using br As New SolidBrush(fill)
            g.FillRectangle(br, r.X, r.Y, r.Width - 1, r.Height - 1)
        End Using
        Dim sprite As Bitmap = BitmapStore.GetBitmap(spriteId, 0)
        ' Guards against a missing or zero-sized sprite before dividing by its dimensions below.
        If Not IsNothing(sprite) AndAlso sprite.Width > 0 AndAlso sprite.Height > 0 Then
            ' The sprite is scaled to fit r.Height - 4, keeping its aspect, and centred. A 29
            ' square and the 38 x 38 default sprite give inner 25, scale 25/38, a 25 x 25 image at
            ' offset 2.
            Dim inner As Integer = r.Height - 4
            Dim scale As Double = Math.Min(inner / sprite.Width, inner / sprite.Height)
            Dim sw As Integer = CInt(sprite.Width * scale)
            Dim sh As Integer = CInt(sprite.Height * scale)
            g.DrawImage(sprite, New Rectangle(r.X + (r.Height - sw) \ 2, r.Y + (r.Height - sh) \ 2, sw, sh))
        End If
        ' The dark veil goes over fill and sprite but before the frame, so an off button keeps a
        ' crisp edge.
        If state = 1 Then
            Using br As New SolidBrush(Color.FromArgb(150, 0, 0, 0))
                g.FillRectangle(br, r)
            End Using
        End If
        Dim edge As Color = Color.FromArgb(255, 110, 110, 100)
        If style = 2 Then edge = Color.FromArgb(255, 170, 50, 40)
        ' The frame lights up only under the mouse and only on a usable button.
        If hover And state = 0 Then edge = ControlPaint.Light(edge, 0.5F)
        Using p As New Pen(edge)
            g.DrawRectangle(p, r.X, r.Y, r.Width - 1, r.Height - 1)
        End Using
    End Sub
End Class
