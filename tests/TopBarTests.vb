Imports System.IO

''' <summary>
''' The top bar (ResourceWindowClass2) driven through its own handlers, its commands carried out by
''' the screen: the views by tab, key, Esc and a click off, the Cards tab, the end of a turn, history
''' mode and the victory-point bar.
''' </summary>
Public Class TopBarTests
    ''' <summary>
    ''' The bar is fetched from the screen on every call instead of being kept, so each check sees
    ''' the bar open at that moment, including after BuildPlayScreen.
    ''' </summary>
    Private Shared Function Bar(ByVal game As GameClass) As ResourceWindowClass2
        Return TestGame.Win(Of ResourceWindowClass2)(game)
    End Function

    ''' <summary>Clicks the middle of the bar's mouse area with this MouseData and lets the screen carry out the commands.</summary>
    Private Shared Sub ClickArea(ByVal game As GameClass, ByVal data As Integer)
        ' This goes through TestGame.ClickArea, which fails the test when the bar has no area with
        ' this code, as happens when a tab is hidden.
        TestGame.ClickArea(game, Bar(game), data)
    End Sub

    ''' <summary>
    ''' The key code nr goes to the bar's own handler, and its returned commands go to the screen;
    ''' the screen's own HandleKeyPress routing is tested separately for Escape.
    ''' </summary>
    Private Shared Sub Key(ByVal game As GameClass, ByVal nr As Integer)
        Dim bar As ResourceWindowClass2 = TopBarTests.Bar(game)
        game.FormRef.Screeny.DoCommands(bar, bar.HandleKeyPress(nr))
    End Sub

    ''' <summary>Index of the end-turn button among the bar's sub parts (-1 when not shown).</summary>
    Private Shared Function EndTurnPart(ByVal bar As ResourceWindowClass2) As Integer
        ' The end-turn button is taken to be the first ImageButtonPartClass sub-part; the loop
        ' runs To SubPartCounter because that counter is the last index.
        For i As Integer = 0 To bar.SubPartCounter
            If TypeOf bar.SubPartList(i) Is ImageButtonPartClass Then Return i
        Next
        Return -1
    End Function

    Private Shared Sub EndTurn(ByVal game As GameClass)
        Dim bar As ResourceWindowClass2 = TopBarTests.Bar(game)
        ' Ending the turn is a real click on the button's middle, and the asserts that follow show
        ' that the whole end of turn, the AI's turn included, has run by the time this returns.
        TestGame.ClickSubPart(game, bar, EndTurnPart(bar))
    End Sub

    <Fact>
    Public Sub CardsTabOpensTheCardsViewAndF6ClosesIt()
        Dim game As GameClass = TestGame.Start()
        ' The tab's mouse area has the view's ViewEnum value as its MouseData, so the enum also
        ' serves as the click code.
        ClickArea(game, ViewEnum.Cards)
        ' CInt turns the enum value into an Integer, so both sides of the comparison have the same
        ' type as SetViewMode2.
        Assert.Equal(CInt(ViewEnum.Cards), game.EditObj.SetViewMode2)
        Assert.NotNull(TestGame.Win(Of TabCardsWindowClass2)(game))

        ' 117 is the key code of F6; with the Cards view open, it sets the view mode back to 0 and
        ' removes the cards window.
        Key(game, 117)
        Assert.Equal(0, game.EditObj.SetViewMode2)
        Assert.Null(TestGame.Win(Of TabCardsWindowClass2)(game))
        Assert.NotNull(Bar(game))
    End Sub

    <Fact>
    Public Sub ViewsWithoutAWindowOpenAndCloseByTabKeyEscAndClickOff()
        Dim game As GameClass = TestGame.Start()
        ' 114 is F3, which opens the Stats view, a view with no window of its own; 27 is Escape,
        ' which closes it.
        Key(game, 114)
        Assert.Equal(CInt(ViewEnum.Stats), game.EditObj.SetViewMode2)
        Key(game, 27)
        Assert.Equal(0, game.EditObj.SetViewMode2)

        ClickArea(game, ViewEnum.Prefs)
        Assert.Equal(CInt(ViewEnum.Prefs), game.EditObj.SetViewMode2)
        Assert.Null(TestGame.Win(Of TabCardsWindowClass2)(game))
        ' A click in the top band off every tab closes the view.
        Dim bar As ResourceWindowClass2 = TopBarTests.Bar(game)
        TestGame.Click(game, bar, game.ScreenWidth - 300, 10)
        Assert.Equal(0, game.EditObj.SetViewMode2)
    End Sub

    <Fact>
    Public Sub CardsTabIsGreyedAndClosedWithoutCardsInHand()
        ' The regime's card counter is set to -1, which leaves it with no cards, and the play
        ' screen is rebuilt so the bar is laid out from that state.
        Dim game As GameClass = TestGame.Start()
        Dim reg As RegimeClass = game.Data.RegimeObj(0)
        reg.ActionCardCounter = -1
        game.FormRef.Screeny.BuildPlayScreen()

        Dim bar As ResourceWindowClass2 = TopBarTests.Bar(game)
        ' With no cards, the Cards tab gets no mouse area, so it cannot be clicked.
        Assert.Equal(-1, TestGame.FindArea(bar, ViewEnum.Cards))
        ' The tooltip is requested 40 pixels left of the ScreenMap tab's area, which is where the
        ' greyed Cards tab is expected to answer.
        bar.HandleToolTip(bar.MouseRect(TestGame.FindArea(bar, ViewEnum.ScreenMap)).X - 40, 40)
        Assert.Equal("No regime cards available", game.EditObj.TipText)
        Key(game, 117)
        Assert.Equal(0, game.EditObj.SetViewMode2)
        Assert.Null(TestGame.Win(Of TabCardsWindowClass2)(game))
    End Sub

    <Fact>
    Public Sub EndTurnPassesTheTurnToTheAIAndBackAndStartsANewRound()
        Dim game As GameClass = TestGame.Start()
        Dim d As DataClass = game.Data
        ' Each of these values is moved off its start state so that the new round's reset can be
        ' seen: AP 5, a moved flag, a battle stack entry of 3 and 77 structural points.
        d.SFObj(0).Ap = 5
        d.UnitObj(1).DidMove = True
        d.MapObj(0).HexObj(5, 3).BattleStack(0) = 3
        d.LocObj(0).StructuralPts = 77

        EndTurn(game)

        ' Round 2 with turn 0 means the turn went through regime 1, the AI, and came back to
        ' regime 0.
        Assert.Equal(2, d.Round)
        Assert.Equal(0, d.Turn)
        Assert.Equal(1, game.NewAIObj.LastRegime)
        Assert.False(game.AIRunning)
        Assert.Equal(ProcessingClass.RoundApPoints, d.SFObj(0).Ap)
        Assert.False(d.UnitObj(1).DidMove)
        Assert.Equal(0, d.MapObj(0).HexObj(5, 3).BattleStack(0))
        Assert.Equal(77, d.LocObj(0).startTurnStructuralPts)
        ' The AI's turn ran its hooks: Kessel, its supply source, holds its units' fuel.
        Assert.Equal(4 * (100 + 20), d.LocObj(0).fuel)
        ' Back to the human: the bar shows the player's controls again.
        Assert.True(EndTurnPart(Bar(game)) > -1)
        ' The cursor is expected back at the default once the AI's turn has finished.
        Assert.Equal(Cursors.Default, game.FormRef.Cursor)
    End Sub

    <Fact>
    Public Sub EndTurnWritesTheAutosaveOnlyWhenAutoSaveIsOnAndNotPBEM()
        Dim game As GameClass = TestGame.Start()
        ' A unique name keeps these autosave files apart from any other save in the folder, and
        ' the Finally block deletes exactly these paths, even after a failed assertion.
        game.Data.Name = "topbar_test_" & Guid.NewGuid().ToString("N")
        ' The first end of turn is expected to write the _1 file, and the second, under PBEM, must
        ' not write _2.
        Dim file1 As String = game.AppPath & "savedgames\" & game.Data.Name & "_autosave_1.dc4"
        Dim file2 As String = game.AppPath & "savedgames\" & game.Data.Name & "_autosave_2.dc4"
        Try
            game.EditObj.AutoSave = True
            EndTurn(game)
            Assert.True(File.Exists(file1))
            Assert.True(File.Exists(file1 & ".zip"))
            ' Loading the file back and reading its Name shows that the file holds this game.
            Assert.Equal(game.Data.Name, DataClass.LoadFromFile(file1).Name)

            game.Data.PBEM = True
            EndTurn(game)
            ' Round 3 proves that the second turn did pass and that only the autosave was skipped.
            Assert.Equal(3, game.Data.Round)
            Assert.False(File.Exists(file2))
        Finally
            For Each f As String In New String() {file1, file1 & ".zip", file2, file2 & ".zip"}
                If File.Exists(f) Then File.Delete(f)
            Next
        End Try
    End Sub

    <Fact>
    Public Sub EndTurnWithNoHumanLeftDropsTheGameForTheStartMenu()
        Dim game As GameClass = TestGame.Start()
        Dim old As DataClass = game.Data
        ' Regime 1 already plays as the AI, so handing regime 0 to the AI as well leaves no human
        ' regime.
        game.Data.RegimeObj(0).AI = True
        EndTurn(game)

        ' A different DataClass at round 1 shows that the game was dropped and the start state was
        ' rebuilt.
        Assert.NotSame(old, game.Data)
        Assert.Equal(1, game.Data.Round)
        Dim map As MapWindowClass2 = TestGame.Win(Of MapWindowClass2)(game)
        Assert.NotNull(map)
        ' These calls have no assertions: the test passes as long as a click, F6, a timer tick and
        ' a paint on the fresh screen throw nothing.
        game.FormRef.Screeny.HandleMouseClick(300, 300, 1)
        game.FormRef.Screeny.HandleKeyPress(117)
        game.FormRef.Screeny.HandleTimer()
        Using bmp As New Bitmap(game.ScreenWidth, game.ScreenHeight), g As Graphics = Graphics.FromImage(bmp)
            game.FormRef.Screeny.Paint(g)
        End Using
    End Sub

    <Fact>
    Public Sub HisAndMapSwitchTheModeAndTheBarsLayout()
        Dim game As GameClass = TestGame.Start()
        ClickArea(game, ViewEnum.Cards)
        ' Code 2002 puts the game into StartingUp order mode; the bar then offers area 2001 and
        ' the minimap, and hides the Cards tab and the end-turn button.
        ClickArea(game, 2002)
        Assert.Equal(OrderEnum.StartingUp, game.EditObj.OrderType)
        Assert.Equal(0, game.EditObj.SetViewMode2)
        Assert.Null(TestGame.Win(Of TabCardsWindowClass2)(game))
        Dim bar As ResourceWindowClass2 = TopBarTests.Bar(game)
        Assert.True(TestGame.FindArea(bar, 2001) > -1)
        Assert.Equal(-1, TestGame.FindArea(bar, ViewEnum.Cards))
        Assert.Equal(-1, EndTurnPart(bar))
        Assert.True(TestGame.FindArea(bar, ViewEnum.MiniMap) > -1)

        ' Area 2001 switches the order mode back to Nothing and restores the normal bar, which is
        ' fetched again below.
        ClickArea(game, 2001)
        Assert.Equal(OrderEnum.Nothing, game.EditObj.OrderType)
        bar = TopBarTests.Bar(game)
        Assert.Equal(-1, TestGame.FindArea(bar, 2001))
        Assert.True(TestGame.FindArea(bar, ViewEnum.Cards) > -1)
        Assert.True(EndTurnPart(bar) > -1)

        ' 72 is the key code of H, which enters the same mode that area 2002 does.
        Key(game, 72)
        Assert.Equal(OrderEnum.StartingUp, game.EditObj.OrderType)
        ' Escape, through the screen's key routing, leaves history as MAP does.
        game.FormRef.Screeny.HandleKeyPress(Keys.Escape)
        Assert.Equal(OrderEnum.Nothing, game.EditObj.OrderType)
        Assert.True(EndTurnPart(TopBarTests.Bar(game)) > -1)
    End Sub

    <Fact>
    Public Sub VPBarScoresHexVPPlusTheKillsCombatRecorded()
        Dim game As GameClass = TestGame.Start()
        Dim d As DataClass = game.Data
        d.RuleVar(708) = 1
        ' These library variables give the VP bar its two regimes (0 and 1), the victory
        ' thresholds, the casualty divider of 50 and the last round of 20.
        Dim names() As String = {"VictoryRegimeA", "VictoryRegimeB", "VictoryMajorA", "VictoryMinorA", "VictoryMinorB", "VictoryMajorB", "VictoryCasualtyDivider", "VictoryLastRound"}
        Dim val() As Integer = {0, 1, 30, 20, 10, 5, 50, 20}
        ' LibVarCounter is the last index, so it is set to names.Length - 1 and the array holds
        ' exactly these eight variables.
        d.LibVarCounter = names.Length - 1
        ReDim d.LibVarObj(d.LibVarCounter)
        For i As Integer = 0 To d.LibVarCounter
            d.LibVarObj(i) = New LibVarClass With {.Name = names(i), .LibName = "VR Basic Lib", .value = val(i)}
        Next
        ' Astoria holds the depot hex (5 VP); it killed 130 troops, Borovia 20: +2 (floor of 110 / 50).
        game.EventRelatedObj.AddRegimeKill(0, 0, 100)
        ' Astoria's kills add up to 130 (100 + 30), against Borovia's 20.
        game.EventRelatedObj.AddRegimeKill(0, 1, 30)
        game.EventRelatedObj.AddRegimeKill(1, 0, 20)
        game.FormRef.Screeny.BuildPlayScreen()

        Dim bar As ResourceWindowClass2 = TopBarTests.Bar(game)
        bar.HandleToolTip(300, 20)
        Assert.StartsWith("Republic of Astoria has 7 VP. Was modified with +2 VP", game.EditObj.TipText)
        ' 7 VP lies between VictoryMajorB (5) and VictoryMinorB (10), and the expected title is
        ' Borovia's minor victory.
        Assert.Equal("Kingdom of Borovia Minor Victory in 20 rounds", game.EditObj.TipTitle)

        ' Borovia's kills pull the score down: 5 + floor(-90 / 50) = 3.
        game.EventRelatedObj.AddRegimeKill(1, 2, 200)
        ' The screen is rebuilt so the bar recomputes from the new totals: Borovia now has 220
        ' kills against Astoria's 130.
        game.FormRef.Screeny.BuildPlayScreen()
        TopBarTests.Bar(game).HandleToolTip(300, 20)
        Assert.StartsWith("Republic of Astoria has 3 VP. Was modified with -2 VP", game.EditObj.TipText)
        ' At 3 VP, which is below VictoryMajorB (5), the expected title becomes Borovia's major
        ' victory.
        Assert.Equal("Kingdom of Borovia Major Victory in 20 rounds", game.EditObj.TipTitle)

        ' With no VP hex left on the map the bar still draws, on the kills alone.
        For x As Integer = 0 To d.MapObj(0).MapWidth
            For y As Integer = 0 To d.MapObj(0).MapHeight
                d.MapObj(0).HexObj(x, y).VP = 0
            Next
        Next
        game.FormRef.Screeny.BuildPlayScreen()
        TopBarTests.Bar(game).HandleToolTip(300, 20)
        ' With nothing from the hexes, the score is the kill modifier alone: floor(-90 / 50) = -2.
        Assert.StartsWith("Republic of Astoria has -2 VP", game.EditObj.TipText)
    End Sub
End Class
