Imports System.Drawing.Drawing2D

''' <summary>
''' An area laid out from [element] markup. Each element:
''' [element][type]text|button[/type][pos]x,y,w,h[,1][/pos][fontname]file.ttf[/fontname]
''' [fontsize]px[/fontsize][lineheight]px[/lineheight][color]r,g,b,a[/color][text]...[/text]
''' [event]id[/event][/element]. Text is word-wrapped to the element's width, one line per
''' lineheight; a "button" is a framed box with its text centred. A click on an element with an
''' event returns that id; a click on an element whose text is taller than its box (pos flag 1)
''' pages it up (upper half) or down (lower half). Text without any [element] is shown as one
''' text element over the whole area.
''' </summary>
Public Class DynamicArea
    Inherits SubPartClass

    Public game As GameClass
    Public Markup As String
    ''' <summary>
    ''' Highest used index of the parallel Element arrays (-1 = no elements); AddElement grows them
    ''' all together, so index i in each describes the same element.
    ''' </summary>
    Public ElementCounter As Integer = -1
    Public ElementType() As String
    Public ElementRect() As Rectangle
    Public ElementScroll() As Boolean
    Public ElementFontName() As String
    Public ElementFontSize() As Integer
    Public ElementLineHeight() As Integer
    Public ElementColor() As Color
    Public ElementText() As String
    Public ElementEvent() As Integer
    Public ElementTopLine() As Integer

    ' The three flags at the end (False, False, True) change nothing here.
    Public Sub New(ByVal tgame As GameClass, ByVal twidth As Integer, ByVal theight As Integer, ByVal tmarkup As String,
                   ByVal parentBitmap As Bitmap, ByVal x As Integer, ByVal y As Integer,
                   Optional ByVal unused1 As Boolean = False, Optional ByVal unused2 As Boolean = False,
                   Optional ByVal unused3 As Boolean = False)
        game = tgame
        Width = twidth
        Height = theight
        If IsNothing(tmarkup) Then
            Markup = ""
        Else
            Markup = tmarkup
        End If
        ' Width and Height are set first because Parse sizes the fallback element and any element
        ' with a short pos from them.
        Parse()
        TakeBackground(parentBitmap, x, y)
    End Sub

    ''' <summary>The text between [tag] and [/tag] in s ("" when absent).</summary>
    Private Shared Function GetTag(ByVal s As String, ByVal tag As String) As String
        ' Matching ignores case and finds the first occurrence; without a closing tag the value
        ' runs to the end of s, so "[text]abc" gives "abc".
        Dim a As Integer = s.IndexOf("[" & tag & "]", StringComparison.OrdinalIgnoreCase)
        If a < 0 Then Return ""
        a += tag.Length + 2
        Dim b As Integer = s.IndexOf("[/" & tag & "]", a, StringComparison.OrdinalIgnoreCase)
        If b < 0 Then b = s.Length
        Return s.Substring(a, b - a)
    End Function

    ''' <summary>
    ''' Each [element]...[/element] body goes to AddElement in markup order, so element indices,
    ''' drawing order and click priority all follow that order.
    ''' </summary>
    Private Sub Parse()
        Dim pos As Integer = 0
        Do
            Dim a As Integer = Markup.IndexOf("[element]", pos, StringComparison.OrdinalIgnoreCase)
            If a < 0 Then Exit Do
            Dim b As Integer = Markup.IndexOf("[/element]", a, StringComparison.OrdinalIgnoreCase)
            If b < 0 Then b = Markup.Length
            AddElement(Markup.Substring(a + 9, b - a - 9))
            ' 9 and 10 are the lengths of the two tags; with no closing tag b is the end of
            ' Markup, so pos reaches Length and the next search ends the loop.
            pos = Math.Min(Markup.Length, b + 10)
        Loop
        ' In a 200 by 100 area the fallback is a paging text box at 4,4 of 192 by 92.
        If ElementCounter = -1 And Markup.Trim() <> "" Then
            AddElement("[type]text[/type][pos]4,4," & (Width - 8) & "," & (Height - 8) & ",1[/pos][text]" & Markup & "[/text]")
        End If
    End Sub

    Private Sub AddElement(ByVal s As String)
        ' ReDim Preserve keeps earlier elements and creates the arrays on the first call.
        ElementCounter += 1
        ReDim Preserve ElementType(ElementCounter)
        ReDim Preserve ElementRect(ElementCounter)
        ReDim Preserve ElementScroll(ElementCounter)
        ReDim Preserve ElementFontName(ElementCounter)
        ReDim Preserve ElementFontSize(ElementCounter)
        ReDim Preserve ElementLineHeight(ElementCounter)
        ReDim Preserve ElementColor(ElementCounter)
        ReDim Preserve ElementText(ElementCounter)
        ReDim Preserve ElementEvent(ElementCounter)
        ReDim Preserve ElementTopLine(ElementCounter)
        Dim i As Integer = ElementCounter
        ElementType(i) = LCase(Trim(GetTag(s, "type")))
        ' Paint draws every type other than "button" as text, but Click pages only the type
        ' "text".
        If ElementType(i) = "" Then ElementType(i) = "text"
        ' Numbers are read with Val, so stray characters such as "255]" still give 255.
        Dim p() As String = GetTag(s, "pos").Split(","c)
        Dim n(4) As Integer
        For k As Integer = 0 To Math.Min(4, p.Length - 1)
            n(k) = CInt(Val(p(k)))
        Next
        ' Short pos values stretch the box to the area's right and bottom edges: "10,20" in 200 by
        ' 100 gives 190 by 80, and an empty pos gives the whole area.
        If p.Length < 4 Then
            n(2) = Width - n(0)
            n(3) = Height - n(1)
        End If
        ElementRect(i) = New Rectangle(n(0), n(1), Math.Max(1, n(2)), Math.Max(1, n(3)))
        ElementScroll(i) = n(4) = 1
        ElementFontName(i) = GetTag(s, "fontname")
        ElementFontSize(i) = CInt(Val(GetTag(s, "fontsize")))
        ' Missing or tiny sizes (under 6) become 12, so the default line height is 14.
        If ElementFontSize(i) < 6 Then ElementFontSize(i) = 12
        ElementLineHeight(i) = CInt(Val(GetTag(s, "lineheight")))
        If ElementLineHeight(i) < 1 Then ElementLineHeight(i) = ElementFontSize(i) + 2
        ElementColor(i) = Color.White
        Dim c() As String = GetTag(s, "color").Split(","c)
        ' Fewer than three parts keep white; alpha defaults to 255 and each part is clamped, so
        ' "300,-5,128" gives alpha 255, red 255, green 0, blue 128.
        If c.Length >= 3 Then
            Dim alpha As Integer = 255
            If c.Length >= 4 Then alpha = CInt(Val(c(3)))
            ElementColor(i) = Color.FromArgb(Clamp255(alpha), Clamp255(CInt(Val(c(0)))), Clamp255(CInt(Val(c(1)))), Clamp255(CInt(Val(c(2)))))
        End If
        ElementText(i) = GetTag(s, "text")
        Dim ev As String = GetTag(s, "event")
        ' Click only returns ids above -1, so a blank or negative event means none.
        If ev.Trim() = "" Then
            ElementEvent(i) = -1
        Else
            ElementEvent(i) = CInt(Val(ev))
        End If
        ElementTopLine(i) = 0
    End Sub

    Private Shared Function Clamp255(ByVal v As Integer) As Integer
        Return Math.Max(0, Math.Min(255, v))
    End Function

    Private Function MakeFont(ByVal i As Integer) As Font
        ' The font file is not loaded: its name, matched by substring ignoring case, only picks a
        ' generic family, so "mymono.ttf" gives monospace, "oldserif.ttf" serif and "sans-serif"
        ' sans.
        Dim name As String = LCase(ElementFontName(i))
        Dim family As FontFamily = FontFamily.GenericSansSerif
        If name.Contains("courier") Or name.Contains("mono") Or name.Contains("console") Then
            family = FontFamily.GenericMonospace
        ElseIf name.Contains("times") Or (name.Contains("serif") And Not name.Contains("sans")) Then
            family = FontFamily.GenericSerif
        End If
        Dim style As FontStyle
        If ElementType(i) = "button" Then
            style = FontStyle.Bold
        Else
            style = FontStyle.Regular
        End If
        ' Sizes are in pixels to match lineheight; callers dispose the returned Font, as Paint and
        ' Click do with Using.
        Return New Font(family, ElementFontSize(i), style, GraphicsUnit.Pixel)
    End Function

    ''' <summary>
    ''' Paint and Click share this wrap with the same font, so Click pages by the same line count
    ''' Paint draws.
    ''' </summary>
    Private Function ElementLines(ByVal g As Graphics, ByVal i As Integer, ByVal f As Font) As String()
        Return WrapText(g, ElementText(i), f, ElementRect(i).Width)
    End Function

    Public Overrides Function Paint() As Bitmap
        Dim bmp As Bitmap = NewCanvas()
        Using g As Graphics = Graphics.FromImage(bmp)
            g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
            g.SmoothingMode = SmoothingMode.AntiAlias
            For i As Integer = 0 To ElementCounter
                Dim r As Rectangle = ElementRect(i)
                Using f As Font = MakeFont(i), br As New SolidBrush(ElementColor(i))
                    If ElementType(i) = "button" Then
                        Using fill As New SolidBrush(Color.FromArgb(210, 40, 40, 40)), p As New Pen(Color.FromArgb(255, 170, 160, 130))
                            g.FillRectangle(fill, r)
                            g.DrawRectangle(p, r.X, r.Y, r.Width - 1, r.Height - 1)
                        End Using
                        DrawCentred(g, ElementText(i).Replace(vbCrLf, " "), f, ElementColor(i), New RectangleF(r.X, r.Y, r.Width, r.Height))
                    Else
                        Dim lines() As String = ElementLines(g, i, f)
                        ' Whole lines that fit, at least 1: 92 pixels with lineheight 14 shows 6.
                        Dim shown As Integer = Math.Max(1, r.Height \ ElementLineHeight(i))
                        ' The clip keeps long words and partial lines inside the box.
                        g.SetClip(r)
                        For k As Integer = 0 To shown - 1
                            Dim li As Integer = ElementTopLine(i) + k
                            If li > lines.Length - 1 Then Exit For
                            g.DrawString(lines(li), f, br, r.X, r.Y + k * ElementLineHeight(i))
                        Next
                        g.ResetClip()
                        If lines.Length > shown Then
                            ' A thin bar at the right edge shows where the visible lines are.
                            Dim thumbH As Integer = Math.Max(6, r.Height * shown \ lines.Length)
                            Dim thumbY As Integer = r.Y + (r.Height - thumbH) * ElementTopLine(i) \ Math.Max(1, lines.Length - shown)
                            Using tb As New SolidBrush(Color.FromArgb(160, ElementColor(i)))
                                g.FillRectangle(tb, r.Right - 4, thumbY, 4, thumbH)
                            End Using
                        End If
                    End If
                End Using
            Next
        End Using
        Return bmp
    End Function

    Public Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        ' The last element drawn is the top one, so it is asked first.
        For i As Integer = ElementCounter To 0 Step -1
            Dim r As Rectangle = ElementRect(i)
            ' The topmost element under the point takes the click even with no event, so elements
            ' beneath never get it.
            If r.Contains(x, y) Then
                If ElementEvent(i) > -1 Then Return ElementEvent(i)
                If ElementScroll(i) And ElementType(i) = "text" Then
                    ' A 1 by 1 bitmap only supplies a Graphics for measuring the wrap.
                    Using tmp As New Bitmap(1, 1), g As Graphics = Graphics.FromImage(tmp), f As Font = MakeFont(i)
                        Dim count As Integer = ElementLines(g, i, f).Length
                        Dim shown As Integer = Math.Max(1, r.Height \ ElementLineHeight(i))
                        If count > shown Then
                            ' Upper half pages up, lower half down, by shown-1 lines so one line
                            ' stays in view: 20 lines with 6 shown go from 0 to 5, 10, 14 (capped
                            ' at count-shown) and back to 9, 4, 0.
                            If y < r.Y + r.Height \ 2 Then
                                ElementTopLine(i) = Math.Max(0, ElementTopLine(i) - (shown - 1))
                            Else
                                ElementTopLine(i) = Math.Min(count - shown, ElementTopLine(i) + Math.Max(1, shown - 1))
                            End If
                        End If
                    End Using
                End If
                ' Paging only changes ElementTopLine; the new page appears on the next Paint.
                Return -1
            End If
        Next
        Return -1
    End Function
End Class
