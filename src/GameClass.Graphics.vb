''' <summary>
''' The graphics part of the game: fonts, colours, the sprite ids (placeholder sprites of the sizes
''' their callers use), the sheet tables (NATO, SHEETX/SHEETY, SPRITE64) and display flags.
''' InitGraphics sets it all up; call it after DrawMod.DPIx/DPIy are set.
''' </summary>
Partial Public Class GameClass
    ' Display flags.
    Public IsWin10 As Boolean = True
    ''' <summary>
    ''' These display flags are plain public settings; InitGraphics does not change them.
    ''' </summary>
    Public AllowHeightMap As Boolean = True
    Public EmpireStyle As Boolean = False
    Public SuperAdminRights As Boolean = False

    ' Fonts. FontCol holds the installed fonts used in place of the program's own font files:
    ' Families(0) DejaVu Sans, Families(1) DejaVu Sans Condensed.
    Public FontCol As FontCollectionClass
    ''' <summary>
    ''' InitFonts builds every font through MakeFont. Several fields have the same family, size and
    ''' style, such as BradatroFont5 and BradatroFont13 at 12 px regular, but each holds its own
    ''' Font object.
    ''' </summary>
    Public BradatroFont1, BradatroFont2, BradatroFont3, BradatroFont4, BradatroFont5, BradatroFont6 As Font
    Public BradatroFont7, BradatroFont8, BradatroFont8b, BradatroFont8c, BradatroFont9, BradatroFont10 As Font
    Public BradatroFont11, BradatroFont11b, BradatroFont12, BradatroFont13, BradatroFont15, BradatroFont16 As Font
    Public BradatroFont18 As Font
    Public MarcFont1, MarcFont2, MarcFont4, MarcFont5, MarcFont8b, MarcFont13, MarcFont16 As Font
    Public VicFont1, VicFont2, VicFont3, VicFont6 As Font
    Public introFont1, introFont2 As Font

    ' Colours.
    Public BradatroCol1, BradatroCol2, BradatroCol3, BradatroCol4 As Color
    Public MarcCol1, MarcCol2 As Color
    ''' <summary>
    ''' The two Shade colours are translucent black with alpha 196 of 255, about 77% opaque.
    ''' </summary>
    Public VicColor2, VicColor2Shade As Color
    Public PridaniaColor1, PridaniaColor1Shade As Color

    ' Action card frames (300 x 450), drawn as bitmaps.
    Public CARD1, CARD2, CARD3, CARD4, CARD5 As Bitmap

    ' Sprite ids (BitmapStore.GetBitmap).
    Public ACTIONFRAME, COMBATART1, COMBATART2, COMBATICONS As Integer
    ''' <summary>
    ''' Each sprite id holds whatever BitmapStore.AddSprite returned in InitGraphics. Before
    ''' InitGraphics runs, every id is the Integer default 0.
    ''' </summary>
    Public BUTTONARTATTACK, BUTTONATTACK, BUTTONBLOWBRIDGE, BUTTONBUILDROAD, BUTTONHQUNIT As Integer
    Public BUTTONLOAD, BUTTONSTRATEGIC, BUTTONTRANSFER As Integer
    Public DC4COUNTER, DC4_ARROW1, DC4_COLLAPSE1, DC4_COLLAPSE2, DC4_DEFMODE, DC4_FIREMODE As Integer
    Public DC4_GRIDBAR, DC4_ICONHIGHLIGHT, DC4_ICONS, DC4_SMALLBARHORIZ, DC4_TOPRIGHT, DC4_TOPTAB As Integer
    Public DEFAULTCOUNTER, DEFAULTCOUNTERBIG, DEFAULTCOUNTERSMALL, FIRELISTICONS As Integer
    Public HEIGHTMAP_BEACH, HEIGHTMAP_LINE1, HEIGHTMAP_LINE2, HEIGHTMAP_LINE3 As Integer
    Public HEIGHTMAP_SHADOW1, HEIGHTMAP_SHADOW2, HEIGHTMAP_SHADOW3 As Integer
    Public HEIGHTMAP_TRANS_LINE, HEIGHTMAP_TRANS_SHADOW, WHITEHEX As Integer
    Public ICONAP1, ICONEN1, ICONEP, ICONEX1, ICONEX1_VARIED, ICONFLAG, ICONHQPOW, ICONIN1 As Integer
    Public ICONMO1, ICONRD1, ICONSTR, ICONSU1, ICONSUP2, ICONSUPATT, ICONSUPDEF, ICONVIGOR As Integer
    Public MARCBOTBAR, MARCLARGETAB, MARCOPTSLOTS, MARCSCOPE, MARCTAB, MARCTABBUTTON As Integer
    Public MARCCARD1A, MARCCARD1B, MARCCARD1C, MARCCARD2A, MARCCARD2B, MARCCARD2C As Integer
    Public MARCCARD3A, MARCCARD3B, MARCCARD3C, MARCCARD4A, MARCCARD4B, MARCCARD4C As Integer
    Public MARCCARD5A, MARCCARD5B, MARCCARD5C, MARCCARD6A, MARCCARD6B, MARCCARD6C As Integer
    Public MINICARD, MINICARDBIG, SUPPLIESSYMBOL, WARNINGTRIANGLE As Integer
    ''' <summary>NATO counter symbols by the historical's Counter index (1..20; 0 unused).</summary>
    Public NATO(20) As Integer

    ''' <summary>Column / row of sheet cell i: the sheets are 8 cells wide.</summary>
    Public SHEETX(95) As Integer
    ''' <summary>
    ''' Both arrays cover cells 0 to 95, that is 96 cells in 8 columns and 12 rows. That matches the
    ''' 512 x 576 height-map sheets at 64 x 48 per cell.
    ''' </summary>
    Public SHEETY(95) As Integer

    ''' <summary>The sheet cell of a 6-neighbour pattern: flag k (1 = set) is bit k-1.</summary>
    Public Function SPRITE64(ByVal a1 As Integer, ByVal a2 As Integer, ByVal a3 As Integer, ByVal a4 As Integer, ByVal a5 As Integer, ByVal a6 As Integer) As Integer
        ' Builds a 6-bit mask, so the result lies in 0..63 and falls within the first 8 rows of
        ' the sheet. Only values above 0 count as set. For example, a1 = 1 and a3 = 2 with the
        ' others 0 give 1 + 4 = 5, which is column 5 of row 0.
        Dim r As Integer = 0
        If a1 > 0 Then r += 1
        If a2 > 0 Then r += 2
        If a3 > 0 Then r += 4
        If a4 > 0 Then r += 8
        If a5 > 0 Then r += 16
        If a6 > 0 Then r += 32
        Return r
    End Function

    Public Sub InitGraphics()
        InitFonts()

        ' All of these colours are fully opaque (alpha 255).
        BradatroCol1 = Color.FromArgb(255, 70, 66, 58)
        BradatroCol2 = Color.FromArgb(255, 34, 32, 28)
        BradatroCol3 = Color.FromArgb(255, 120, 110, 90)
        BradatroCol4 = Color.FromArgb(255, 200, 190, 160)
        MarcCol1 = Color.FromArgb(255, 60, 70, 60)
        MarcCol2 = Color.FromArgb(255, 25, 30, 25)
        VicColor2 = Color.FromArgb(255, 235, 225, 200)
        VicColor2Shade = Color.FromArgb(196, 0, 0, 0)
        PridaniaColor1 = Color.FromArgb(255, 240, 230, 210)
        PridaniaColor1Shade = Color.FromArgb(196, 0, 0, 0)

        For i As Integer = 0 To 95
            ' Column is i Mod 8 and row is i \ 8; cell 37, for example, is column 5, row 4.
            SHEETX(i) = i Mod 8
            SHEETY(i) = i \ 8
        Next

        ' T abbreviates the transparent style passed to the overlay sprites below. Sprites given
        ' no style use AddSprite's two-argument form.
        Const T As Integer = BitmapStore.StyleTransparent
        ' Sizes are the pixel sizes the callers draw at; the 300 x 450 entries match the action
        ' card frames.
        ACTIONFRAME = BitmapStore.AddSprite(300, 450)
        COMBATART1 = BitmapStore.AddSprite(1010, 700)
        COMBATART2 = BitmapStore.AddSprite(1010, 700)
        COMBATICONS = BitmapStore.AddSprite(320, 32)
        BUTTONARTATTACK = BitmapStore.AddSprite(29, 29)
        BUTTONATTACK = BitmapStore.AddSprite(29, 29)
        BUTTONBLOWBRIDGE = BitmapStore.AddSprite(29, 29)
        BUTTONBUILDROAD = BitmapStore.AddSprite(29, 29)
        BUTTONHQUNIT = BitmapStore.AddSprite(29, 29)
        BUTTONLOAD = BitmapStore.AddSprite(29, 29)
        BUTTONSTRATEGIC = BitmapStore.AddSprite(29, 29)
        BUTTONTRANSFER = BitmapStore.AddSprite(29, 29)
        ' Counter sheet: at variant 0 two 38 px frames then 8 px markers from x 76; variant 1 doubles
        ' it (76 px frames, 17 px markers from x 153).
        DC4COUNTER = BitmapStore.AddSprite(188, 76, BitmapStore.StyleFrame)
        DC4_ARROW1 = BitmapStore.AddSprite(54, 39)
        DC4_COLLAPSE1 = BitmapStore.AddSprite(29, 29)
        DC4_COLLAPSE2 = BitmapStore.AddSprite(29, 29)
        DC4_DEFMODE = BitmapStore.AddSprite(140, 34)
        DC4_FIREMODE = BitmapStore.AddSprite(140, 34)
        DC4_GRIDBAR = BitmapStore.AddSprite(400, 75, T)
        DC4_ICONHIGHLIGHT = BitmapStore.AddSprite(42, 32, T)
        DC4_ICONS = BitmapStore.AddSprite(420, 64, T)
        DC4_SMALLBARHORIZ = BitmapStore.AddSprite(400, 12)
        DC4_TOPRIGHT = BitmapStore.AddSprite(336, 75)
        DC4_TOPTAB = BitmapStore.AddSprite(80, 75, T)
        ' The three default counters follow the counter sheet: 38 px and 76 px frames, and a 17 px
        ' size equal to its variant-1 markers.
        DEFAULTCOUNTER = BitmapStore.AddSprite(38, 38)
        DEFAULTCOUNTERBIG = BitmapStore.AddSprite(76, 76)
        DEFAULTCOUNTERSMALL = BitmapStore.AddSprite(17, 17)
        FIRELISTICONS = BitmapStore.AddSprite(210, 24)
        ' Height-map sheets: 8 x 12 hex cells (64 x 48 at variant 0), transparent.
        HEIGHTMAP_BEACH = BitmapStore.AddSprite(512, 576, T)
        HEIGHTMAP_LINE1 = BitmapStore.AddSprite(512, 576, T)
        HEIGHTMAP_LINE2 = BitmapStore.AddSprite(512, 576, T)
        HEIGHTMAP_LINE3 = BitmapStore.AddSprite(512, 576, T)
        HEIGHTMAP_SHADOW1 = BitmapStore.AddSprite(512, 576, T)
        HEIGHTMAP_SHADOW2 = BitmapStore.AddSprite(512, 576, T)
        HEIGHTMAP_SHADOW3 = BitmapStore.AddSprite(512, 576, T)
        HEIGHTMAP_TRANS_LINE = BitmapStore.AddSprite(512, 576, T)
        HEIGHTMAP_TRANS_SHADOW = BitmapStore.AddSprite(512, 576, T)
        ' One hex of the height-map sheets, 64 x 48.
        WHITEHEX = BitmapStore.AddSprite(64, 48, BitmapStore.StyleWhiteHex)
        ICONAP1 = BitmapStore.AddSprite(24, 24)
        ICONEN1 = BitmapStore.AddSprite(24, 24)
        ICONEP = BitmapStore.AddSprite(24, 24)
        ICONEX1 = BitmapStore.AddSprite(24, 24)
        ICONEX1_VARIED = BitmapStore.AddSprite(24, 24)
        ICONFLAG = BitmapStore.AddSprite(24, 24)
        ICONHQPOW = BitmapStore.AddSprite(24, 24)
        ICONIN1 = BitmapStore.AddSprite(24, 24)
        ICONMO1 = BitmapStore.AddSprite(24, 24)
        ICONRD1 = BitmapStore.AddSprite(24, 24)
        ICONSTR = BitmapStore.AddSprite(24, 24)
        ICONSU1 = BitmapStore.AddSprite(24, 24)
        ICONSUP2 = BitmapStore.AddSprite(24, 24)
        ICONSUPATT = BitmapStore.AddSprite(24, 24)
        ICONSUPDEF = BitmapStore.AddSprite(24, 24)
        ICONVIGOR = BitmapStore.AddSprite(24, 24)
        MARCBOTBAR = BitmapStore.AddSprite(1920, 150)
        MARCLARGETAB = BitmapStore.AddSprite(182, 100, T)
        MARCOPTSLOTS = BitmapStore.AddSprite(400, 100, T)
        MARCSCOPE = BitmapStore.AddSprite(100, 100, T)
        MARCTAB = BitmapStore.AddSprite(186, 95, T)
        MARCTABBUTTON = BitmapStore.AddSprite(80, 40, T)
        MARCCARD1A = BitmapStore.AddSprite(300, 450)
        MARCCARD1B = BitmapStore.AddSprite(300, 450)
        MARCCARD1C = BitmapStore.AddSprite(300, 450)
        MARCCARD2A = BitmapStore.AddSprite(300, 450)
        MARCCARD2B = BitmapStore.AddSprite(300, 450)
        MARCCARD2C = BitmapStore.AddSprite(300, 450)
        MARCCARD3A = BitmapStore.AddSprite(300, 450)
        MARCCARD3B = BitmapStore.AddSprite(300, 450)
        MARCCARD3C = BitmapStore.AddSprite(300, 450)
        MARCCARD4A = BitmapStore.AddSprite(300, 450)
        MARCCARD4B = BitmapStore.AddSprite(300, 450)
        MARCCARD4C = BitmapStore.AddSprite(300, 450)
        MARCCARD5A = BitmapStore.AddSprite(300, 450)
        MARCCARD5B = BitmapStore.AddSprite(300, 450)
        MARCCARD5C = BitmapStore.AddSprite(300, 450)
        MARCCARD6A = BitmapStore.AddSprite(300, 450)
        MARCCARD6B = BitmapStore.AddSprite(300, 450)
        MARCCARD6C = BitmapStore.AddSprite(300, 450)
        MINICARD = BitmapStore.AddSprite(12, 16)
        MINICARDBIG = BitmapStore.AddSprite(24, 32)
        SUPPLIESSYMBOL = BitmapStore.AddSprite(32, 32)
        WARNINGTRIANGLE = BitmapStore.AddSprite(16, 16)
        ' Only indices 1..20 receive sprites; NATO(0) keeps the Integer default 0.
        For i As Integer = 1 To 20
            NATO(i) = BitmapStore.AddSprite(38, 38, T)
        Next

        ' These five sprites are separate from ACTIONFRAME and the MARCCARD ids, though they are
        ' the same size. Their ids are kept only in this local array, and their variant-0 bitmaps
        ' go into CARD1..CARD5, so callers can draw the cards without going through the store.
        Dim frames() As Integer = {BitmapStore.AddSprite(300, 450), BitmapStore.AddSprite(300, 450), BitmapStore.AddSprite(300, 450), BitmapStore.AddSprite(300, 450), BitmapStore.AddSprite(300, 450)}
        CARD1 = BitmapStore.GetBitmap(frames(0), 0)
        CARD2 = BitmapStore.GetBitmap(frames(1), 0)
        CARD3 = BitmapStore.GetBitmap(frames(2), 0)
        CARD4 = BitmapStore.GetBitmap(frames(3), 0)
        CARD5 = BitmapStore.GetBitmap(frames(4), 0)
    End Sub

    Private Sub InitFonts()
        ' FontCol must exist before any MakeFont call, since MakeFont reads Families from it. A
        ' family that is not installed becomes the generic sans serif, so MakeFont still gets a
        ' usable family.
        FontCol = New FontCollectionClass("DejaVu Sans", "DejaVu Sans Condensed")

        ' GraphicsUnit.Pixel makes each size a pixel height rather than points, so text size does
        ' not follow the display's DPI.
        BradatroFont1 = MakeFont(0, 24, FontStyle.Bold)
        BradatroFont2 = MakeFont(0, 20, FontStyle.Bold)
        BradatroFont3 = MakeFont(0, 18, FontStyle.Bold)
        BradatroFont4 = MakeFont(0, 14, FontStyle.Bold)
        BradatroFont5 = MakeFont(0, 12, FontStyle.Regular)
        BradatroFont6 = MakeFont(0, 11, FontStyle.Regular)
        BradatroFont7 = MakeFont(0, 10, FontStyle.Bold)
        BradatroFont8 = MakeFont(0, 13, FontStyle.Regular)
        BradatroFont8b = MakeFont(0, 13, FontStyle.Bold)
        BradatroFont8c = MakeFont(0, 12, FontStyle.Bold)
        BradatroFont9 = MakeFont(0, 16, FontStyle.Regular)
        BradatroFont10 = MakeFont(0, 28, FontStyle.Bold)
        BradatroFont11 = MakeFont(0, 22, FontStyle.Regular)
        BradatroFont11b = MakeFont(0, 22, FontStyle.Bold)
        BradatroFont12 = MakeFont(0, 15, FontStyle.Regular)
        BradatroFont13 = MakeFont(0, 12, FontStyle.Regular)
        ' BradatroFont15 and BradatroFont16 are the only fonts taken from family 1, the condensed
        ' one.
        BradatroFont15 = MakeFont(1, 9, FontStyle.Regular)
        BradatroFont16 = MakeFont(1, 10, FontStyle.Bold)
        BradatroFont18 = MakeFont(0, 20, FontStyle.Regular)
        ' MarcFont1 is built the same way as BradatroFont10 (28 px bold) but is a separate object,
        ' so either can change without affecting the other.
        MarcFont1 = MakeFont(0, 28, FontStyle.Bold)
        MarcFont2 = MakeFont(0, 20, FontStyle.Bold)
        MarcFont4 = MakeFont(0, 14, FontStyle.Bold)
        MarcFont5 = MakeFont(0, 12, FontStyle.Bold)
        MarcFont8b = MakeFont(0, 13, FontStyle.Bold)
        MarcFont13 = MakeFont(0, 11, FontStyle.Regular)
        MarcFont16 = MakeFont(0, 10, FontStyle.Regular)
        VicFont1 = MakeFont(0, 20, FontStyle.Bold)
        VicFont2 = MakeFont(0, 14, FontStyle.Regular)
        VicFont3 = MakeFont(0, 12, FontStyle.Regular)
        VicFont6 = MakeFont(0, 11, FontStyle.Bold)
        introFont1 = MakeFont(0, 32, FontStyle.Bold)
        introFont2 = MakeFont(0, 18, FontStyle.Regular)
    End Sub

    ''' <summary>A pixel-sized font of FontCol's family nr (0 or 1).</summary>
    Private Function MakeFont(ByVal nr As Integer, ByVal size As Single, ByVal style As FontStyle) As Font
        ' Families has two entries here, so an nr other than 0 or 1 fails on the array index.
        Dim fam As FontFamily = FontCol.Families(nr)
        ' A Font cannot be built in a style its family lacks, so a family without a bold face
        ' falls back to Regular. The bold fields then draw as regular text.
        If Not fam.IsStyleAvailable(style) Then style = FontStyle.Regular
        Return New Font(fam, size, style, GraphicsUnit.Pixel)
    End Function
End Class
