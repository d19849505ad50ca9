Imports System.Drawing.Drawing2D

''' <summary>
''' A button that is just a sprite scaled to w x h. Under the mouse it shows the hover sprite
''' (when one is given, else a lit copy); disabled it is darkened.
''' </summary>
Public Class ImageButtonPartClass
    Inherits SubPartClass

    Public SpriteId As Integer
    Public HoverSpriteId As Integer
    Public Disabled As Boolean

    Public Sub New(ByVal tspriteId As Integer, ByVal tdescript As String, ByVal twidth As Integer, ByVal theight As Integer,
                   Optional ByVal thoverSpriteId As Integer = -1, Optional ByVal tdisabled As Boolean = False)
        SpriteId = tspriteId
        Place(tdescript, twidth, theight, Nothing, 0, 0)
        HoverSpriteId = thoverSpriteId
        Disabled = tdisabled
    End Sub

    Protected Overrides Sub PaintOn(ByVal g As Graphics)
        g.InterpolationMode = InterpolationMode.HighQualityBicubic
        Dim id As Integer = SpriteId
        If Hover And Not Disabled And HoverSpriteId > -1 Then id = HoverSpriteId
        Dim sprite As Bitmap = BitmapStore.GetBitmap(id, 0)
        If Not IsNothing(sprite) Then g.DrawImage(sprite, New Rectangle(0, 0, Width, Height))
        If Hover And Not Disabled And HoverSpriteId = -1 Then
            Using br As New SolidBrush(Color.FromArgb(50, 255, 255, 255))
                g.FillRectangle(br, 0, 0, Width, Height)
            End Using
        End If
        If Disabled Then
            Using br As New SolidBrush(Color.FromArgb(140, 0, 0, 0))
                g.FillRectangle(br, 0, 0, Width, Height)
            End Using
        End If
    End Sub

    Public Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        If Disabled Then
            Return 0
        Else
            Return 1
        End If
    End Function
End Class
