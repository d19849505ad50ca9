Public Class MapTests

    ' The window pixel of hex (x, y)'s centre, from the layout MapWindowClass2 draws (columns 96 px
    ' apart at zoom 1, odd columns half a hex lower, a hex box 128 x 96 from the corner hex).
    Private Function HexCentre(ByVal game As GameClass, ByVal x As Integer, ByVal y As Integer) As Point
        Dim f As Single = CustomBitmapClass.HexScale(game.EditObj.Zoom)
        Return New Point(CInt(((x - game.CornerX) * 96 + 64) * f), CInt(((y - game.CornerY) * 96 + (x Mod 2) * 48 + 48) * f))
    End Function

    <Fact>
    Public Sub ScreenToHexFindsTheHexUnderCentresAndCornersPastTheCornerAndTheMapEdge()
        Dim game As GameClass = TestGame.Start()
        Dim map As MapWindowClass2 = TestGame.Win(Of MapWindowClass2)(game)
        game.CornerX = 2
        game.CornerY = 1
        For z As Integer = -1 To 1
            game.EditObj.Zoom = z
            Dim f As Single = CustomBitmapClass.HexScale(z)
            For x As Integer = 2 To 8
                For y As Integer = 1 To 5
                    Dim p As Point = HexCentre(game, x, y)
                    Dim c As Coordinate = map.ScreenToHex(p.X, p.Y)
                    Assert.Equal(New Point(x, y), New Point(c.x, c.y))
                    Assert.True(c.onmap)
                    ' The box's top-left and bottom-left corners lie in the hexes up-left and down-left.
                    Dim odd As Integer = x Mod 2
                    c = map.ScreenToHex(p.X - CInt(60 * f), p.Y - CInt(44 * f))
                    Assert.Equal(New Point(x - 1, y - 1 + odd), New Point(c.x, c.y))
                    c = map.ScreenToHex(p.X - CInt(60 * f), p.Y + CInt(44 * f))
                    Assert.Equal(New Point(x - 1, y + odd), New Point(c.x, c.y))
                Next
            Next
        Next
        game.CornerX = 0
        game.CornerY = 0
        Assert.False(map.ScreenToHex(2, 2).onmap)
    End Sub

    <Fact>
    Public Sub ClickOnAUnitSelectsItAndASecondClickShowsItsOfficer()
        Dim game As GameClass = TestGame.Start()
        Dim map As MapWindowClass2 = TestGame.Win(Of MapWindowClass2)(game)
        Dim p As Point = HexCentre(game, 3, 4)
        game.FormRef.Screeny.DoCommands(map, map.HandleMouseClick(p.X, p.Y, 1))
        Assert.Equal(0, game.EditObj.UnitSelected)
        Assert.Equal(2, game.EditObj.rightSideBarMode)
        Assert.Equal(New Point(3, 4), New Point(game.SelectX, game.SelectY))
        map.HandleMouseClick(p.X, p.Y, 1)
        Assert.Equal(1, game.EditObj.rightSideBarMode)
        Assert.Equal(0, game.EditObj.UnitSelected)
    End Sub

    ' Puts units 1 and 3 onto the HQ's hex (3,4), behind it: its unit list reads 0, 1, 3.
    Private Sub StackOnTheHQ(ByVal game As GameClass)
        For Each u As Integer In {1, 3}
            game.Data.MapObj(0).HexObj(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y).RemoveUnitList(u)
            game.Data.UnitObj(u).X = 3
            game.Data.UnitObj(u).Y = 4
            game.Data.MapObj(0).HexObj(3, 4).AddUnitList(u)
        Next
    End Sub

    <Fact>
    Public Sub RightClickOnAStackBringsTheNextUnitToTheTopAndSelectsIt()
        Dim game As GameClass = TestGame.Start()
        Dim map As MapWindowClass2 = TestGame.Win(Of MapWindowClass2)(game)
        StackOnTheHQ(game)
        Dim p As Point = HexCentre(game, 3, 4)
        TestGame.Click(game, map, p.X, p.Y, 2)
        Assert.Equal(3, game.Data.MapObj(0).HexObj(3, 4).UnitList(0))
        Assert.Equal(3, game.CustomBitmapObj.TopVisibleUnit(3, 4, 0))
        Assert.Equal(3, game.EditObj.UnitSelected)
        Assert.Equal(2, game.EditObj.rightSideBarMode)

        ' The bottom bar's jump to the HQ rotates the HQ back on top: the map shows what is selected.
        TestGame.ClickArea(game, TestGame.Win(Of PlayExtraWindowClass2)(game), 1)
        Assert.Equal(0, game.EditObj.UnitSelected)
        Assert.Equal(0, game.CustomBitmapObj.TopVisibleUnit(3, 4, 0))

        ' A right click on a lone unit changes nothing.
        p = HexCentre(game, 7, 5)
        TestGame.Click(game, map, p.X, p.Y, 2)
        Assert.Equal(0, game.EditObj.UnitSelected)
    End Sub

    <Fact>
    Public Sub ClickOnAnEmptyHexSelectsTheHex()
        Dim game As GameClass = TestGame.Start()
        Dim map As MapWindowClass2 = TestGame.Win(Of MapWindowClass2)(game)
        Dim p As Point = HexCentre(game, 3, 4)
        map.HandleMouseClick(p.X, p.Y, 1)
        p = HexCentre(game, 2, 2)
        Dim ret As WindowReturnClass = map.HandleMouseClick(p.X, p.Y, 1)
        game.FormRef.Screeny.DoCommands(map, ret)
        Assert.Equal(-1, game.EditObj.UnitSelected)
        Assert.Equal(3, game.EditObj.rightSideBarMode)
        Assert.Equal(New Point(2, 2), New Point(game.SelectX, game.SelectY))
        Assert.True(ret.Flag)
    End Sub

    <Fact>
    Public Sub DrawUnitHandsOverToTheDC4CounterOnlyWithRuleVar492AndProduct6()
        Dim game As GameClass = TestGame.Start()
        game.Data.RuleVar(492) = 1
        game.Data.Product = 6
        Assert.True(DrawsTheDC4Counter(game))
        game.Data.RuleVar(492) = 0
        Assert.False(DrawsTheDC4Counter(game))
        game.Data.RuleVar(492) = 1
        game.Data.Product = 5
        Assert.False(DrawsTheDC4Counter(game))
    End Sub

    <Fact>
    Public Sub DrawHistoryForceWritesTheStrengthOnTheDefaultCounter()
        Dim game As GameClass = TestGame.Start()
        ' The classic counter (no DC4 hand-off), no faction (regnr -1): the strength is drawn
        ' without a faction colour.
        game.Data.RuleVar(492) = 0
        Assert.NotNull(game.CustomBitmapObj.DrawHistoryForce(-1, 5, -1))
    End Sub

    ' DrawUnit went through DrawUnit_DC4: only that one gives a unit without a log an empty
    ' txtLog (its warning-triangle test). (Comparing pixels does not work: the DC4 frame of a
    ' unit comes out darker on some draws than on others.)
    Private Function DrawsTheDC4Counter(ByVal game As GameClass) As Boolean
        game.Data.UnitObj(1).txtLog = Nothing
        game.CustomBitmapObj.DrawUnit(1)
        Return game.Data.UnitObj(1).txtLog IsNot Nothing
    End Function

    ' R + G + B at the centre of hex (x, y) as the map draws it at zoom 1.
    Private Function Shade(ByVal game As GameClass, ByVal x As Integer, ByVal y As Integer) As Integer
        Dim bmp As Bitmap = game.CustomBitmapObj.DrawHex(x, y, 0, False, False, False, Nothing, 0, 0, 0, 1, False, False, False, Nothing, True)
        Dim c As Color = bmp.GetPixel(64, 48)
        bmp.Dispose()
        Return CInt(c.R) + CInt(c.G) + CInt(c.B)
    End Function

    <Fact>
    Public Sub HeightMapShadesLowLandAndDeepSeaDarker()
        Dim game As GameClass = TestGame.Start()
        ' Land (hex 1, 3): level 0 darkest, from level 6 up no shade.
        Dim land As HexClass = game.Data.MapObj(0).HexObj(1, 3)
        land.HeightLevel = 6
        Dim high As Integer = Shade(game, 1, 3)
        land.HeightLevel = 2
        Dim middle As Integer = Shade(game, 1, 3)
        land.HeightLevel = 0
        Assert.True(Shade(game, 1, 3) < middle)
        Assert.True(middle < high)

        ' Sea (hex 0, 3) stores its depth: its level is 9 - depth, so deep sea is darkest.
        Dim sea As HexClass = game.Data.MapObj(0).HexObj(0, 3)
        sea.HeightLevel = 0
        Dim shallow As Integer = Shade(game, 0, 3)
        sea.HeightLevel = 3
        middle = Shade(game, 0, 3)
        sea.HeightLevel = 9
        Assert.True(Shade(game, 0, 3) < middle)
        Assert.True(middle < shallow)
    End Sub
End Class
