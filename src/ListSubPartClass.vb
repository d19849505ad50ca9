''' <summary>
''' Shows a ListClass as rows: an optional icon, the name and (with columns on) the four text
''' columns in the right-hand colWidth pixels. Keeps a scroll position (TopItem) and a selected row;
''' a click on a row selects it and returns its ListValue (the row id), a click on the scroll
''' bar pages up or down and returns -1.
''' </summary>
Public Class ListSubPartClass
    Inherits SubPartClass

    ''' <summary>
    ''' This is never Nothing after the constructor, which puts an empty ListClass in its place.
    ''' </summary>
    Public ListObj As ListClass
    Public Rows As Integer
    Public RowHeight As Integer
    ''' <summary>
    ''' This is the list index drawn on the first row; ClampTop keeps it between 0 and ListCounter +
    ''' 1 - Rows.
    ''' </summary>
    Public TopItem As Integer
    ''' <summary>
    ''' This is a list index, not a ListValue, and -1 means no selection; it is only painted as
    ''' selected while HighLight is set.
    ''' </summary>
    Public SelectedItem As Integer
    Public HighLight As Boolean
    Public ShowColumns As Boolean
    Public ColWidth As Integer
    Public game As GameClass
    ''' <summary>
    ''' This is the list index under the mouse, set by MouseMove, or -1 when the mouse is off the
    ''' rows.
    ''' </summary>
    Private HoverRow As Integer = -1
    Private ListFont As Font
    ''' <summary>
    ''' This is set only when the constructor made the font itself, so Dispose never disposes a font
    ''' the caller passed in.
    ''' </summary>
    Private OwnFont As Boolean
    Private Const ScrollWidth As Integer = 12

    ' Arguments 6 to 8 (False, "", False) and 13 and 17 (False, True) are the same at every
    ' caller and change nothing here.
    Public Sub New(ByVal tlist As ListClass, ByVal trows As Integer, ByVal twidth As Integer, ByVal tselected As Integer,
                   ByVal tgame As GameClass, ByVal unused1 As Boolean, ByVal unused2 As String, ByVal unused3 As Boolean,
                   ByVal thighlight As Boolean, Optional ByVal ttop As Integer = 0, Optional ByVal tcolumns As Boolean = True,
                   Optional ByVal tcolWidth As Integer = 0, Optional ByVal unused4 As Boolean = False,
                   Optional ByVal parentBitmap As Bitmap = Nothing, Optional ByVal x As Integer = 0, Optional ByVal y As Integer = 0,
                   Optional ByVal unused5 As Boolean = True, Optional ByVal tfont As Font = Nothing, Optional ByVal trowHeight As Integer = 16)
        If IsNothing(tlist) Then
            ListObj = New ListClass
        Else
            ListObj = tlist
        End If
        ' At least one row keeps Height above zero and the paging step in Click at least 1.
        Rows = Math.Max(1, trows)
        Width = twidth
        RowHeight = Math.Max(8, trowHeight)
        Height = Rows * RowHeight
        SelectedItem = tselected
        game = tgame
        HighLight = thighlight
        ShowColumns = tcolumns
        ColWidth = tcolWidth
        If IsNothing(tfont) Then
            ' The font size is the smaller of 12 and RowHeight - 4: a row height of 16 gives 12,
            ' and 14 gives 10.
            ListFont = DefaultFont(Math.Min(12, RowHeight - 4))
            OwnFont = True
        Else
            ListFont = tfont
        End If
        TopItem = ttop
        ' The selected row is scrolled into view.
        If SelectedItem > -1 And ttop = 0 And SelectedItem > Rows - 1 Then TopItem = SelectedItem - Rows + 1
        ' Example: with 10 rows and row 14 selected, TopItem becomes 14 - 10 + 1 = 5, so rows 5 to
        ' 14 show.
        ClampTop()
        TakeBackground(parentBitmap, x, y)
    End Sub

    Private Function NeedsScroll() As Boolean
        ' Example: 10 items (ListCounter 9) in 10 rows need no bar, but 11 items do.
        Return ListObj.ListCounter + 1 > Rows
    End Function

    Private Sub ClampTop()
        ' The bound puts the last item on the bottom row (25 items in 10 rows give at most 15).
        ' With fewer items than rows it goes negative, so the next line sets it to 0.
        TopItem = Math.Min(TopItem, ListObj.ListCounter + 1 - Rows)
        If TopItem < 0 Then TopItem = 0
    End Sub

    Public Overrides Function Paint() As Bitmap
        Dim bmp As Bitmap = NewCanvas()
        Dim listW As Integer = Width
        ' The scroll bar takes its 12 pixels from the row width.
        If NeedsScroll() Then listW -= ScrollWidth
        ' Only the columns some row fills get a share of the column area.
        Dim cols As Integer = 0
        For i As Integer = 0 To ListObj.ListCounter
            If ListObj.ListData(i) & "" <> "" Then cols = Math.Max(cols, 1)
            If ListObj.ListData2(i) & "" <> "" Then cols = Math.Max(cols, 2)
            If ListObj.ListData3(i) & "" <> "" Then cols = Math.Max(cols, 3)
            If ListObj.ListData4(i) & "" <> "" Then cols = Math.Max(cols, 4)
        Next
        Dim colArea As Integer
        If ShowColumns And cols > 0 Then
            ' Taking the smaller of ColWidth and listW - 20 leaves at least 20 pixels for the
            ' name, and a ColWidth of 0 draws no columns.
            colArea = Math.Min(ColWidth, listW - 20)
        Else
            colArea = 0
        End If
        Dim nameW As Integer = listW - colArea
        Using g As Graphics = Graphics.FromImage(bmp)
            g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
            g.InterpolationMode = Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
            Using sf As New StringFormat(StringFormatFlags.NoWrap), textBr As New SolidBrush(Color.White), dimBr As New SolidBrush(Color.LightGray)
                sf.LineAlignment = StringAlignment.Center
                sf.Trimming = StringTrimming.EllipsisCharacter
                For r As Integer = 0 To Rows - 1
                    Dim i As Integer = TopItem + r
                    Dim ry As Integer = r * RowHeight
                    Dim shade As Color
                    ' Rows past the end of the list are still shaded, so the stripes fill the
                    ' whole height.
                    If r Mod 2 = 0 Then
                        shade = Color.FromArgb(90, 0, 0, 0)
                    Else
                        shade = Color.FromArgb(50, 0, 0, 0)
                    End If
                    If i <= ListObj.ListCounter Then
                        ' The selected shade wins over the hover shade on the same row.
                        If i = SelectedItem And HighLight Then
                            shade = Color.FromArgb(170, 120, 100, 50)
                        ElseIf i = HoverRow Then
                            shade = Color.FromArgb(110, 80, 80, 80)
                        End If
                    End If
                    Using br As New SolidBrush(shade)
                        g.FillRectangle(br, 0, ry, listW, RowHeight)
                    End Using
                    If i <= ListObj.ListCounter Then
                        Dim tx As Integer = 3
                        Dim icon As Bitmap = ListObj.ListBitmap(i)
                        If Not IsNothing(icon) Then
                            Dim ih As Integer = RowHeight - 2
                            ' The icon is scaled to RowHeight - 2 and keeps its aspect: a 32x16
                            ' icon in 16-pixel rows is drawn 28x14, and the name starts at 3 + 28
                            ' + 3 = 34.
                            Dim iw As Integer = CInt(icon.Width * ih / Math.Max(1, icon.Height))
                            g.DrawImage(icon, New Rectangle(tx, ry + 1, iw, ih))
                            tx += iw + 3
                        End If
                        g.DrawString(ListObj.ListName(i) & "", ListFont, textBr, New RectangleF(tx, ry, nameW - tx, RowHeight), sf)
                        If colArea > 0 Then
                            ' Example: a colArea of 200 with 3 columns gives 66 pixels each, and
                            ' the 2 pixels left over stay empty.
                            Dim cw As Integer = colArea \ cols
                            Dim values() As String = {ListObj.ListData(i), ListObj.ListData2(i), ListObj.ListData3(i), ListObj.ListData4(i)}
                            For c As Integer = 0 To cols - 1
                                g.DrawString(values(c) & "", ListFont, dimBr, New RectangleF(nameW + c * cw + 2, ry, cw - 2, RowHeight), sf)
                            Next
                        End If
                    End If
                Next
            End Using
            If NeedsScroll() Then
                ' Scroll bar: a track, a thumb for the visible part, and the two halves as page buttons.
                Using br As New SolidBrush(Color.FromArgb(160, 20, 20, 20))
                    g.FillRectangle(br, listW, 0, ScrollWidth, Height)
                End Using
                Dim total As Integer = ListObj.ListCounter + 1
                ' The thumb is sized by the share of rows shown: Height 160, 10 rows and 40 items
                ' give 40 pixels, never less than 8.
                Dim thumbH As Integer = Math.Max(8, Height * Rows \ total)
                ' Same example: TopItem 30 (the largest) gives (160 - 40) * 30 \ 30 = 120, so the
                ' thumb sits at the bottom.
                Dim thumbY As Integer = (Height - thumbH) * TopItem \ Math.Max(1, total - Rows)
                Using br As New SolidBrush(Color.FromArgb(220, 140, 130, 100))
                    g.FillRectangle(br, listW + 2, thumbY, ScrollWidth - 4, thumbH)
                End Using
            End If
        End Using
        Return bmp
    End Function

    Public Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        ' A click on the top half of the bar pages up, the bottom half pages down. Paging by Rows
        ' - 1 keeps one row in view from the page before.
        If NeedsScroll() And x >= Width - ScrollWidth Then
            If y < Height \ 2 Then
                TopItem -= Math.Max(1, Rows - 1)
            Else
                TopItem += Math.Max(1, Rows - 1)
            End If
            ClampTop()
            Return -1
        End If
        If y < 0 Then Return -1
        ' Integer division turns y into the row it falls on, counted from TopItem.
        Dim i As Integer = TopItem + y \ RowHeight
        If i < 0 Or i > ListObj.ListCounter Or y >= Height Then Return -1
        ' The index is stored, but the caller gets the row's ListValue.
        SelectedItem = i
        Return ListObj.ListValue(i)
    End Function

    Public Overrides Function MouseMove(ByVal x As Integer, ByVal y As Integer) As Boolean
        Dim row As Integer = -1
        Dim scrollW As Integer
        If NeedsScroll() Then
            scrollW = ScrollWidth
        Else
            scrollW = 0
        End If
        ' Hover counts only over the row area, not over the scroll bar.
        If x >= 0 And y >= 0 And y < Height And x < Width - scrollW Then
            row = TopItem + y \ RowHeight
            If row > ListObj.ListCounter Then row = -1
        End If
        MyBase.MouseMove(x, y)
        ' Returns True only when the row under the mouse has changed.
        If row <> HoverRow Then
            HoverRow = row
            Return True
        End If
        Return False
    End Function

    Public Overrides Sub Dispose()
        If OwnFont Then ListFont.Dispose()
        MyBase.Dispose()
    End Sub
End Class
