Public Class MapTests

    ' The window pixel of hex (x, y)'s centre, from the layout MapWindowClass2 draws (columns 96 px
    ' apart at zoom 1, odd columns half a hex lower, a hex box 128 x 96 from the corner hex).
    Private Function HexCentre(ByVal game As GameClass, ByVal x As Integer, ByVal y As Integer) As Point
        Dim f As Single = CustomBitmapClass.HexScale(game.EditObj.Zoom)
        Return New Point(CInt(((x - game.CornerX) * 96 + 64) * f), CInt(((y - game.CornerY) * 96 + (x Mod 2) * 48 + 48) * f))
    End Function

    <Fact>
    Public Sub PixelToHexFindsTheHexUnderCentresAndCorners()
        For Each z As Integer In {1, 0, -1}
            Dim f As Single = CustomBitmapClass.HexScale(z)
            For x As Integer = 0 To 11
                For y As Integer = 0 To 9
                    Dim bx As Integer = x * 96
                    Dim by As Integer = y * 96 + (x Mod 2) * 48
                    Dim c As Coordinate = MapWindowClass2.PixelToHex(CInt((bx + 64) * f), CInt((by + 48) * f), z)
                    Assert.Equal(New Point(x, y), New Point(c.x, c.y))
                    ' The box's top-left and bottom-left corners lie in the hexes up-left and down-left.
                    Dim odd As Integer = x Mod 2
                    c = MapWindowClass2.PixelToHex(CInt((bx + 4) * f), CInt((by + 4) * f), z)
                    Assert.Equal(New Point(x - 1, y - 1 + odd), New Point(c.x, c.y))
                    c = MapWindowClass2.PixelToHex(CInt((bx + 4) * f), CInt((by + 92) * f), z)
                    Assert.Equal(New Point(x - 1, y + odd), New Point(c.x, c.y))
                Next
            Next
        Next
    End Sub

    <Fact>
    Public Sub ScreenToHexCountsTheCornerAndTheMapEdge()
        Dim game As GameClass = TestGame.Start()
        Dim map As MapWindowClass2 = TestGame.Win(Of MapWindowClass2)(game)
        game.CornerX = 2
        game.CornerY = 1
        Dim p As Point = HexCentre(game, 5, 3)
        Dim c As Coordinate = map.ScreenToHex(p.X, p.Y)
        Assert.Equal(New Point(5, 3), New Point(c.x, c.y))
        Assert.True(c.onmap)
        game.CornerX = 0
        game.CornerY = 0
        c = map.ScreenToHex(2, 2)
        Assert.False(c.onmap)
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

    ' DrawUnit went through DrawUnit_DC4: only that one gives a unit without a log an empty
    ' txtLog (its warning-triangle test). (Comparing pixels does not work: the DC4 frame of a
    ' unit comes out darker on some draws than on others.)
    Private Function DrawsTheDC4Counter(ByVal game As GameClass) As Boolean
        game.Data.UnitObj(1).txtLog = Nothing
        game.CustomBitmapObj.DrawUnit(1)
        Return game.Data.UnitObj(1).txtLog IsNot Nothing
    End Function

    ' Contour slots 1 to 3.
    Private Function Lines(ByVal hm As HexHeightMapData) As Integer()
        Return {hm.lineHeightLevel(1), hm.lineHeightLevel(2), hm.lineHeightLevel(3)}
    End Function

    ' Sets the height level of hex (x, y) and of all its neighbours on the map.
    Private Sub SetHeights(ByVal game As GameClass, ByVal x As Integer, ByVal y As Integer, ByVal own As Integer, ByVal around As Integer)
        game.Data.MapObj(0).HexObj(x, y).HeightLevel = own
        For d As Integer = 1 To 6
            Dim n As Coordinate = game.HandyFunctionsObj.HexNeighbour(x, y, 0, d)
            If n.onmap Then game.Data.MapObj(0).HexObj(n.x, n.y).HeightLevel = around
        Next
    End Sub

    <Fact>
    Public Sub HeightMapContoursRunFromTheLowestSideUpToTheHexLevel()
        Dim game As GameClass = TestGame.Start()
        SetHeights(game, 3, 3, 5, 2)
        Dim hm As New HexHeightMapData(game, 3, 3, 0, False)
        Assert.Equal(5, hm.cHeight)
        Assert.Equal(3, hm.maxLines)
        Assert.Equal({2, 3, 4}, Lines(hm))

        ' Neighbours higher than the hex: no contour.
        SetHeights(game, 3, 3, 1, 4)
        hm = New HexHeightMapData(game, 3, 3, 0, False)
        Assert.Equal(0, hm.maxLines)
        Assert.Equal({-999, -999, -999}, Lines(hm))

        ' Seven levels down: at most 3 lines, the top three under the hex level.
        SetHeights(game, 3, 3, 9, 2)
        hm = New HexHeightMapData(game, 3, 3, 0, False)
        Assert.Equal({6, 7, 8}, Lines(hm))
    End Sub

    <Fact>
    Public Sub HeightMapSeesSeaLowFromLandAndDepthInverted()
        Dim game As GameClass = TestGame.Start()
        ' Column 0 is sea; hex (1, 3) is land next to it.
        game.Data.MapObj(0).HexObj(1, 3).HeightLevel = 2
        Dim land As New HexHeightMapData(game, 1, 3, 0, False)
        Assert.False(land.seaHex)
        Assert.Equal(2, land.maxLines)
        Assert.Equal({0, 1, -999}, Lines(land))

        ' A sea hex's level is 9 - depth; a land neighbour counts as 9.
        game.Data.MapObj(0).HexObj(0, 3).HeightLevel = 3
        Dim sea As New HexHeightMapData(game, 0, 3, 0, False)
        Assert.True(sea.seaHex)
        Assert.Equal(6, sea.cHeight)
        For d As Integer = 1 To 6
            If sea.neighbourCoord(d).onmap AndAlso sea.neighbourCoord(d).x = 1 Then Assert.Equal(9, sea.neighbourHeight(d))
        Next
    End Sub

    <Fact>
    Public Sub HeightMapRaisedRiverLowersItsSide()
        Dim game As GameClass = TestGame.Start()
        ' The river runs between columns 6 and 7: find a side of hex (6, 3) that holds it.
        Dim side As Integer = -1
        For s As Integer = 0 To 5
            If game.Data.MapObj(0).HexObj(6, 3).RiverType(s) > -1 Then side = s
        Next
        Assert.True(side > -1)
        SetHeights(game, 6, 3, 4, 4)
        game.Data.RiverTypeObj(game.Data.MapObj(0).HexObj(6, 3).RiverType(side)).RiverHeight = 2
        Dim hm As New HexHeightMapData(game, 6, 3, 0, False)
        Assert.Equal(2, hm.neighbourHeight(side + 1))
        Assert.Equal(1, hm.riverHeightApplied(side + 1))
        Assert.Equal({2, 3, -999}, Lines(hm))
    End Sub
End Class
