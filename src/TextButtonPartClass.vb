Imports System.Drawing.Drawing2D

''' <summary>
''' A rectangular text button (optionally with a second caption line), drawn over the parent's
''' background; greyed out when inactive, lighter under the mouse.
''' </summary>
Public Class TextButtonPartClass
    Inherits SubPartClass

    ''' <summary>
    ''' Text is drawn as given; there is no check for Nothing or empty.
    ''' </summary>
    Public Text As String
    Public Text2 As String
    Public Inactive As Boolean
    ' True for the buttons the window wants to stand out (the attack buttons).
    Public Marked As Boolean
    Private ButFont2 As Font
    Private Framed As Boolean
    Private Shaded As Boolean

    ' The last five arguments (a flag and four numbers) are passed as False, 0, 0, 0, 0 by every
    ' caller and change nothing here.
    Public Sub New(ByVal ttext As String, ByVal twidth As Integer, ByVal tdescript As String, ByVal parentBitmap As Bitmap,
                   ByVal x As Integer, ByVal y As Integer, Optional ByVal tinactive As Boolean = False,
                   Optional ByVal tmarked As Boolean = False, Optional ByVal theight As Integer = 20,
                   Optional ByVal fontSize As Integer = 13, Optional ByVal tfont As Font = Nothing,
                   Optional ByVal frame As Boolean = True, Optional ByVal shade As Boolean = True,
                   Optional ByVal ttext2 As String = "", Optional ByVal tfont2 As Font = Nothing,
                   Optional ByVal unused1 As Boolean = False, Optional ByVal unused2 As Integer = 0,
                   Optional ByVal unused3 As Integer = 0, Optional ByVal unused4 As Integer = 0, Optional ByVal unused5 As Integer = 0)
        ' Text2 is stored as "" when none is given, and PaintOn uses the two-line layout only when
        ' Text2 is not empty.
        Text = ttext
        If IsNothing(ttext2) Then
            Text2 = ""
        Else
            Text2 = ttext2
        End If
        Inactive = tinactive
        Marked = tmarked
        Framed = frame
        Shaded = shade
        ' With the default bold = True, a Nothing tfont gives a bold DefaultFont of fontSize
        ' pixels that the base Dispose releases. A font passed in is only borrowed.
        SetFont(tfont, fontSize)
        ' Without a second font the second line reuses ButFont, so ButFont2 never holds a font of
        ' its own and needs no disposing.
        If IsNothing(tfont2) Then
            ButFont2 = ButFont
        Else
            ButFont2 = tfont2
        End If
        ' Place must come last, because it sets Width and Height, and TakeBackground copies
        ' nothing while either is below 1.
        Place(tdescript, twidth, theight, parentBitmap, x, y)
    End Sub

    Protected Overrides Sub PaintOn(ByVal g As Graphics)
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
        ' Colours are chosen in order. A dark gradient is the base, red-brown replaces it when
        ' Marked, and it is lightened 40% under the mouse. Inactive then overrides all of these
        ' with flat grey, and Shaded = False flattens the gradient to the top colour.
        Dim top As Color = Color.FromArgb(230, 70, 70, 70)
        Dim bottom As Color = Color.FromArgb(230, 25, 25, 25)
        If Marked Then
            top = Color.FromArgb(230, 120, 40, 30)
            bottom = Color.FromArgb(230, 60, 15, 10)
        End If
        If Hover And Not Inactive Then
            top = ControlPaint.Light(top, 0.4F)
            bottom = ControlPaint.Light(bottom, 0.4F)
        End If
        If Inactive Then
            top = Color.FromArgb(200, 50, 50, 50)
            bottom = top
        End If
        If Not Shaded Then bottom = top
        ' r is one pixel narrower and shorter than the part, so the frame drawn around r stays
        ' inside the bitmap.
        Dim r As New Rectangle(0, 0, Width - 1, Height - 1)
        Using br As New LinearGradientBrush(New Rectangle(0, 0, Width, Height + 1), top, bottom, LinearGradientMode.Vertical)
            g.FillRectangle(br, r)
        End Using
        If Framed Then
            Dim edge As Color
            If Inactive Then
                edge = Color.DimGray
            Else
                edge = Color.FromArgb(255, 170, 160, 130)
            End If
            Using p As New Pen(edge)
                g.DrawRectangle(p, r)
            End Using
        End If
        Dim col As Color
        If Inactive Then
            col = Color.Gray
        Else
            col = Color.White
        End If
        If Text2 = "" Then
            DrawCentred(g, Text, ButFont, col, New RectangleF(0, 0, Width, Height))
        Else
            ' A second line gives each caption a band Height/2 + 4 high, and the bands overlap
            ' around the middle. For the default height 20 the first band spans 0..14 and the
            ' second 6..20.
            DrawCentred(g, Text, ButFont, col, New RectangleF(0, 0, Width, Height / 2 + 4))
            DrawCentred(g, Text2, ButFont2, col, New RectangleF(0, Height / 2 - 4, Width, Height / 2 + 4))
        End If
    End Sub

    ''' <summary>
    ''' Click returns 0 when inactive and 1 otherwise, whatever the point or mouse button.
    ''' </summary>
    Public Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        If Inactive Then
            Return 0
        Else
            Return 1
        End If
    End Function
End Class
