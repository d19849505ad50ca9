Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

''' <summary>
''' The drawing routines the windows share (plain GDI+): bitmaps plain, scaled, cut from sheets or
''' tinted by a colour matrix; blocks, frames and gradients; text in the windows' styles. TGame is
''' the running game; DPIx/DPIy the resolution new bitmaps get.
''' </summary>
Public Module DrawMod
    Public TGame As GameClass
    Public DPIx As Single = 96
    Public DPIy As Single = 96

    ' ---- Bitmaps ----

    Public Sub DrawSimple(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal x As Integer, ByVal y As Integer)
        If bmp Is Nothing Then Exit Sub
        g.DrawImage(bmp, New Rectangle(x, y, bmp.Width, bmp.Height), 0, 0, bmp.Width, bmp.Height, GraphicsUnit.Pixel)
    End Sub

    Public Sub DrawScaled(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, Optional ByVal highQuality As Boolean = False)
        If bmp Is Nothing Then Exit Sub
        Dim old As InterpolationMode = g.InterpolationMode
        If highQuality Then g.InterpolationMode = InterpolationMode.HighQualityBicubic
        g.DrawImage(bmp, New Rectangle(x, y, w, h), 0, 0, bmp.Width, bmp.Height, GraphicsUnit.Pixel)
        g.InterpolationMode = old
    End Sub

    Public Sub DrawSimplePart2(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal src As Rectangle, ByVal dst As Rectangle)
        If bmp Is Nothing Then Exit Sub
        g.DrawImage(bmp, dst, src, GraphicsUnit.Pixel)
    End Sub

    ''' <summary>Draws bmp with r/g/b ADDED to its colour channels (0..1 scale) and alpha times a.</summary>
    Public Sub Draw(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal x As Integer, ByVal y As Integer, ByVal r As Single, ByVal gr As Single, ByVal b As Single, ByVal a As Single)
        If bmp Is Nothing Then Exit Sub
        Using tinted As Bitmap = Tint(bmp, New Rectangle(0, 0, bmp.Width, bmp.Height), 1, 1, 1, a, r, gr, b)
            g.DrawImage(tinted, New Rectangle(x, y, tinted.Width, tinted.Height), 0, 0, tinted.Width, tinted.Height, GraphicsUnit.Pixel)
        End Using
    End Sub

    ''' <summary>Scales the srcW x srcH corner of bmp to w x h, colour channels times r/g/b, alpha times a.</summary>
    Public Sub DrawScaledColorized2(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal srcW As Integer, ByVal srcH As Integer, ByVal r As Single, ByVal gr As Single, ByVal b As Single, ByVal a As Single)
        If bmp Is Nothing Then Exit Sub
        DrawWithMatrix(g, bmp, New Rectangle(0, 0, srcW, srcH), New Rectangle(x, y, w, h), MultiplyMatrix(r, gr, b, a))
    End Sub

    ''' <summary>A sheet cell (src) drawn at dst with colour channels times r/g/b and alpha times a.</summary>
    Public Sub DrawSimplePart2Coloured(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal src As Rectangle, ByVal dst As Rectangle, ByVal r As Single, ByVal gr As Single, ByVal b As Single, ByVal a As Single)
        If bmp Is Nothing Then Exit Sub
        DrawWithMatrix(g, bmp, src, dst, MultiplyMatrix(r, gr, b, a))
    End Sub

    Public Sub DrawSimplePart2ColouredNew(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal src As Rectangle, ByVal dst As Rectangle, ByVal r As Single, ByVal gr As Single, ByVal b As Single, ByVal a As Single)
        DrawSimplePart2Coloured(g, bmp, src, dst, r, gr, b, a)
    End Sub

    ''' <summary>As DrawSimplePart2Coloured; attributes, when given, are reused for the matrix.</summary>
    Public Sub DrawSimplePart2ColouredNewFast(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal src As Rectangle, ByVal dst As Rectangle, ByVal r As Single, ByVal gr As Single, ByVal b As Single, ByVal a As Single, ByVal attributes As ImageAttributes)
        If bmp Is Nothing Then Exit Sub
        If attributes Is Nothing Then
            DrawWithMatrix(g, bmp, src, dst, MultiplyMatrix(r, gr, b, a))
        Else
            attributes.SetColorMatrix(MultiplyMatrix(r, gr, b, a))
            g.DrawImage(bmp, dst, src.X, src.Y, src.Width, src.Height, GraphicsUnit.Pixel, attributes)
        End If
    End Sub

    ''' <summary>
    ''' Draws the cell of an art sheet (cells cellW x cellH, one column per people art code) for
    ''' the SF type / people at x, y; dstW/dstH -1 = the cell's own size.
    ''' </summary>
    Public Sub DrawWithArtCode(ByVal g As Graphics, ByVal sheet As Bitmap, ByVal cellW As Integer, ByVal cellH As Integer, ByVal sfType As Integer, ByVal people As Integer, ByVal x As Integer, ByVal y As Integer, ByVal dstW As Integer, ByVal dstH As Integer)
        If sheet Is Nothing Or cellW < 1 Or cellH < 1 Then Exit Sub
        Dim cols As Integer = Math.Max(1, sheet.Width \ cellW)
        Dim col As Integer = Math.Max(0, people) Mod cols
        If dstW < 0 Then dstW = cellW
        If dstH < 0 Then dstH = cellH
        g.DrawImage(sheet, New Rectangle(x, y, dstW, dstH), New Rectangle(col * cellW, 0, cellW, cellH), GraphicsUnit.Pixel)
    End Sub

    ''' <summary>The portrait of historical unit nr's commander (CommanderSpriteID) scaled to w x h.</summary>
    Public Sub DrawOfficer(ByVal g As Graphics, ByVal nr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer)
        Dim data As Object = TGame.Data
        If nr < 0 Then Exit Sub
        Dim sprite As Integer = CInt(data.HistoricalUnitObj(nr).CommanderSpriteID)
        If sprite < 0 Then Exit Sub
        DrawScaled(g, BitmapStore.GetBitmap(sprite, 0), x, y, w, h, True)
    End Sub

    Private Function MultiplyMatrix(ByVal r As Single, ByVal gr As Single, ByVal b As Single, ByVal a As Single) As ColorMatrix
        Return New ColorMatrix(New Single()() {
            New Single() {r, 0, 0, 0, 0},
            New Single() {0, gr, 0, 0, 0},
            New Single() {0, 0, b, 0, 0},
            New Single() {0, 0, 0, a, 0},
            New Single() {0, 0, 0, 0, 1}})
    End Function

    ''' <summary>
    ''' Draws the src part of bmp at dst through a colour matrix. A matrix that can leave 0..1 is
    ''' applied pixel by pixel with clamping instead (libgdiplus wraps such values around).
    ''' </summary>
    Private Sub DrawWithMatrix(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal src As Rectangle, ByVal dst As Rectangle, ByVal m As ColorMatrix)
        If m.Matrix00 > 1 Or m.Matrix11 > 1 Or m.Matrix22 > 1 Or m.Matrix00 < 0 Or m.Matrix11 < 0 Or m.Matrix22 < 0 Then
            src.Intersect(New Rectangle(0, 0, bmp.Width, bmp.Height))
            If src.Width < 1 Or src.Height < 1 Then Exit Sub
            Using tinted As Bitmap = Tint(bmp, src, m.Matrix00, m.Matrix11, m.Matrix22, m.Matrix33, 0, 0, 0)
                g.DrawImage(tinted, dst, 0, 0, tinted.Width, tinted.Height, GraphicsUnit.Pixel)
            End Using
            Exit Sub
        End If
        Using ia As New ImageAttributes
            ia.SetColorMatrix(m)
            g.DrawImage(bmp, dst, src.X, src.Y, src.Width, src.Height, GraphicsUnit.Pixel, ia)
        End Using
    End Sub

    ''' <summary>A copy of the src part of bmp with each channel c -> clamp(c * mul + add) (0..1 scale).</summary>
    Private Function Tint(ByVal bmp As Bitmap, ByVal src As Rectangle, ByVal mr As Single, ByVal mg As Single, ByVal mb As Single, ByVal ma As Single, ByVal ar As Single, ByVal ag As Single, ByVal ab As Single) As Bitmap
        Dim result As New Bitmap(src.Width, src.Height, PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(result)
            g.DrawImage(bmp, New Rectangle(0, 0, src.Width, src.Height), src, GraphicsUnit.Pixel)
        End Using
        Dim data As BitmapData = result.LockBits(New Rectangle(0, 0, result.Width, result.Height), ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb)
        Dim px(data.Stride * data.Height - 1) As Byte
        Runtime.InteropServices.Marshal.Copy(data.Scan0, px, 0, px.Length)
        For i As Integer = 0 To px.Length - 4 Step 4
            px(i) = CByte(Clamp(CInt(px(i) * mb + ab * 255)))
            px(i + 1) = CByte(Clamp(CInt(px(i + 1) * mg + ag * 255)))
            px(i + 2) = CByte(Clamp(CInt(px(i + 2) * mr + ar * 255)))
            px(i + 3) = CByte(Clamp(CInt(px(i + 3) * ma)))
        Next
        Runtime.InteropServices.Marshal.Copy(px, 0, data.Scan0, px.Length)
        result.UnlockBits(data)
        Return result
    End Function

    ' ---- Shapes ----

    Public Sub DrawBlock(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal r As Integer, ByVal gr As Integer, ByVal b As Integer, Optional ByVal a As Integer = 255)
        Using br As New SolidBrush(MakeColor(a, r, gr, b))
            g.FillRectangle(br, x, y, w, h)
        End Using
    End Sub

    Public Sub DrawRectangle(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal r As Integer, ByVal gr As Integer, ByVal b As Integer, Optional ByVal a As Integer = 255, Optional ByVal width As Integer = 1)
        Using p As New Pen(MakeColor(a, r, gr, b), width)
            g.DrawRectangle(p, x, y, w, h)
        End Using
    End Sub

    Public Sub DrawFilledCircle(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal r As Integer, ByVal gr As Integer, ByVal b As Integer, ByVal a As Integer)
        Dim old As SmoothingMode = g.SmoothingMode
        g.SmoothingMode = SmoothingMode.AntiAlias
        Using br As New SolidBrush(MakeColor(a, r, gr, b))
            g.FillEllipse(br, x, y, w, h)
        End Using
        g.SmoothingMode = old
    End Sub

    Public Sub DrawFilledPolygon(ByVal g As Graphics, ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal x3 As Integer, ByVal y3 As Integer, ByVal x4 As Integer, ByVal y4 As Integer, ByVal r As Integer, ByVal gr As Integer, ByVal b As Integer, ByVal a As Integer)
        Using br As New SolidBrush(MakeColor(a, r, gr, b))
            g.FillPolygon(br, New Point() {New Point(x1, y1), New Point(x2, y2), New Point(x3, y3), New Point(x4, y4)})
        End Using
    End Sub

    Public Sub drawLineDot(ByVal g As Graphics, ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal col As Color, ByVal width As Integer)
        Using p As New Pen(col, width)
            p.DashStyle = DashStyle.Dot
            g.DrawLine(p, x1, y1, x2, y2)
        End Using
    End Sub

    ''' <summary>Left-to-right gradient from c1 to c2.</summary>
    Public Sub DrawBlockGradient(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal c1 As Color, ByVal c2 As Color)
        If w < 1 Or h < 1 Then Exit Sub
        Using br As New LinearGradientBrush(New Rectangle(x - 1, y, w + 2, h), c1, c2, LinearGradientMode.Horizontal)
            g.FillRectangle(br, x, y, w, h)
        End Using
    End Sub

    ''' <summary>Top-to-bottom gradient from c1 to c2.</summary>
    Public Sub DrawBlockGradient2(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal c1 As Color, ByVal c2 As Color)
        If w < 1 Or h < 1 Then Exit Sub
        Using br As New LinearGradientBrush(New Rectangle(x, y - 1, w, h + 2), c1, c2, LinearGradientMode.Vertical)
            g.FillRectangle(br, x, y, w, h)
        End Using
    End Sub

    ''' <summary>A frame around an area (the area itself is left as it is): a dark outer line and a
    ''' light inner line; headerW/headerH > 0 also frame a header box in the top-left corner.</summary>
    Public Sub DrawFrame(ByVal ownBitmap As Bitmap, ByVal backBitmap As Bitmap, ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, Optional ByVal headerW As Integer = -1, Optional ByVal headerH As Integer = -1)
        DrawRectangle(g, x - 1, y - 1, w + 1, h + 1, 0, 0, 0, 255)
        DrawRectangle(g, x, y, w - 1, h - 1, 150, 140, 120, 255)
        If headerW > 0 And headerH > 0 Then
            DrawRectangle(g, x, y, Math.Min(headerW, w) - 1, Math.Min(headerH, h) - 1, 150, 140, 120, 255)
        End If
    End Sub

    Public Sub DrawDc4TroopFrame(ByVal ownBitmap As Bitmap, ByVal backBitmap As Bitmap, ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal headerW As Integer, ByVal headerH As Integer)
        DrawFrame(ownBitmap, backBitmap, g, x, y, w, h, headerW, headerH)
    End Sub

    ''' <summary>The frame of a message/popup window: an opaque dark panel with a double border.</summary>
    Public Sub DrawMessFrame(ByVal ownBitmap As Bitmap, ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, Optional ByVal style As Integer = -1)
        DrawBlockGradient2(g, x, y, w, h, Color.FromArgb(255, 48, 46, 40), Color.FromArgb(255, 20, 19, 16))
        DrawRectangle(g, x, y, w - 1, h - 1, 0, 0, 0, 255, 1)
        DrawRectangle(g, x + 2, y + 2, w - 5, h - 5, 150, 140, 120, 255, 1)
    End Sub

    Public Sub DrawLeather(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer)
        DrawBlockGradient2(g, x, y, w, h, Color.FromArgb(255, 92, 64, 40), Color.FromArgb(255, 60, 40, 24))
        DrawRectangle(g, x, y, w - 1, h - 1, 30, 20, 10, 255)
    End Sub

    ''' <summary>
    ''' The background of a view tab window (w x h) with its title and close box at the top right;
    ''' returns the close box. nr is the view's icon slot (unused without art).
    ''' </summary>
    Public Function DrawBackTab(ByVal g As Graphics, ByVal w As Integer, ByVal h As Integer, ByVal title As String, ByVal nr As Integer) As Rectangle
        DrawBlockGradient2(g, 0, 0, w, h, Color.FromArgb(255, 40, 38, 34), Color.FromArgb(255, 16, 15, 13))
        DrawRectangle(g, 0, 0, w - 1, h - 1, 150, 140, 120, 255)
        Dim f As Font
        If TGame IsNot Nothing AndAlso TGame.BradatroFont4 IsNot Nothing Then
            f = TGame.BradatroFont4
        Else
            f = SystemFonts.DefaultFont
        End If
        DrawTextColouredBradatro(g, title, f, 12, 8, Color.White, True)
        Dim close As New Rectangle(w - 40, 4, 32, 26)
        DrawBlock(g, close.X, close.Y, close.Width, close.Height, 90, 30, 30, 255)
        DrawRectangle(g, close.X, close.Y, close.Width - 1, close.Height - 1, 200, 190, 170, 255)
        DrawTextColouredBradatroCenter(g, "X", f, close.X + close.Width \ 2, close.Y + 5, Color.White)
        Return close
    End Function

    ' ---- Layout ----

    ''' <summary>
    ''' The top-bar tab of a view, as ResourceWindowClass2 lays them out: PREFS, BRIEF, STATS, OOB,
    ''' REPS, CARDS, S.MAP 78 px apart from ScreenWidth - 882 (80 x 75 each); the mini-map button
    ''' right of the centre. Views without a tab give an empty rectangle.
    ''' </summary>
    Public Function GetRectForTab(ByVal view As Integer, Optional ByVal flag As Boolean = False) As Rectangle
        Dim order() As Integer = {ViewEnum.Prefs, ViewEnum.Brief, ViewEnum.Stats, ViewEnum.OOB, ViewEnum.Reps, ViewEnum.Cards, ViewEnum.ScreenMap}
        Dim idx As Integer = Array.IndexOf(order, view)
        If idx > -1 Then
            Return New Rectangle(TGame.ScreenWidth - 882 + idx * 78, 0, 80, 75)
        End If
        If view = ViewEnum.MiniMap Then
            Dim x As Integer = CInt(Math.Max(TGame.ScreenWidth / 2 + 158 + 300, TGame.ScreenWidth - GetWidthForMiniMap()))
            Return New Rectangle(x, 32, 75, 27)
        End If
        Return New Rectangle(0, 0, 0, 0)
    End Function

    ''' <summary>Width of the mini-map panel: a quarter of the screen, 240 to 400 px.</summary>
    Public Function GetWidthForMiniMap() As Integer
        Return Math.Max(240, Math.Min(400, TGame.ScreenWidth \ 4))
    End Function

    Public Function LightenColor(ByVal c As Color, ByVal amount As Integer) As Color
        Return Color.FromArgb(c.A, Clamp(c.R + amount), Clamp(c.G + amount), Clamp(c.B + amount))
    End Function

    ' ---- Text ----

    Public Sub DrawTextColoured(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Integer, ByVal y As Integer, ByVal col As Color)
        PlainText(g, s, f, x, y, col)
    End Sub

    ''' <summary>Text; shadow = True adds a dark shadow 1 px down-right.</summary>
    Public Sub DrawTextColouredBradatro(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Integer, ByVal y As Integer, ByVal col As Color, Optional ByVal shadow As Boolean = False)
        If shadow Then PlainText(g, s, f, x + 1, y + 1, Color.FromArgb(col.A \ 2, 0, 0, 0))
        PlainText(g, s, f, x, y, col)
    End Sub

    ''' <summary>As DrawTextColouredBradatro, centred on x.</summary>
    Public Sub DrawTextColouredBradatroCenter(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Integer, ByVal y As Integer, ByVal col As Color, Optional ByVal shadow As Boolean = False)
        DrawTextColouredBradatro(g, s, f, CInt(x - TextWidth(g, s, f) / 2), y, col, shadow)
    End Sub

    ''' <summary>Counter text: a dark outline keeps it readable on any counter colour.</summary>
    Public Sub DrawTextColouredBradatroCounter(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Integer, ByVal y As Integer, ByVal col As Color, Optional ByVal shadow As Boolean = False)
        OutlinedText(g, s, f, x, y, col, Color.FromArgb(col.A \ 2, 0, 0, 0))
    End Sub

    Public Sub DrawTextColouredConsole(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Integer, ByVal y As Integer, ByVal col As Color)
        PlainText(g, s, f, x, y, col)
    End Sub

    Public Sub DrawTextColouredConsoleCenter(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Integer, ByVal y As Integer, ByVal col As Color)
        PlainText(g, s, f, CInt(x - TextWidth(g, s, f) / 2), y, col)
    End Sub

    ''' <summary>Text wrapped into the w x h box at x, y.</summary>
    Public Sub DrawTextColouredConsoleMultiline(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Integer, ByVal y As Integer, ByVal col As Color, ByVal w As Integer, ByVal h As Integer)
        If String.IsNullOrEmpty(s) Or f Is Nothing Then Exit Sub
        Using br As New SolidBrush(col)
            g.DrawString(s, f, br, New RectangleF(x, y, w, h))
        End Using
    End Sub

    Public Sub DrawTextColouredMarc(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Integer, ByVal y As Integer, ByVal col As Color, Optional ByVal shadow As Boolean = False)
        DrawTextColouredBradatro(g, s, f, x, y, col, shadow)
    End Sub

    Public Sub DrawTextColouredMarcCenter(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Integer, ByVal y As Integer, ByVal col As Color, Optional ByVal shadow As Boolean = False)
        DrawTextColouredBradatroCenter(g, s, f, x, y, col, shadow)
    End Sub

    ''' <summary>Text with a 1 px dark outline; style is not used.</summary>
    Public Sub DrawTextColouredNicely(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Integer, ByVal y As Integer, ByVal col As Color, ByVal style As Integer)
        OutlinedText(g, s, f, x, y, col, Color.FromArgb(col.A, 0, 0, 0))
    End Sub

    ''' <summary>Text with its shade colour drawn 1 px down-right under it.</summary>
    Public Sub DrawTextPridania(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Integer, ByVal y As Integer, ByVal col As Color, ByVal shade As Color)
        PlainText(g, s, f, x + 1, y + 1, shade)
        PlainText(g, s, f, x, y, col)
    End Sub

    Public Sub DrawTextPridania3(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Integer, ByVal y As Integer, ByVal col As Color, ByVal shade As Color)
        DrawTextPridania(g, s, f, x, y, col, shade)
    End Sub

    Public Sub DrawTextVic2(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Integer, ByVal y As Integer, ByVal col As Color, ByVal shade As Color)
        DrawTextPridania(g, s, f, x, y, col, shade)
    End Sub

    Public Sub DrawTextVic3(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Integer, ByVal y As Integer, ByVal col As Color, ByVal shade As Color)
        DrawTextPridania(g, s, f, x, y, col, shade)
    End Sub

    ''' <summary>White text turned 90 degrees (reading downwards) starting at x, y.</summary>
    Public Sub DrawTextVert(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Integer, ByVal y As Integer)
        If String.IsNullOrEmpty(s) Or f Is Nothing Then Exit Sub
        Dim state As GraphicsState = g.Save()
        g.TranslateTransform(x + g.MeasureString(s, f).Height, y)
        g.RotateTransform(90)
        OutlinedText(g, s, f, 0, 0, Color.White, Color.FromArgb(160, 0, 0, 0))
        g.Restore(state)
    End Sub

    Public Sub DrawTextVertEasier(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Integer, ByVal y As Integer)
        DrawTextVert(g, s, f, x, y)
    End Sub

    Private Sub PlainText(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Integer, ByVal y As Integer, ByVal col As Color)
        If String.IsNullOrEmpty(s) Or f Is Nothing Then Exit Sub
        Using br As New SolidBrush(col)
            g.DrawString(s, f, br, x, y)
        End Using
    End Sub

    Private Sub OutlinedText(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Integer, ByVal y As Integer, ByVal col As Color, ByVal outline As Color)
        For dx As Integer = -1 To 1
            For dy As Integer = -1 To 1
                If dx <> 0 Or dy <> 0 Then PlainText(g, s, f, x + dx, y + dy, outline)
            Next
        Next
        PlainText(g, s, f, x, y, col)
    End Sub

    Private Function TextWidth(ByVal g As Graphics, ByVal s As String, ByVal f As Font) As Single
        If String.IsNullOrEmpty(s) Or f Is Nothing Then Return 0
        Return g.MeasureString(s, f).Width
    End Function

    Private Function Clamp(ByVal v As Integer) As Integer
        Return Math.Max(0, Math.Min(255, v))
    End Function

    Private Function MakeColor(ByVal a As Integer, ByVal r As Integer, ByVal gr As Integer, ByVal b As Integer) As Color
        Return Color.FromArgb(Clamp(a), Clamp(r), Clamp(gr), Clamp(b))
    End Function
End Module
