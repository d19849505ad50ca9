''' <summary>
''' The right side bar: each mode reached the way the program does (a hex or unit chosen
''' through the map window's UdsClickUnit, the screen then rebuilding the bar), then driven through
''' the bar's own HandleMouseClick, handleTimer, HandleToolTip and popup return (PopUpRefresh).
''' </summary>
Public Class RightSideBarTests

    ' Sample: unit 0 I Corps HQ over units 1, 2 and 3; enemy unit 5 (unseen at the start);
    ' supply base Astor Depot (2,5); city Kessel (9,5). Units are found by their X/Y.

    ''' <summary>Chooses hex (x, y) on the map as a click does and lets the screen rebuild the windows.</summary>
    Private Function Pick(ByVal game As GameClass, ByVal x As Integer, ByVal y As Integer) As RightSideBar
        Dim map As MapWindowClass2 = TestGame.Win(Of MapWindowClass2)(game)
        ' A plain click, with False: repeated picks of one hex step from its unit to the officer
        ' view and then to the hex itself, as the attack test relies on.
        game.FormRef.Screeny.DoCommands(map, map.UdsClickUnit(x, y, 0, False))
        ' The screen rebuilds its windows in DoCommands, so the bar is looked up afterwards rather
        ' than kept from before.
        Return TestGame.Win(Of RightSideBar)(game)
    End Function

    Private Function PickUnit(ByVal game As GameClass, ByVal u As Integer) As RightSideBar
        Return Pick(game, game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y)
    End Function

    Private Function Click(ByVal bar As RightSideBar, ByVal i As Integer) As WindowReturnClass
        ' Clicks the centre of sub-part i. Integer halves keep the point inside the part's box
        ' even for odd widths.
        Return bar.HandleMouseClick(bar.SubPartX(i) + bar.SubPartW(i) \ 2, bar.SubPartY(i) + bar.SubPartH(i) \ 2, 1)
    End Function

    Private Function ClickMouse(ByVal bar As RightSideBar, ByVal data As Integer) As WindowReturnClass
        ' MouseCounter is the last index, and the first area with this data is clicked at its
        ' centre. Throwing makes a missing area fail the test with its data value rather than a
        ' null error.
        For i As Integer = 0 To bar.MouseCounter
            If bar.MouseData(i) = data Then
                Return bar.HandleMouseClick(bar.MouseRect(i).X + bar.MouseRect(i).Width \ 2, bar.MouseRect(i).Y + bar.MouseRect(i).Height \ 2, 1)
            End If
        Next
        Throw New Exception("no mouse area " & data)
    End Function

    ''' <summary>Index of the action button with this caption.</summary>
    Private Function Button(ByVal bar As RightSideBar, ByVal text As String) As Integer
        For i As Integer = 0 To bar.SubPartCounter
            Dim b As BradatroButtonFlexPartClass = TryCast(bar.SubPartList(i), BradatroButtonFlexPartClass)
            ' Only flex buttons count as action buttons. The result is -1 when no caption matches.
            If b IsNot Nothing AndAlso b.Text = text Then Return i
        Next
        Return -1
    End Function

    ''' <summary>Index of the nr-th (0 = top) section toggle: the one with nr toggles above it.</summary>
    Private Function Toggle(ByVal bar As RightSideBar, ByVal nr As Integer) As Integer
        For i As Integer = 0 To bar.SubPartCounter
            If TypeOf bar.SubPartList(i) Is BradatroButtonPartClass Then
                ' The toggles are ranked by height: counting the toggles strictly above part i
                ' gives its place from the top. For example, toggles at Y 100, 300 and 200 rank 0,
                ' 2 and 1.
                Dim above As Integer = 0
                For j As Integer = 0 To bar.SubPartCounter
                    If TypeOf bar.SubPartList(j) Is BradatroButtonPartClass And bar.SubPartY(j) < bar.SubPartY(i) Then above += 1
                Next
                If above = nr Then Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>Index of the clickable text cell with this caption whose tooltip starts so.</summary>
    Private Function Cell(ByVal bar As RightSideBar, ByVal text As String, Optional ByVal tip As String = "") As Integer
        For i As Integer = 0 To bar.SubPartCounter
            Dim c As PlainTextButtonPartClass = TryCast(bar.SubPartList(i), PlainTextButtonPartClass)
            ' With the default tip "", StartsWith always holds and only the caption is matched. A
            ' tip tells apart cells that share a caption, such as several "75%" or "50%" cells in
            ' different order rows.
            If c IsNot Nothing AndAlso c.Text = text AndAlso c.Descript.StartsWith(tip) Then Return i
        Next
        Return -1
    End Function

    Private Sub AssertPopup(ByVal ret As WindowReturnClass, ByVal game As GameClass, ByVal popup As Integer)
        ' A popup request is one command (CommandCounter 0), code 5 with value 14. The popup
        ' number goes in EditObj.PopupValue, and MyDelegate is the return that the later tests
        ' invoke.
        Assert.Equal(0, ret.CommandCounter)
        Assert.Equal(5, ret.Command(0))
        Assert.Equal(14, ret.Value(0))
        Assert.Equal(popup, game.EditObj.PopupValue)
        Assert.NotNull(game.EditObj.MyDelegate)
    End Sub

    <Fact>
    Public Sub Mode1HandCardOpensTheHandCardPopupForTheHQAndTheReturnRestoresTheUnit()
        Dim game As GameClass = TestGame.Start()
        PickUnit(game, 1)
        ' The first pick selects unit 1 in mode 2. The second pick on the same unit turns the bar
        ' to mode 1.
        Dim bar As RightSideBar = PickUnit(game, 1)
        Assert.Equal(1, game.EditObj.rightSideBarMode)
        ' Mouse area 5001 is the hand card. The click moves the selection to the HQ, unit 0, and
        ' puts the card from that HQ's HandCard(1) in EditObj.HandCard before the popup opens.
        Dim ret As WindowReturnClass = ClickMouse(bar, 5001)
        AssertPopup(ret, game, 2)
        Assert.Equal(0, game.EditObj.UnitSelected)
        Assert.Equal(game.Data.HistoricalUnitObj(0).HandCard(1), game.EditObj.HandCard)
        game.FormRef.Screeny.DoCommands(bar, ret)
        Assert.NotNull(TestGame.Win(Of PopupHandCardWindowClass)(game))
        ' Closing the popup runs its return, which puts the selection back on unit 1.
        game.FormRef.Screeny.ClosePopup()
        Assert.Equal(1, game.EditObj.UnitSelected)
    End Sub

    <Fact>
    Public Sub Mode1PortraitOpensTheOfficerPopupAndShowsItsTooltip()
        Dim game As GameClass = TestGame.Start()
        PickUnit(game, 3)
        Dim bar As RightSideBar = PickUnit(game, 3)
        ' The portrait area carries data 50. A point 5 px inside its corner raises the tooltip,
        ' whose title is the commander's name.
        Dim i As Integer = Array.IndexOf(bar.MouseData, 50)
        bar.HandleToolTip(bar.MouseRect(i).X + 5, bar.MouseRect(i).Y + 5)
        Assert.Equal("Gen. Marek Holm", game.EditObj.TipTitle)
        Dim ret As WindowReturnClass = ClickMouse(bar, 50)
        AssertPopup(ret, game, 4)
        ' The portrait click also shifts the selection to the HQ, unit 0, before asking for popup
        ' 4, and it clears HandCard.
        Assert.Equal(0, game.EditObj.HandCard)
        Assert.Equal(0, game.EditObj.UnitSelected)
        game.FormRef.Screeny.DoCommands(bar, ret)
        Assert.NotNull(TestGame.Win(Of PopupOfficerWindowClass)(game))
    End Sub

    <Fact>
    Public Sub Mode2ActionButtonsOpenTheirPopups()
        Dim game As GameClass = TestGame.Start()
        Dim bar As RightSideBar = PickUnit(game, 1)
        Assert.Equal(2, game.EditObj.rightSideBarMode)
        ' Each pair is a button caption and the popup number it must request. SubPartOverlay 1
        ' marks the button as clickable before it is clicked.
        For Each b As Object() In {New Object() {"Micro", 27}, New Object() {"Trnp", 26}, New Object() {"HQ", 31}, New Object() {"A-Move", 35}}
            Dim i As Integer = Button(bar, CStr(b(0)))
            Assert.Equal(1, bar.SubPartOverlay(i))
            AssertPopup(Click(bar, i), game, CInt(b(1)))
        Next
    End Sub

    <Fact>
    Public Sub Mode2DisabledButtonsGiveTheirReasons()
        Dim game As GameClass = TestGame.Start()
        Dim bar As RightSideBar = PickUnit(game, 1)
        Dim i As Integer = Button(bar, "Blow")
        ' Unit 1's hex has no bridge, so Blow is greyed. Its Descript doubles as the tooltip text.
        Assert.Equal(0, bar.SubPartOverlay(i))
        Assert.Equal("No bridge is present in this hex.", bar.SubPartList(i).Descript)
        bar.HandleToolTip(bar.SubPartX(i) + 5, bar.SubPartY(i) + 5)
        Assert.Equal("No bridge is present in this hex.", game.EditObj.TipText)
        ' A click on a greyed button returns no commands, so CommandCounter stays -1.
        Assert.Equal(0, Click(bar, i).CommandCounter + 1)

        ' A spotted enemy unit: every button off.
        game.Data.UnitObj(5).Spotted = True
        ' Unit 5 starts unseen. Once Spotted, the pick selects it, and as an enemy unit all six
        ' buttons are greyed, each with a reason.
        bar = PickUnit(game, 5)
        Assert.Equal(5, game.EditObj.UnitSelected)
        For Each t As String In {"Micro", "Trnp", "HQ", "Blow", "Repair", "A-Move"}
            Assert.Equal(0, bar.SubPartOverlay(Button(bar, t)))
        Next
        Assert.Equal("Not a friendly Unit", bar.SubPartList(Button(bar, "HQ")).Descript)

        ' The supply layer overrides the rest.
        game.EditObj.LayerSupplyOn = True
        ' Unit 2 is friendly, so only the supply layer can account for A-Move being refused.
        bar = PickUnit(game, 2)
        Assert.Equal(0, bar.SubPartOverlay(Button(bar, "A-Move")))
        Assert.Equal("Impossible while in supply layer mode", bar.SubPartList(Button(bar, "A-Move")).Descript)
    End Sub

    <Fact>
    Public Sub Mode2SectionsFoldOutOneAtATimeAndCollapse()
        Dim game As GameClass = TestGame.Start()
        Dim bar As RightSideBar = PickUnit(game, 1)
        ' In mode 2 the toggles 0 to 3 open the sections Expand4 to Expand7 in turn.
        Click(bar, Toggle(bar, 0))
        Assert.True(game.EditObj.Dc4_RightWindow_Expand4)
        ' At 800 px there is room for one open section: opening the next closes the first.
        For Each s As Integer In {1, 2, 3}
            Click(bar, Toggle(bar, s))
        Next
        Assert.False(game.EditObj.Dc4_RightWindow_Expand4)
        Assert.False(game.EditObj.Dc4_RightWindow_Expand5)
        Assert.False(game.EditObj.Dc4_RightWindow_Expand6)
        Assert.True(game.EditObj.Dc4_RightWindow_Expand7)
        ' Clicking the open section's toggle again closes it, leaving none open.
        Click(bar, Toggle(bar, 3))
        Assert.False(game.EditObj.Dc4_RightWindow_Expand7)
    End Sub

    <Fact>
    Public Sub Mode2WeightAndCarryShowsNoChanceForManpowerWithoutCarry()
        ' I Corps HQ: 10 manpower and no subformation type of the sample carries manpower.
        Dim game As GameClass = TestGame.Start()
        ' The flag is set before the pick so that the weight and carry section is already open
        ' when the bar is built.
        game.EditObj.Dc4_RightWindow_Expand5 = True
        Dim bar As RightSideBar = PickUnit(game, 0)
        ' 0%: ten men, and no type in the sample carries any, so none can ride.
        Assert.True(ShowsLine(game, bar, "* = Mot.chance = 0%"))
        ' Its 5 trucks carrying 2 men each: carry for all, the chance is the weight's.
        game.Data.SFTypeObj(4).manpowerCarry = 2
        ' DoRefresh redraws with the changed type, and the 0% line must then be gone.
        bar.DoRefresh()
        Assert.True(ShowsLine(game, bar, "* = Mot.chance = 100%"))
        Assert.False(ShowsLine(game, bar, "* = Mot.chance = 0%"))
        ' Staff too heavy for any truck: more weight is left over than all the carry; the line
        ' still draws, with its [!] note.
        game.Data.SFTypeObj(0).Weight = 20
        bar.DoRefresh()
        ' The note is found through MouseTitle, the titles of the bar's mouse areas, rather than
        ' by pixels.
        Assert.True(Array.IndexOf(bar.MouseTitle, "[!] = SPECIAL WEIGHT-CARRY SITUATION") > -1)
    End Sub

    ''' <summary>
    ''' Whether the weight and carry section shows this line: the text 95 px into a black row of
    ''' 290 x 20 that starts 6 px right of the section's toggle.
    ''' </summary>
    Private Function ShowsLine(ByVal game As GameClass, ByVal bar As RightSideBar, ByVal text As String) As Boolean
        ' The expected line is drawn alone, in the bar's pixel format, font and colour on black,
        ' so its pixels can be compared one to one with the bar's.
        Dim line As New Bitmap(290, 20, bar.OwnBitmap.PixelFormat)
        Dim g As Graphics = Graphics.FromImage(line)
        DrawMod.DrawBlock(g, 0, 0, 290, 20, 0, 0, 0, 255)
        DrawMod.DrawTextColouredBradatro(g, text, game.BradatroFont8b, 95, 3, Color.WhiteSmoke)
        g.Dispose()
        ' Rows are tried downward from the weight and carry toggle (toggle 1) to the last row
        ' where a 20 px strip still fits, and the first match wins.
        Dim x As Integer = bar.SubPartX(Toggle(bar, 1)) + 6
        For y As Integer = bar.SubPartY(Toggle(bar, 1)) To bar.OwnBitmap.Height - 20
            If SameAt(line, bar.OwnBitmap, x, y) Then Return True
        Next
        Return False
    End Function

    ''' <summary>Whether b holds a at (x, y).</summary>
    Private Function SameAt(ByVal a As Bitmap, ByVal b As Bitmap, ByVal x As Integer, ByVal y As Integer) As Boolean
        ' Comparing from the right reaches the text, which starts 95 px in, before the plain black
        ' margin, so most rows that do not match fail early.
        For ax As Integer = a.Width - 1 To 0 Step -1
            For ay As Integer = 0 To a.Height - 1
                If a.GetPixel(ax, ay) <> b.GetPixel(x + ax, y + ay) Then Return False
            Next
        Next
        Return True
    End Function

    <Fact>
    Public Sub RetreatOrderOnAnHQGoesDownItsChain()
        Dim game As GameClass = TestGame.Start()
        ' Expand7 opens the orders section with the retreat, replacement, supply and intercept
        ' cells.
        game.EditObj.Dc4_RightWindow_Expand7 = True
        Dim bar As RightSideBar = PickUnit(game, 0)
        ' The stored value is 100 minus the caption: 75% gives 25, and 100% below gives 0. An HQ
        ' passes it to units 1 to 3 under it, but not to units 4 to 7.
        Click(bar, Cell(bar, "75%", "Unit is fighting in"))
        For Each u As Integer In {0, 1, 2, 3}
            Assert.Equal(25, game.Data.UnitObj(u).SODefendPercent)
        Next
        For Each u As Integer In {4, 5, 6, 7}
            Assert.NotEqual(25, game.Data.UnitObj(u).SODefendPercent)
        Next
        Click(bar, Cell(bar, "100%", "Unit is fighting in"))
        Assert.Equal(0, game.Data.UnitObj(2).SODefendPercent)
    End Sub

    <Fact>
    Public Sub ReplacementSupplyAndInterceptOrdersSetTheSelectedUnitOnly()
        Dim game As GameClass = TestGame.Start()
        game.EditObj.Dc4_RightWindow_Expand7 = True
        Dim bar As RightSideBar = PickUnit(game, 0)
        ' Each cell sets its value on unit 0 only. "disb." stores 0, "prio" 999, the supply 50%
        ' stores 50 and ">66%" stores 66, and unit 1's intercept is left as it was.
        Click(bar, Cell(bar, "disb.", "Disband"))
        Assert.Equal(0, game.Data.UnitObj(0).SOReplacementPercent)
        Click(bar, Cell(bar, "prio"))
        Assert.Equal(999, game.Data.UnitObj(0).SOReplacementPercent)
        Click(bar, Cell(bar, "50%", "Unit only allowed to receive"))
        Assert.Equal(50, game.Data.UnitObj(0).SOSupReqPercent)
        Click(bar, Cell(bar, ">66%"))
        Assert.Equal(66, game.Data.UnitObj(0).SOInterceptFire)
        Assert.NotEqual(66, game.Data.UnitObj(1).SOInterceptFire)
    End Sub

    <Fact>
    Public Sub Mode3SupplyBaseModeClickSetsModeAndStructuralPoints()
        Dim game As GameClass = TestGame.Start()
        ' Hex (2,5) holds the supply base and no unit, so the pick goes straight to hex mode 3,
        ' where toggle 2 opens Expand3.
        Dim bar As RightSideBar = Pick(game, 2, 5)
        Assert.Equal(3, game.EditObj.rightSideBarMode)
        Click(bar, Toggle(bar, 2))
        Assert.True(game.EditObj.Dc4_RightWindow_Expand3)
        ' Location2 is the hex's index into LocObj.
        Dim loc As Integer = game.Data.MapObj(0).HexObj(2, 5).Location2
        Click(bar, Cell(bar, "Deplete"))
        ' Deplete sets mode 3 and zeroes the structural points. Build-Up then sets mode 2 and puts
        ' them back to startTurnStructuralPts.
        Assert.Equal(3, game.Data.LocObj(loc).supplyBaseMode)
        Assert.Equal(0, game.Data.LocObj(loc).StructuralPts)
        Click(bar, Cell(bar, "Build-Up"))
        Assert.Equal(2, game.Data.LocObj(loc).supplyBaseMode)
        Assert.Equal(game.Data.LocObj(loc).startTurnStructuralPts, game.Data.LocObj(loc).StructuralPts)
        ' The mode in force is no button.
        Assert.Equal(-1, Cell(bar, "Build-Up"))
    End Sub

    <Fact>
    Public Sub Mode3OpeningASectionKeepsItOpenAndClosesTheOther()
        Dim game As GameClass = TestGame.Start()
        ' The city's type stores no fuel: the section still opens.
        game.Data.LocTypeObj(0).maxFuel = 0
        Dim bar As RightSideBar = Pick(game, 9, 5)
        ' In mode 3 toggle 0 opens Expand1 and toggle 2 opens Expand3. The one opened last stays
        ' open.
        Click(bar, Toggle(bar, 0))
        Click(bar, Toggle(bar, 2))
        Assert.True(game.EditObj.Dc4_RightWindow_Expand3)
        Assert.False(game.EditObj.Dc4_RightWindow_Expand1)
        Click(bar, Toggle(bar, 0))
        Assert.True(game.EditObj.Dc4_RightWindow_Expand1)
        Assert.False(game.EditObj.Dc4_RightWindow_Expand3)
    End Sub

    <Fact>
    Public Sub Mode3AttackButtonsOpenTheAttackWindowOrder()
        Dim game As GameClass = TestGame.Start()
        ' The enemy unit's hex, the unit not seen: ranged only (an enemy-owned hex).
        Dim x As Integer = game.Data.UnitObj(5).X
        Dim y As Integer = game.Data.UnitObj(5).Y
        ' The enemy hex with no unit seen is picked straight into hex mode 3.
        Dim bar As RightSideBar = Pick(game, x, y)
        Assert.Equal(3, game.EditObj.rightSideBarMode)
        Assert.Equal(0, bar.SubPartOverlay(Button(bar, "Attack")))
        Assert.Equal("No enemy unit in hex.", bar.SubPartList(Button(bar, "Attack")).Descript)
        ' Ranged asks for popup 22 with OrderType 11, the target set to the hex, and an empty
        ' attacker list (Counter -1).
        AssertPopup(Click(bar, Button(bar, "Ranged")), game, 22)
        Assert.Equal(11, game.EditObj.OrderType)
        Assert.Equal(x, game.EditObj.TargetX)
        Assert.Equal(y, game.EditObj.TargetY)
        Assert.Equal(-1, game.EditObj.TempUnitList.Counter)

        ' The enemy spotted: a click shows the unit, a second its officer, a third the hex, now
        ' with the land attack.
        game.Data.UnitObj(5).Spotted = True
        For k As Integer = 1 To 3
            bar = Pick(game, x, y)
        Next
        Assert.Equal(3, game.EditObj.rightSideBarMode)
        Assert.Equal(5, game.EditObj.UnitSelected)
        AssertPopup(Click(bar, Button(bar, "Attack")), game, 22)
        ' OrderType 2 is the land attack, where Ranged gave 11.
        Assert.Equal(2, game.EditObj.OrderType)
    End Sub

    <Fact>
    Public Sub PopupReturnArmsTheBattleTimerOnlyWithAttackers()
        Dim game As GameClass = TestGame.Start()
        Dim bar As RightSideBar = Pick(game, game.Data.UnitObj(5).X, game.Data.UnitObj(5).Y)
        Click(bar, Button(bar, "Ranged"))
        ' Running the return with TempUnitList still empty leaves the battle timer off and resets
        ' OrderType to 0.
        game.EditObj.MyDelegate.Invoke()
        Assert.False(game.EditObj.BattleTimerActive)
        Assert.Equal(0, game.EditObj.OrderType)

        Click(bar, Button(bar, "Ranged"))
        ' With unit 3 as attacker, the return keeps the ranged order and its target, and sets the
        ' timer to a moment after now.
        game.EditObj.TempUnitList.add(3)
        game.EditObj.MyDelegate.Invoke()
        Assert.True(game.EditObj.BattleTimerActive)
        Assert.Equal(11, game.EditObj.OrderType)
        Assert.Equal(game.Data.UnitObj(5).X, game.EditObj.TargetX)
        Assert.True(game.EditObj.BattleTimer > Date.Now)
    End Sub

    <Fact>
    Public Sub TimerHandlesTheBridgeResults()
        Dim game As GameClass = TestGame.Start()
        Dim bar As RightSideBar = Pick(game, 6, 5)
        ' The list is kept so that a successful build can be shown to replace it rather than reuse
        ' it.
        Dim oldList As CoordList = game.EditObj.TempCoordList

        ' 35 (blow): the result popup 5 whether it worked or not.
        bar.form3_orderResult = New OrderResult With {.OK = False}
        bar.form3_data1 = 35
        bar.form3_returnInstruction = True
        ' A blow result (35) asks for popup 5 even when it failed. It also clears the flag, so the
        ' next tick returns no command.
        AssertPopup(bar.handleTimer(), game, 5)
        Assert.False(bar.form3_returnInstruction)
        Assert.Equal(-1, bar.handleTimer().CommandCounter)

        ' 36 (build): nothing on failure, popup 5 and a fresh TempCoordList on success.
        game.EditObj.PopupValue = 0
        bar.form3_orderResult = New OrderResult With {.OK = False}
        bar.form3_data1 = 36
        bar.form3_returnInstruction = True
        ' A failed build (36) returns Flag True with no command, and PopupValue stays 0.
        Dim ret As WindowReturnClass = bar.handleTimer()
        Assert.True(ret.Flag)
        Assert.Equal(-1, ret.CommandCounter)
        Assert.Equal(0, game.EditObj.PopupValue)
        bar.form3_orderResult = New OrderResult With {.OK = True}
        bar.form3_returnInstruction = True
        AssertPopup(bar.handleTimer(), game, 5)
        Assert.NotSame(oldList, game.EditObj.TempCoordList)
    End Sub

    <Fact>
    Public Sub Mode3CombatHistoryShowsPastEntriesOfTheHexButNotOurOwnOfThisRound()
        Dim game As GameClass = TestGame.Start()
        Dim bar As RightSideBar = Pick(game, 1, 1)
        Click(bar, Toggle(bar, 1))
        Assert.True(game.EditObj.Dc4_RightWindow_Expand2)
        ' The clone keeps the drawing with no history, for comparing later redraws. RuleVar 485 is
        ' the ID of the string list that holds the combat history.
        Dim none As Bitmap = CType(bar.OwnBitmap.Clone(), Bitmap)
        Dim sl As StringListClass = game.Data.StringListObj(game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(485))))

        ' Our attack of this very round: left out.
        AddHistory(sl, 0, 1, 1, 0, 1, game.Data.Round, 0, "Attack held 3:1")
        bar.DoRefresh()
        Assert.True(SameBitmap(none, bar.OwnBitmap))

        ' The enemy's attack of the round before: shown.
        AddHistory(sl, 0, 1, 1, 1, 0, game.Data.Round - 1, 1, "Attack won 2:4")
        bar.DoRefresh()
        Assert.False(SameBitmap(none, bar.OwnBitmap))
    End Sub

    Private Sub AddHistory(ByVal sl As StringListClass, ByVal viewer As Integer, ByVal x As Integer, ByVal y As Integer, ByVal att As Integer, ByVal def As Integer, ByVal round As Integer, ByVal turn As Integer, ByVal text As String)
        Dim r As Integer = sl.AddRow()
        ' Columns: viewer, x, y, a fixed 1, attacker, defender, a fixed 2, round, turn, and text.
        ' AddRow returns the new row's index.
        Dim v As String() = {viewer.ToString, x.ToString, y.ToString, "1", att.ToString, def.ToString, "2", round.ToString, turn.ToString, text}
        For c As Integer = 0 To 9
            sl.Data(r, c) = v(c)
        Next
    End Sub

    Private Function SameBitmap(ByVal a As Bitmap, ByVal b As Bitmap) As Boolean
        ' Every second pixel each way is compared, a quarter of them. b must be at least as large
        ' as a.
        For x As Integer = 0 To a.Width - 1 Step 2
            For y As Integer = 0 To a.Height - 1 Step 2
                If a.GetPixel(x, y) <> b.GetPixel(x, y) Then Return False
            Next
        Next
        Return True
    End Function
End Class
