''' <summary>
''' Combat: the attack window (CombatSelectWindowClass, popup 22) and the battle window
''' (CombatResultWindowClass2, popup 7) driven through their own handlers and the host, and the
''' rules of CombatClass: a round's shots from the units' figures, each BattleEnded outcome and
''' EndBattle applied once.
''' </summary>
Public Class CombatTests

    ' Sample: unit 2 (2nd Armoured Brigade, 20 tanks + 5 rifles) at (7,5) next to unit 6 (Royal Tank
    ' Brigade, the same troops) at (8,6); unit 3 (artillery, 12 field guns, range 3) at (6,6).

    ''' <summary>Hex (8,6) chosen on the map until the right side bar shows the hex (mode 3).</summary>
    Private Function PickTarget(ByVal game As GameClass) As RightSideBar
        Dim map As MapWindowClass2 = TestGame.Win(Of MapWindowClass2)(game)
        For k As Integer = 1 To 3
            game.FormRef.Screeny.DoCommands(map, map.UdsClickUnit(8, 6, 0, False))
            If game.EditObj.rightSideBarMode = 3 Then Exit For
        Next
        Return TestGame.Win(Of RightSideBar)(game)
    End Function

    ''' <summary>The right side bar's Attack ("Attack") or Ranged button clicked: the attack window opens.</summary>
    Private Function OpenAttack(ByVal game As GameClass, ByVal caption As String) As CombatSelectWindowClass
        Dim bar As RightSideBar = PickTarget(game)
        For i As Integer = 0 To bar.SubPartCounter
            Dim b As BradatroButtonFlexPartClass = TryCast(bar.SubPartList(i), BradatroButtonFlexPartClass)
            If b IsNot Nothing AndAlso b.Text = caption AndAlso bar.SubPartOverlay(i) > 0 Then
                TestGame.ClickSubPart(game, bar, i)
                Exit For
            End If
        Next
        Return TestGame.Win(Of CombatSelectWindowClass)(game)
    End Function

    ''' <summary>The battle of attackers on (8,6) set up as the host does (OrderType 2 or 11), with a seed.</summary>
    Private Function Battle(ByVal game As GameClass, ByVal orderType As Integer, ByVal ParamArray attackers() As Integer) As CombatClass
        game.EditObj.TempUnitList = New UnitList
        For Each u As Integer In attackers
            game.EditObj.TempUnitList.add(u)
        Next
        Dim c As New CombatClass(game, 7)
        c.InitBattle(8, 6, 0, orderType, 2)
        game.TempCombat = c
        Return c
    End Function

    Private Function RunOut(ByVal c As CombatClass) As Integer
        Do While c.BattleEnded = 0
            c.DoRound()
        Loop
        Return c.BattleEnded
    End Function

    Private Function Qty(ByVal game As GameClass, ByVal unr As Integer) As Integer
        Dim n As Integer = 0
        For j As Integer = 0 To game.Data.UnitObj(unr).SFCount
            n += game.Data.SFObj(game.Data.UnitObj(unr).SFList(j)).Qty
        Next
        Return n
    End Function

    Private Function HistoryRows(ByVal game As GameClass) As StringListClass
        Return game.Data.StringListObj(game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(485))))
    End Function

    ''' <summary>
    ''' Side att's troops in battle c (1 attackers, 0 defenders): all, or with killed only those
    ''' killed (and with captured those captured too).
    ''' </summary>
    Private Function Troops(ByVal c As CombatClass, ByVal att As Integer, Optional ByVal killed As Boolean = False, Optional ByVal captured As Boolean = False) As Integer
        Dim n As Integer = 0
        For i As Integer = 0 To c.ICounter
            If c.IList(i).IAttacker = att Then
                If Not killed Or c.IList(i).IKilled > 0 Or (captured And c.IList(i).ICapitulate) Then n += 1
            End If
        Next
        Return n
    End Function

    ''' <summary>Index in battle c of side att's first troop of SF type sftype, -1 when there is none.</summary>
    Private Function FirstTroop(ByVal c As CombatClass, ByVal att As Integer, ByVal sftype As Integer) As Integer
        For i As Integer = 0 To c.ICounter
            If c.IList(i).IAttacker = att And c.IList(i).ISFType = sftype Then Return i
        Next
        Return -1
    End Function

    ''' <summary>Qty/Ap/Rdn/Mor of subformations sfs.</summary>
    Private Function SFState(ByVal game As GameClass, ByVal sfs As Integer()) As String
        Dim res As String = ""
        For i As Integer = 0 To sfs.GetUpperBound(0)
            With game.Data.SFObj(sfs(i))
                res &= .Qty & "/" & .Ap & "/" & .Rdn & "/" & .Mor & ","
            End With
        Next
        Return res
    End Function

    ' ---- the attack window ----

    <Fact>
    Public Sub AttackWindowChoosesAttackersAndShowsTheOdds()
        Dim game As GameClass = TestGame.Start()
        Dim cs As CombatSelectWindowClass = OpenAttack(game, "Attack")
        Assert.NotNull(cs)
        Assert.Equal(2, game.EditObj.OrderType)
        Assert.Equal(-1, game.EditObj.TempUnitList.counter)

        ' The eligible unit's icon chooses it, the same icon among the attackers unchooses it.
        TestGame.ClickArea(game, cs, 10002)
        Assert.True(game.EditObj.TempUnitList.CheckIfPresent(2))
        TestGame.ClickArea(game, cs, 10002)
        Assert.False(game.EditObj.TempUnitList.CheckIfPresent(2))
        TestGame.ClickArea(game, cs, 10002)

        ' The odds come from the worker thread: attack and defence totals (icons 26, 28).
        Dim t As Date = Now.AddSeconds(10)
        Do While cs.preview Is Nothing And Now < t
            Threading.Thread.Sleep(20)
            game.FormRef.Screeny.DoCommands(cs, cs.handleTimer())
        Loop
        Assert.NotNull(cs.preview)
        Dim attack As Boolean = False
        Dim defence As Boolean = False
        For i As Integer = 0 To cs.preview.Counter
            Assert.True(cs.preview.Id(i).Contains("#"))
            If cs.preview.Data2(i) > 0 And cs.preview.Data1(i) = 26 Then attack = True
            If cs.preview.Data2(i) > 0 And cs.preview.Data1(i) = 28 Then defence = True
        Next
        Assert.True(attack)
        Assert.True(defence)
    End Sub

    <Fact>
    Public Sub AttackWindowCountsTheDefendersStackPointsWithFogOfWarOff()
        Dim game As GameClass = TestGame.Start()
        game.Data.FOWOn = False
        Dim cs As CombatSelectWindowClass = OpenAttack(game, "Attack")
        ' Unit 6 on (8,6): 20 tanks and 5 rifles; with frontage 2 and 1, or 1 and 5, both 45 stack
        ' points, so the window looks the same; with 1 and 6 (50) it shows another figure.
        Dim at45 As Byte() = Pixels(cs)
        game.Data.SFTypeObj(2).Frontage = 1
        game.Data.SFTypeObj(1).Frontage = 5
        Assert.Equal(at45, Pixels(cs))
        game.Data.SFTypeObj(1).Frontage = 6
        Assert.NotEqual(at45, Pixels(cs))
    End Sub

    ''' <summary>The attack window drawn anew (no odds preview), as bytes.</summary>
    Private Function Pixels(ByVal cs As CombatSelectWindowClass) As Byte()
        cs.View(False)
        Dim b As Bitmap = cs.OwnBitmap
        Dim d As Imaging.BitmapData = b.LockBits(New Rectangle(0, 0, b.Width, b.Height), Imaging.ImageLockMode.ReadOnly, Imaging.PixelFormat.Format32bppArgb)
        Dim bytes(d.Stride * d.Height - 1) As Byte
        Runtime.InteropServices.Marshal.Copy(d.Scan0, bytes, 0, bytes.Length)
        b.UnlockBits(d)
        Return bytes
    End Function

    ' The defence strength (icon 28) of the odds preview of unit 2 attacking (8,6).
    Private Function DefenceOdds(ByVal game As GameClass) As Integer
        game.EditObj.OrderType = 2
        game.EditObj.TempUnitList = New UnitList
        game.EditObj.TempUnitList.add(2)
        Dim res As SimpleStringList = game.HandyFunctionsObj.CombatPreviewStats(8, 6)
        For i As Integer = 0 To res.Counter
            If res.Data1(i) = 28 Then Return res.Data2(i)
        Next
        Return -1
    End Function

    <Fact>
    Public Sub DefenderOnHillsGetsTheTerrainBonusInTheOdds()
        Dim game As GameClass = TestGame.Start()
        Dim plain As Integer = DefenceOdds(game)
        game.Data.MapObj(0).HexObj(8, 6).LandscapeType = 2
        ' Hills add 50 entrenchment (up to 150) to the defenders' 10.
        Dim c As CombatClass = Battle(game, 2, 2)
        Assert.Equal(60, c.IList(FirstTroop(c, 0, 2)).IEntrench)
        Assert.True(DefenceOdds(game) > plain)
    End Sub

    <Fact>
    Public Sub OddsPreviewChangesNoGameData()
        Dim game As GameClass = TestGame.Start()
        game.EditObj.OrderType = 2
        game.EditObj.TempUnitList = New UnitList
        game.EditObj.TempUnitList.add(2)
        Dim sfs() As Integer = {4, 5, 12, 13}
        Dim before As String = SFState(game, sfs)
        Dim rows As Integer = HistoryRows(game).Length
        Dim res As SimpleStringList = game.HandyFunctionsObj.CombatPreviewStats(8, 6)
        Assert.True(res.Counter > -1)
        Assert.Equal(before, SFState(game, sfs))
        Assert.Null(game.TempCombat)
        Assert.Equal(rows, HistoryRows(game).Length)
    End Sub

    <Fact>
    Public Sub AttackLeadsThroughTheHostToTheBattleWindow()
        Dim game As GameClass = TestGame.Start()
        Dim cs As CombatSelectWindowClass = OpenAttack(game, "Attack")
        TestGame.ClickArea(game, cs, 10002)
        Dim ret As WindowReturnClass = TestGame.ClickPart(game, cs, "Click to start", True)
        Assert.Equal(6, ret.Command(0))
        Assert.Null(TestGame.Win(Of CombatSelectWindowClass)(game))
        ' The right side bar's PopUpRefresh armed the battle timer; the host's timer starts the battle.
        Assert.True(game.EditObj.BattleTimerActive)
        game.EditObj.BattleTimer = Now.AddSeconds(-1)
        game.FormRef.Screeny.HandleTimer()
        Dim cr As CombatResultWindowClass2 = TestGame.Win(Of CombatResultWindowClass2)(game)
        Assert.NotNull(cr)
        Assert.Equal(7, game.EditObj.PopupValue)
        Dim c As CombatClass = game.TempCombat
        Assert.Equal(0, c.CombatRound)
        Assert.Equal(1, c.CombatType)
        Assert.Equal(0, c.AttackerRegime)
        Assert.Equal(1, c.DefenderRegime)
        Assert.Equal(2, c.UList(0).UNr)
        Assert.Equal(1, c.UList(0).Uattacker)
        Assert.Equal(6, c.UList(1).UNr)
        Assert.Equal(25, Troops(c, 1))
    End Sub

    <Fact>
    Public Sub MapChoiceAddsAnAttackerAndReturnsToTheAttackWindow()
        Dim game As GameClass = TestGame.Start()
        Dim cs As CombatSelectWindowClass = OpenAttack(game, "Ranged")
        TestGame.ClickPart(game, cs, "Select elgible Units on the Map instead.")
        Assert.Equal(30, game.EditObj.PopupValue)
        Assert.True(game.EditObj.MapPopupMode)
        Assert.True(game.Data.UnitObj(3).TempUnitSelectable)
        Assert.False(game.Data.UnitObj(6).TempUnitSelectable)
        Dim map As MapWindowClass2 = TestGame.Win(Of MapWindowClass2)(game)
        Dim c As Coordinate
        c.x = 8 : c.y = 6 : c.map = 0 : c.onmap = True
        map.PopupClick(c, 1)
        Assert.Equal(-1, game.EditObj.TempUnitList.counter)
        c.x = 6
        map.PopupClick(c, 1)
        Assert.True(game.EditObj.TempUnitList.CheckIfPresent(3))
        game.FormRef.Screeny.DoCommands(map, map.PopupClick(c, 2))
        Assert.False(game.EditObj.MapPopupMode)
        cs = TestGame.Win(Of CombatSelectWindowClass)(game)
        Assert.NotNull(cs)
        Assert.Equal(11, game.EditObj.OrderType)
        Assert.True(game.EditObj.TempUnitList.CheckIfPresent(3))
    End Sub

    ' ---- the battle window ----

    <Fact>
    Public Sub BattleWindowStepsSwitchesViewsAndOkAppliesOnce()
        Dim game As GameClass = TestGame.Start()
        ' As the battle timer does it: StartBattle on EditObj's target and attackers.
        game.EditObj.TempUnitList = New UnitList
        game.EditObj.TempUnitList.add(2)
        game.EditObj.OrderType = 2
        game.EditObj.TargetX = 8
        game.EditObj.TargetY = 6
        game.EditObj.TargetMap = 0
        game.FormRef.Screeny.StartBattle()
        Dim cr As CombatResultWindowClass2 = TestGame.Win(Of CombatResultWindowClass2)(game)
        ' A redraw before the first round, as after a card popup, keeps the starting averages.
        Dim rdn As Integer = game.EditObj.StartRdn(1)
        cr.PopUpRefresh()
        Assert.Equal(rdn, game.EditObj.StartRdn(1))

        TestGame.ClickPart(game, cr, "Click to initiate next Combat Round.", True)
        Assert.Equal(1, game.TempCombat.CombatRound)

        ' AUTOPLAY: the timer plays a round every 250 ms until the battle ends.
        If game.TempCombat.BattleEnded = 0 Then
            TestGame.ClickPart(game, cr, "Click to resolve the battle.", True)
            Dim t As Date = Now.AddSeconds(30)
            Do While game.TempCombat.BattleEnded = 0 And Now < t
                Threading.Thread.Sleep(260)
                game.FormRef.Screeny.DoCommands(cr, cr.handleTimer())
            Loop
        End If
        Assert.True(game.TempCombat.BattleEnded > 0)

        ' TEXTUAL (once the battle is over) rebuilds the window (popup 7) in the textual view, GRAPHIC back.
        TestGame.ClickPart(game, cr, "Click to switch to a numerical combat overview.")
        Assert.True(game.EditObj.CombatTextual)
        cr = TestGame.Win(Of CombatResultWindowClass2)(game)
        TestGame.ClickPart(game, cr, "Click to switch to a graphical combat overview.")
        Assert.False(game.EditObj.CombatTextual)
        cr = TestGame.Win(Of CombatResultWindowClass2)(game)

        Dim rows As Integer = HistoryRows(game).Length
        TestGame.ClickPart(game, cr, "Click to return to main screen.", True)
        Assert.True(game.TempCombat.Applied)
        Assert.Null(TestGame.Win(Of CombatResultWindowClass2)(game))
        Assert.Equal(0, game.EditObj.OrderType)
        Assert.Equal(rows + 2, HistoryRows(game).Length)
        game.TempCombat.EndBattle()
        Assert.Equal(rows + 2, HistoryRows(game).Length)
    End Sub

    ' ---- the rules ----

    <Fact>
    Public Sub ShotValuesFollowReadinessExperienceAndEntrenchment()
        Dim game As GameClass = TestGame.Start()
        Dim c As CombatClass = Battle(game, 2, 2)
        Dim a As Integer = FirstTroop(c, 1, 2)
        Dim t As Integer = FirstTroop(c, 0, 2)
        Dim av, dv, av2, dv2 As Single
        c.IList(a).IRdn = 100 : c.IList(a).IXp = 0 : c.IList(t).IEntrench = 0
        c.ShotValues(a, t, False, False, av, dv, "")
        Assert.Equal(CSng(game.Data.SFTypeObj(2).HitPoints), dv)
        ' Readiness 0 halves the attack, experience 100 adds half, entrenchment 100 adds half the hit points.
        c.IList(a).IRdn = 0 : c.IList(a).IXp = 100 : c.IList(t).IEntrench = 100
        c.ShotValues(a, t, False, False, av2, dv2, "")
        Assert.Equal(av * 0.75, av2, 3)
        Assert.Equal(dv * 1.5, dv2, 3)
    End Sub

    <Fact>
    Public Sub RoundKillsComeFromFrontShotsOfTheOtherSide()
        Dim game As GameClass = TestGame.Start()
        Dim c As CombatClass = Battle(game, 2, 2)
        c.DoRound()
        Dim killed As Integer = 0
        For i As Integer = 0 To c.ICounter
            If c.IList(i).IKilled > 0 Then
                killed += 1
                Dim by As CombatClass.IndividualClass = c.IList(c.IList(i).IKilledBy)
                Assert.NotEqual(c.IList(i).IAttacker, by.IAttacker)
                Assert.True(by.ILastAttackDone > 0)
            End If
        Next
        Assert.True(killed > 0)
        ' The troops stay in game data until the battle is applied.
        Assert.Equal(25, Qty(game, 6))
    End Sub

    <Fact>
    Public Sub RangedAttackIsOnlyAttackersFireAndStopsAtItsRoundCap()
        Dim game As GameClass = TestGame.Start()
        ' The defenders hold firm (no retreat at losses, no panic).
        game.Data.UnitObj(6).SODefendPercent = 100
        For Each s As Integer In {12, 13}
            game.Data.SFObj(s).Mor = 100
        Next
        Dim c As CombatClass = Battle(game, 11, 3)
        Assert.Equal(3, c.CombatType)
        Assert.Equal(3, RunOut(c))
        Assert.Equal(3, c.CombatRound)
        Assert.Equal(0, Troops(c, 1, True))
        Assert.True(Troops(c, 0, True) > 0)
    End Sub

    <Fact>
    Public Sub AttackersOutOfApLoseTheBattleAndPayTheirAp()
        Dim game As GameClass = TestGame.Start()
        game.Data.SFObj(4).Ap = 10
        game.Data.SFObj(5).Ap = 10
        Dim c As CombatClass = Battle(game, 2, 2)
        Assert.Equal(2, RunOut(c))
        Assert.Equal(1, c.CombatRound)
        Assert.Equal(2, c.UList(0).URetreatMode)
        Assert.Equal(0, game.Data.SFObj(4).Ap)
        c.EndBattle()
        ' Defender held: everybody stays where they were.
        Assert.Equal(7, game.Data.UnitObj(2).X)
        Assert.Equal(8, game.Data.UnitObj(6).X)
        Assert.Equal(1, game.Data.MapObj(0).HexObj(8, 6).Regime)
    End Sub

    <Fact>
    Public Sub WonAttackTakesTheHexAndEndBattleAppliesOnce()
        Dim game As GameClass = TestGame.Start()
        ' The defender gives way at its first loss.
        game.Data.UnitObj(6).SODefendPercent = 1
        Dim c As CombatClass = Battle(game, 2, 2)
        Assert.Equal(1, RunOut(c))
        Dim lostAtt As Integer = Troops(c, 1, True, True)
        Dim lostDef As Integer = Troops(c, 0, True, True)
        Dim rows As Integer = HistoryRows(game).Length
        c.EndBattle()

        Assert.Equal(25 - lostAtt, Qty(game, 2))
        Assert.Equal(25 - lostDef, Qty(game, 6))
        Assert.Equal(8, game.Data.UnitObj(2).X)
        Assert.Equal(6, game.Data.UnitObj(2).Y)
        Assert.Equal(0, game.Data.MapObj(0).HexObj(8, 6).Regime)
        Assert.False(game.Data.UnitObj(6).X = 8 And game.Data.UnitObj(6).Y = 6)
        Assert.Equal(1, game.HandyFunctionsObj.Distance(8, 6, 0, game.Data.UnitObj(6).X, game.Data.UnitObj(6).Y, 0))
        Assert.Equal(lostDef, game.EventRelatedObj.CheckRegimeKills(0, -1, -1, 1))
        Assert.Equal(lostAtt, game.EventRelatedObj.CheckRegimeKills(1, -1, -1, 1))
        Dim sl As StringListClass = HistoryRows(game)
        Assert.Equal(rows + 2, sl.Length)
        Assert.Equal("8", sl.Data(sl.Length, 1))
        Assert.Equal("6", sl.Data(sl.Length, 2))
        Assert.Equal("1", sl.Data(sl.Length, 6))
        Assert.StartsWith("Attack won", sl.Data(sl.Length, 9))

        ' A second call changes nothing.
        c.EndBattle()
        Assert.Equal(25 - lostAtt, Qty(game, 2))
        Assert.Equal(25 - lostDef, Qty(game, 6))
        Assert.Equal(lostDef, game.EventRelatedObj.CheckRegimeKills(0, -1, -1, 1))
        Assert.Equal(rows + 2, HistoryRows(game).Length)
    End Sub

    <Fact>
    Public Sub DefenderWithNowhereToRetreatCapitulatesAndIsRemoved()
        Dim game As GameClass = TestGame.Start()
        ' Every neighbour of (8,6) made Astorian: no hex for the Borovians to go to.
        For d As Integer = 1 To 6
            Dim n As Coordinate = game.HandyFunctionsObj.HexNeighbour(8, 6, 0, d)
            If n.onmap Then game.Data.MapObj(0).HexObj(n.x, n.y).Regime = 0
        Next
        game.Data.UnitObj(6).SODefendPercent = 1
        Dim units As Integer = game.Data.UnitCounter
        Dim c As CombatClass = Battle(game, 2, 2)
        Assert.Equal(1, RunOut(c))
        c.EndBattle()
        Assert.Equal(units - 1, game.Data.UnitCounter)
        Assert.Equal(25, game.EventRelatedObj.CheckRegimeKills(0, -1, -1, 1))
        Assert.Equal(0, game.Data.MapObj(0).HexObj(8, 6).Regime)
    End Sub

End Class
