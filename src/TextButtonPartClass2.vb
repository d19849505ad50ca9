Imports System.Drawing.Drawing2D

''' <summary>
''' A flat text button of the bottom bar. Style 1 is a tab (the active tab is drawn lit),
''' style 2 a toggle button (selected = lit). Inactive buttons are greyed out.
''' </summary>
Public Class TextButtonPartClass2
    Inherits SubPartClass

    Public Style As Integer
    Public Text As String
    Public Inactive As Boolean
    Public Selected As Boolean

    Public Sub New(ByVal tstyle As Integer, ByVal ttext As String, ByVal twidth As Integer, ByVal tdescript As String,
                   ByVal parentBitmap As Bitmap, ByVal x As Integer, ByVal y As Integer, ByVal tinactive As Boolean,
                   ByVal tselected As Boolean, ByVal theight As Integer, Optional ByVal fontSize As Integer = 13,
                   Optional ByVal tfont As Font = Nothing)
        Style = tstyle
        Text = ttext
        Inactive = tinactive
        Selected = tselected
        ' Style 1 (tabs) gets a bold default font and other styles a regular one. A font passed in
        ' is used unchanged.
        SetFont(tfont, fontSize, Style = 1)
        Place(tdescript, twidth, theight, parentBitmap, x, y)
    End Sub

    Protected Overrides Sub PaintOn(ByVal g As Graphics)
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
        ' The base fill is dark, turns warm when Selected, and is lightened 30% under the mouse.
        ' Inactive overrides all of these with a darker translucent fill. An inactive selected
        ' button therefore loses its lit fill but keeps the selected frame colour.
        Dim fill As Color = Color.FromArgb(200, 35, 35, 35)
        If Selected Then fill = Color.FromArgb(230, 90, 80, 55)
        If Hover And Not Inactive Then fill = ControlPaint.Light(fill, 0.3F)
        If Inactive Then fill = Color.FromArgb(160, 20, 20, 20)
        ' The rectangle is inset one pixel on each side, covering 1..Width-2. This leaves a
        ' one-pixel rim of background around the frame.
        Dim r As New Rectangle(1, 1, Width - 3, Height - 3)
        Using br As New SolidBrush(fill)
            g.FillRectangle(br, r)
        End Using
        Dim edge As Color
        If Selected Then
            edge = Color.FromArgb(255, 220, 200, 140)
        Else
            edge = Color.FromArgb(255, 90, 90, 90)
        End If
        Using p As New Pen(edge)
            g.DrawRectangle(p, r)
        End Using
        ' Text colour follows the same order: Inactive's DimGray wins over Selected's white.
        Dim col As Color = Color.LightGray
        If Selected Then col = Color.White
        If Inactive Then col = Color.DimGray
        DrawCentred(g, Text, ButFont, col, New RectangleF(0, 0, Width, Height))
    End Sub

    ''' <summary>
    ''' Click returns 0 when inactive and 1 otherwise, ignoring the point and button.
    ''' </summary>
    Public Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        If Inactive Then
            Return 0
        Else
            Return 1
        End If
    End Function
End Class
