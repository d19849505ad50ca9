Public Class FrameworkTests
    <Fact>
    Public Sub SubPartIdsAreNeverZeroAndRemovalKeepsTheOthers()
        Dim game As GameClass = TestGame.Start()
        Dim w As New WindowClass(game, 300, 100)
        Dim a As New SubPartClass, b As New SubPartClass, c As New SubPartClass
        Dim ida As Integer = w.AddSubPart(a, 0, 0, 100, 100, 1)
        Dim idb As Integer = w.AddSubPart(b, 100, 0, 100, 100, 1)
        Dim idc As Integer = w.AddSubPart(c, 200, 0, 100, 100, 1)
        Assert.Equal(-1, Array.IndexOf({ida, idb, idc}, 0))
        Assert.NotEqual(ida, idb)
        Assert.NotEqual(idb, idc)
        Assert.NotEqual(ida, idc)

        w.RemoveSubPart(idb)
        Assert.Equal(1, w.SubPartCounter)
        Assert.Equal(-1, w.SubpartNr(idb))
        Assert.Same(a, w.SubPartList(w.SubpartNr(ida)))
        Assert.Same(c, w.SubPartList(w.SubpartNr(idc)))
        Assert.Equal(200, w.SubPartX(w.SubpartNr(idc)))
        ' Removing an id that is gone changes nothing; a new part never gets an old id back.
        w.RemoveSubPart(idb)
        Assert.Equal(1, w.SubPartCounter)
        w.NewBackGroundAndClearAll(300, 100)
        Assert.Equal(-1, w.SubPartCounter)
        Dim idd As Integer = w.AddSubPart(New SubPartClass, 0, 0, 10, 10, 1)
        Assert.Equal(-1, Array.IndexOf({0, ida, idb, idc}, idd))
    End Sub

    <Fact>
    Public Sub ToolTipComesFromTheMouseAreaUnderTheMouse()
        Dim game As GameClass = TestGame.Start()
        Dim scr As ScreenClass = game.FormRef.Screeny
        ' The top bar's Cards tab, hovered through the screen.
        Dim top As ResourceWindowClass2 = TestGame.Win(Of ResourceWindowClass2)(game)
        Dim i As Integer = Array.IndexOf(top.MouseTitle, "CARDS")
        Dim r As Rectangle = top.MouseRect(i)
        Dim topRect As Rectangle = ScreenRect(game, top)
        scr.HandleMouseMove(topRect.X + r.X + r.Width \ 2, topRect.Y + Math.Max(0, r.Y) + 20)
        Assert.Equal("CARDS", game.EditObj.TipTitle)
        Assert.Equal(top.MouseText(i), game.EditObj.TipText)
        Assert.True(game.EditObj.TipButton)
        ' Moving off every area clears the tip.
        scr.HandleMouseMove(5, 790)
        Assert.Equal("", game.EditObj.TipTitle)
        Assert.Equal("", game.EditObj.TipText)

        ' The base hit test: inside an area only, a sub-part's Descript before an area under it.
        Dim w As New WindowClass(game, 200, 100)
        w.AddMouse(New Rectangle(10, 10, 50, 20), "Title", "Text", 0)
        game.EditObj.TipTitle = "" : game.EditObj.TipButton = False
        w.HandleToolTip(60, 20)
        Assert.Equal("", game.EditObj.TipTitle)
        w.HandleToolTip(59, 29)
        Assert.Equal("Title", game.EditObj.TipTitle)
        Assert.Equal("Text", game.EditObj.TipText)
        Assert.False(game.EditObj.TipButton)
        Dim p As New SubPartClass
        p.Descript = "Part tip"
        w.AddSubPart(p, 0, 0, 100, 100, 1)
        w.HandleToolTip(30, 20)
        Assert.Equal("Part tip", game.EditObj.TipText)
    End Sub

    <Fact>
    Public Sub ClickOnTheMapSelectsTheHexAndRebuildsTheRightSideBar()
        Dim game As GameClass = TestGame.Start()
        Dim scr As ScreenClass = game.FormRef.Screeny
        Dim map As MapWindowClass2 = TestGame.Win(Of MapWindowClass2)(game)
        Dim bar As RightSideBar = TestGame.Win(Of RightSideBar)(game)
        Assert.Equal(-1, bar.MouseCounter)

        Dim pt As Point = HexPoint(game, map, 4, 2)
        scr.HandleMouseClick(pt.X, pt.Y, 1)
        Assert.Equal(4, game.SelectX)
        Assert.Equal(2, game.SelectY)
        Assert.Equal(-1, game.EditObj.UnitSelected)
        Assert.Equal(3, game.EditObj.rightSideBarMode)
        ' The side bar was rebuilt for the hex: its hex info area is there now.
        Assert.True(Array.IndexOf(bar.MouseTitle, "Detailed hex info") > -1)

        ' A click on the hex of unit 1 selects the unit; the right button changes nothing.
        pt = HexPoint(game, map, 5, 3)
        scr.HandleMouseClick(pt.X, pt.Y, 2)
        Assert.Equal(-1, game.EditObj.UnitSelected)
        scr.HandleMouseClick(pt.X, pt.Y, 1)
        Assert.Equal(1, game.EditObj.UnitSelected)
        Assert.Equal(2, game.EditObj.rightSideBarMode)
    End Sub

    <Fact>
    Public Sub PopupOpenedBy5_14AndClosedBy6_0CallsMyDelegate()
        Dim game As GameClass = TestGame.Start()
        Dim scr As ScreenClass = game.FormRef.Screeny
        Dim bottom As PlayExtraWindowClass2 = TestGame.Win(Of PlayExtraWindowClass2)(game)
        ' A scenario text pushed for display: the bottom bar's timer asks for popup 21 with (5,14).
        game.EditObj.UDSpushedPopupText = "Reinforcements have arrived."
        Dim ret As WindowReturnClass = bottom.handleTimer()
        Assert.Equal(5, ret.Command(0))
        Assert.Equal(14, ret.Value(0))
        scr.DoCommands(bottom, ret)
        Dim popup As PopupMessageWindowClass = TestGame.Win(Of PopupMessageWindowClass)(game)
        Assert.NotNull(popup)
        Assert.Equal(21, popup.Mode)
        Assert.NotNull(game.EditObj.MyDelegate)

        ' A click outside the popup is dropped; the popup's OK answers (6,0).
        game.EditObj.HandCard = 3
        scr.HandleMouseClick(5, 790, 1)
        Assert.NotNull(TestGame.Win(Of PopupMessageWindowClass)(game))
        Dim pr As Rectangle = ScreenRect(game, popup)
        Dim ok As Integer = -1
        For i As Integer = 0 To popup.SubPartCounter
            If TypeOf popup.SubPartList(i) Is TextButtonPartClass AndAlso popup.SubPartList(i).Descript = "Close" Then ok = i
        Next
        scr.HandleMouseClick(pr.X + popup.SubPartX(ok) + popup.SubPartW(ok) \ 2, pr.Y + popup.SubPartY(ok) + popup.SubPartH(ok) \ 2, 1)
        Assert.Null(TestGame.Win(Of PopupMessageWindowClass)(game))
        ' The bottom bar's PopUpRefresh ran (it clears HandCard) and the delegate is used once.
        Assert.Equal(-1, game.EditObj.HandCard)
        Assert.Null(game.EditObj.MyDelegate)
        Assert.NotNull(TestGame.Win(Of PlayExtraWindowClass2)(game))
    End Sub

    ' The window's place on the screen.
    Private Function ScreenRect(ByVal game As GameClass, ByVal w As WindowClass) As Rectangle
        Dim scr As ScreenClass = game.FormRef.Screeny
        For i As Integer = 0 To scr.WindowCounter
            If scr.WindowList(i) Is w Then Return scr.WindowRect(i)
        Next
        Throw New InvalidOperationException("window not on the screen")
    End Function

    ' A screen point in the middle of hex (hx, hy): the centre of the map window's pixels that its
    ' own ScreenToHex gives as that hex.
    Private Function HexPoint(ByVal game As GameClass, ByVal map As MapWindowClass2, ByVal hx As Integer, ByVal hy As Integer) As Point
        Dim r As Rectangle = ScreenRect(game, map)
        Dim sx, sy, n As Long
        For x As Integer = 0 To r.Width - 1 Step 4
            For y As Integer = 0 To r.Height - 1 Step 4
                Dim c As Coordinate = map.ScreenToHex(x, y)
                If c.onmap And c.x = hx And c.y = hy Then sx += x : sy += y : n += 1
            Next
        Next
        Assert.True(n > 0)
        Return New Point(r.X + CInt(sx \ n), r.Y + CInt(sy \ n))
    End Function
End Class
