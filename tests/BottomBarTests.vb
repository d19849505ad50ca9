''' <summary>
''' Drives the bottom bar (PlayExtraWindowClass2) the way a player would. Each test starts the
''' sample game and selects a unit through the map window's UdsClickUnit, letting the screen run the
''' returned commands so the bar is built. It then clicks parts by tooltip or mouse areas by click
''' code and checks the unit data, the edit state and which windows are left open. Troop tiles use
''' code 99000 plus the subformation number, and combat panel icons use 10000 plus the unit number.
''' The bar's handleTimer is also called directly to check the work it does between clicks.
''' </summary>
Public Class BottomBarTests

    ' Starts the game with unit unr selected the way a click on the map selects it.
    Private Function StartWith(ByVal unr As Integer) As GameClass
        Dim game As GameClass = TestGame.Start()
        Dim map As MapWindowClass2 = TestGame.Win(Of MapWindowClass2)(game)
        ' The map click's returned commands are run by the screen's DoCommands, the same path a
        ' real click takes, before the bar is looked up.
        game.FormRef.Screeny.DoCommands(map, map.UdsClickUnit(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, 0, False))
        Return game
    End Function

    ' Clicks the middle of the first sub-part of win whose tooltip contains text, and lets the
    ' screen carry out the result.
    Private Function ClickPart(ByVal game As GameClass, ByVal win As WindowClass, ByVal text As String) As WindowReturnClass
        Return TestGame.ClickPart(game, win, text, True, False)
    End Function

    ' Clicks answer a of the open question popup (its buttons are its sub-parts, in answer order).
    Private Sub ClickAnswer(ByVal game As GameClass, ByVal a As Integer)
        ' Answers are numbered from 1 but sub-parts from 0, so answer 3 is sub-part 2.
        TestGame.ClickSubPart(game, TestGame.Win(Of PopupQuestionWindowClass)(game), a - 1)
    End Sub

    Private Function HasCommand(ByVal ret As WindowReturnClass, ByVal kind As Integer, ByVal value As Integer) As Boolean
        ' CommandCounter starts at -1, so a return with no commands skips the loop and gives
        ' False. A match needs kind and value in the same slot.
        For i As Integer = 0 To ret.CommandCounter
            If ret.Command(i) = kind And ret.Value(i) = value Then Return True
        Next
        Return False
    End Function

    Private Function HasTitle(ByVal win As WindowClass, ByVal title As String) As Boolean
        ' Checks every mouse area's title from 0 to MouseCounter. The match is exact, unlike
        ' ClickPart's contains.
        For i As Integer = 0 To win.MouseCounter
            If win.MouseTitle(i) = title Then Return True
        Next
        Return False
    End Function

    <Fact>
    Public Sub SelectingAUnitFillsTheBarWithItsPanelAndTroops()
        Dim game As GameClass = StartWith(1)
        Dim bar As PlayExtraWindowClass2 = TestGame.Win(Of PlayExtraWindowClass2)(game)
        ' The title is passed as the assert message, so a failure names the missing panel.
        For Each t As String In {"ACTION POINTS", "HQ POWER", "SUPPLY CONSUMPTION", "READINESS", "EXPERIENCE", "MORALE", "ENTRENCHMENT"}
            Assert.True(HasTitle(bar, t), t)
        Next
        ' A troop tile per subformation, clicked through 99000 + its SF number.
        Assert.True(Array.IndexOf(bar.MouseData, 99000 + game.Data.UnitObj(1).SFList(0)) > -1)
        Assert.True(Array.IndexOf(bar.MouseData, 99000 + game.Data.UnitObj(1).SFList(1)) > -1)
    End Sub

    <Fact>
    Public Sub AnEnemyUnitOutOfReconShowsNoFiguresNorOrders()
        Dim game As GameClass = StartWith(5)
        Dim bar As PlayExtraWindowClass2 = TestGame.Win(Of PlayExtraWindowClass2)(game)
        ' Confirms the premise that unit 5's recon minus hide is below 3. The loop then checks
        ' that the bar holds no CircleButtonPartClass part.
        Assert.True(game.HandyFunctionsObj.GetReconMinusHide(5, game.Data.Turn, False).x < 3)
        For i As Integer = 0 To bar.SubPartCounter
            Assert.False(TypeOf bar.SubPartList(i) Is CircleButtonPartClass)
        Next
    End Sub

    <Fact>
    Public Sub MarchCircleAnsweredAlsoSubordinatesPutsTheHQAndItsUnitsInMarchMode()
        Dim game As GameClass = StartWith(0)
        Dim bar As PlayExtraWindowClass2 = TestGame.Win(Of PlayExtraWindowClass2)(game)
        ' The circle's tooltip names the current mode, so COMBAT MODE is the circle that switches
        ' to march. It opens popup 10 with 3 answers.
        ClickPart(game, bar, "COMBAT MODE")
        Assert.Equal(10, game.EditObj.PopupValue)
        Assert.Equal(3, game.EditObj.AnswerCount)
        Dim q As PopupQuestionWindowClass = TestGame.Win(Of PopupQuestionWindowClass)(game)
        Assert.NotNull(q)
        ' Answer 3 also takes the subordinates: units 0 to 3 switch to march mode 1, while unit 5
        ' keeps combat mode 0.
        ClickAnswer(game, 3)
        Assert.Equal(3, game.EditObj.AnswerChosen)
        Assert.Null(TestGame.Win(Of PopupQuestionWindowClass)(game))
        For u As Integer = 0 To 3
            Assert.Equal(1, game.Data.UnitObj(u).moveMode)
            Assert.Equal(75, game.HandyFunctionsObj.GetLowestAp(u))
        Next
        Assert.Equal(0, game.Data.UnitObj(5).moveMode)
    End Sub

    <Fact>
    Public Sub CombatCircleAnsweredNoLeavesMarchMode()
        Dim game As GameClass = StartWith(0)
        ' The unit is put in march mode by hand, so the selection is set again and the bar
        ' refreshed for its circle to read MARCH MODE.
        game.Data.UnitObj(0).moveMode = 1
        game.EditObj.UnitSelected = 0
        Dim bar As PlayExtraWindowClass2 = TestGame.Win(Of PlayExtraWindowClass2)(game)
        bar.DoRefresh()
        ClickPart(game, bar, "MARCH MODE")
        ' Answer 2 declines the switch, so moveMode stays 1.
        ClickAnswer(game, 2)
        Assert.Equal(2, game.EditObj.AnswerChosen)
        Assert.Equal(1, game.Data.UnitObj(0).moveMode)
    End Sub

    <Fact>
    Public Sub InterceptFireAndRetreatCirclesStepTheirStandingOrders()
        Dim game As GameClass = StartWith(3)
        Dim bar As PlayExtraWindowClass2 = TestGame.Win(Of PlayExtraWindowClass2)(game)
        ' Each click steps the order to its next level and changes the tooltip, so the next click
        ' looks for the new text. Intercept fire goes NEVER to 66, then CONSERVATIVE to 33.
        ' Retreat goes REGULAR to 75, then FLEXIBLE to 0.
        ClickPart(game, bar, "Intercept Fire Mode is NEVER")
        Assert.Equal(66, game.Data.UnitObj(3).SOInterceptFire)
        ClickPart(game, bar, "Intercept Fire Mode is CONSERVATIVE")
        Assert.Equal(33, game.Data.UnitObj(3).SOInterceptFire)
        ClickPart(game, bar, "Retreat Mode is REGULAR")
        Assert.Equal(75, game.Data.UnitObj(3).SODefendPercent)
        ClickPart(game, bar, "Retreat Mode is FLEXIBLE")
        Assert.Equal(0, game.Data.UnitObj(3).SODefendPercent)
    End Sub

    <Fact>
    Public Sub RifleDivisionWithoutRangedWeaponsHasNoFireCircle()
        Dim game As GameClass = StartWith(1)
        Dim bar As PlayExtraWindowClass2 = TestGame.Win(Of PlayExtraWindowClass2)(game)
        For i As Integer = 0 To bar.SubPartCounter
            ' Descript holds the part's tooltip text, and no part may mention Intercept Fire for
            ' unit 1.
            Assert.False(bar.SubPartList(i).Descript.Contains("Intercept Fire"))
        Next
    End Sub

    <Fact>
    Public Sub TheHQNameJumpsToTheHQ()
        Dim game As GameClass = StartWith(2)
        Dim bar As PlayExtraWindowClass2 = TestGame.Win(Of PlayExtraWindowClass2)(game)
        ' Mouse area code 1 is the HQ name. Clicking it selects unit 0, moves the selection to its
        ' hex (3, 4) and puts the side bar in mode 2.
        Dim ret As WindowReturnClass = TestGame.ClickArea(game, bar, 1)
        Assert.True(ret.Flag)
        Assert.Equal(0, game.EditObj.UnitSelected)
        Assert.Equal(New Point(3, 4), New Point(game.SelectX, game.SelectY))
        Assert.Equal(2, game.EditObj.rightSideBarMode)

        ' An HQ carried aboard another unit is in no hex list: the jump goes to the carrier's hex.
        game = StartWith(2)
        ' Takes the HQ out of hex (3, 4)'s list and off the map, with OnBoard = 1 pointing at unit
        ' 1, whose hex the jump is expected to reach.
        game.Data.MapObj(0).HexObj(3, 4).RemoveUnitList(0)
        game.Data.UnitObj(0).X = -1
        game.Data.UnitObj(0).OnBoard = 1
        bar = TestGame.Win(Of PlayExtraWindowClass2)(game)
        TestGame.ClickArea(game, bar, 1)
        Assert.Equal(New Point(game.Data.UnitObj(1).X, game.Data.UnitObj(1).Y), New Point(game.SelectX, game.SelectY))
    End Sub

    <Fact>
    Public Sub AUnitIconSelectsThatUnit()
        Dim game As GameClass = StartWith(0)
        Dim bar As PlayExtraWindowClass2 = TestGame.Win(Of PlayExtraWindowClass2)(game)
        ' The combat panel shows the units of the target hex as icons with click code 10000 + unit.
        game.EditObj.TargetX = 5
        game.EditObj.TargetY = 3
        ' An empty unit list is set before the panel is drawn for target hex (5, 3).
        game.EditObj.TempUnitList = New UnitList
        ' ClearMouse drops the areas registered earlier, so any code found afterwards comes from
        ' this combat panel.
        bar.ClearMouse()
        Using g As Graphics = Graphics.FromImage(bar.OwnBitmap)
            ' Drawing on the bar's own bitmap registers the icon areas, and 10001 is unit 1's
            ' icon.
            bar.CombatTab1280(g)
        End Using
        TestGame.ClickArea(game, bar, 10001)
        Assert.Equal(1, game.EditObj.UnitSelected)
        Assert.Equal(New Point(5, 3), New Point(game.SelectX, game.SelectY))
    End Sub

    <Fact>
    Public Sub ATroopTileOpensTheSubformationPopup()
        Dim game As GameClass = StartWith(2)
        Dim bar As PlayExtraWindowClass2 = TestGame.Win(Of PlayExtraWindowClass2)(game)
        ' The tile for SFList(1) opens popup 6. SFSelected holds the list position 1, while the
        ' popup's SelectedSF gives the subformation number.
        TestGame.ClickArea(game, bar, 99000 + game.Data.UnitObj(2).SFList(1))
        Assert.Equal(6, game.EditObj.PopupValue)
        Assert.Equal(1, game.EditObj.SFSelected)
        Dim p As PopupSubformationWindowClass = TestGame.Win(Of PopupSubformationWindowClass)(game)
        Assert.Equal(game.Data.UnitObj(2).SFList(1), p.SelectedSF())
        ClickPart(game, p, "Close")
        Assert.Null(TestGame.Win(Of PopupSubformationWindowClass)(game))
    End Sub

    <Fact>
    Public Sub TroopsToggleSplitModeAndPage()
        Dim game As GameClass = TestGame.Start()
        ' Give unit 1 sixteen subformations, more than one page of 8 in split mode.
        With game.Data.UnitObj(1)
            ' SFCount is the highest index, so 15 with a list of 0 to 15 gives sixteen
            ' subformations, each numbered by its position.
            .SFCount = 15
            ReDim .SFList(15)
            For i As Integer = 0 To 15
                .SFList(i) = i
            Next
        End With
        Dim map As MapWindowClass2 = TestGame.Win(Of MapWindowClass2)(game)
        ' Unit 1 is selected only after the data change, so the bar is built with all sixteen
        ' tiles.
        game.FormRef.Screeny.DoCommands(map, map.UdsClickUnit(5, 3, 0, False))
        Dim bar As PlayExtraWindowClass2 = TestGame.Win(Of PlayExtraWindowClass2)(game)
        Assert.False(game.EditObj.SubformationListMode)
        ClickPart(game, bar, "Currently in merged mode")
        Assert.True(game.EditObj.SubformationListMode)
        Dim tiles As Integer = 0
        ' Counts only areas with codes from 99000 up, the troop tiles. Split mode shows one page
        ' of 8.
        For i As Integer = 0 To bar.MouseCounter
            If bar.MouseData(i) >= 99000 Then tiles += 1
        Next
        Assert.Equal(8, tiles)
        ClickPart(game, bar, "Scroll down a page")
        ' The second page shows subformation 15 and not 0. FindArea gives -1 when no area has the
        ' code, and paging up brings 0 back.
        Assert.True(TestGame.FindArea(bar, 99000 + 15) > -1)
        Assert.Equal(-1, TestGame.FindArea(bar, 99000 + 0))
        ClickPart(game, bar, "Scroll up a page")
        Assert.True(TestGame.FindArea(bar, 99000 + 0) > -1)
    End Sub

    <Fact>
    Public Sub TheTimerShowsAPushedTextAsPopup21()
        Dim game As GameClass = StartWith(1)
        Dim bar As PlayExtraWindowClass2 = TestGame.Win(Of PlayExtraWindowClass2)(game)
        game.EditObj.UDSpushedPopupText = "Reinforcements arrive."
        ' The timer moves the pushed text into UDSpopupText, sets popup 21 and clears the pushed
        ' text so it shows once. DoCommands then opens the message popup from the returned
        ' commands.
        Dim ret As WindowReturnClass = bar.handleTimer()
        Assert.Equal(21, game.EditObj.PopupValue)
        Assert.Equal("Reinforcements arrive.", game.EditObj.UDSpopupText)
        Assert.Equal("", game.EditObj.UDSpushedPopupText)
        game.FormRef.Screeny.DoCommands(bar, ret)
        Assert.NotNull(TestGame.Win(Of PopupMessageWindowClass)(game))
    End Sub

    <Fact>
    Public Sub AfterAMoveModeChangeTheTimerReselectsTheUnitThroughTheMap()
        Dim game As GameClass = StartWith(1)
        Dim bar As PlayExtraWindowClass2 = TestGame.Win(Of PlayExtraWindowClass2)(game)
        ' Past the first confirmation a single unit switches at once.
        game.EditObj.dc4_temp_warning2done = True
        ClickPart(game, bar, "COMBAT MODE")
        Assert.Equal(1, game.Data.UnitObj(1).moveMode)
        ' The side bar is put in mode 3 so the timer's reselect can be seen setting it back to 2.
        game.EditObj.rightSideBarMode = 3
        Dim ret As WindowReturnClass = bar.handleTimer()
        Assert.True(ret.Flag)
        Assert.Equal(2, game.EditObj.rightSideBarMode)
        ' The reselect arrives as host command kind 4 with value 9.
        Assert.True(HasCommand(ret, 4, 9))
        ' Once only.
        Assert.False(bar.handleTimer().Flag)
    End Sub
End Class
