''' <summary>
''' The unit popups the right side bar opens (4 officer, 26 transport, 27 battlegroup, 31 set HQ,
''' 32/33 bridge, 35 auto-move, 5 after a bridge order), each opened the way the program does:
''' the unit selected on the map, the bar's button clicked, its return carried out by the screen.
''' </summary>
Public Class PopupTests

    ' Moves unit unr to hex (x, y) of map 0, on top of the hex's units.
    Private Sub Place(ByVal game As GameClass, ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer)
        Dim u As UnitClass = game.Data.UnitObj(unr)
        ' The unit's old X/Y are read before they are overwritten. Taking the unit off its old hex
        ' first keeps it from staying listed on two hexes.
        game.Data.MapObj(0).HexObj(u.X, u.Y).RemoveUnitList(unr)
        u.X = x
        u.Y = y
        game.Data.MapObj(0).HexObj(x, y).AddUnitList(unr)
    End Sub

    ' Selects unit unr on the map (it becomes UnitSelected, the bar shows it in mode 2) and
    ' returns the refreshed right side bar.
    Private Function SelectUnit(ByVal game As GameClass, ByVal unr As Integer) As RightSideBar
        Dim map As MapWindowClass2 = TestGame.Win(Of MapWindowClass2)(game)
        ' UnitSelected is set before the click, and True is passed. The officer test's second
        ' click passes False on an already selected unit and gets mode 1 instead.
        game.EditObj.UnitSelected = unr
        game.FormRef.Screeny.DoCommands(map, map.UdsClickUnit(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, 0, True))
        Dim bar As RightSideBar = TestGame.Win(Of RightSideBar)(game)
        ' The bar is redrawn so that its sub-parts and tooltips match the new selection before a
        ' test looks a button up by its tooltip.
        bar.DoRefresh()
        Return bar
    End Function

    ' Selects unit unr, clicks the bar's button with tooltip tip and returns the popup of type T it opens.
    Private Function OpenPopup(Of T As WindowClass)(ByVal game As GameClass, ByVal unr As Integer, ByVal tip As String) As T
        ' The popup is looked up by type after the click, so T must be the window this button
        ' opens. Otherwise Win returns Nothing, as the Assert.Null checks after closing show.
        TestGame.ClickPart(game, SelectUnit(game, unr), tip)
        Return TestGame.Win(Of T)(game)
    End Function

    ' The tooltips of win's greyed (not clickable) sub-parts, each followed by "|".
    Private Function GreyedTips(ByVal win As WindowClass) As String
        Dim s As String = ""
        ' SubPartCounter is the last index, hence the inclusive loop. A greyed part's Descript
        ' carries the reason it is refused, and the "|" ends each tip so that Contains checks see
        ' whole messages.
        For i As Integer = 0 To win.SubPartCounter
            If win.SubPartOverlay(i) = 0 Then s &= win.SubPartList(i).Descript & "|"
        Next
        Return s
    End Function

    <Fact>
    Public Sub OfficerPortraitOpensTheCommanderOfTheUnitsHQ()
        Dim game As GameClass = TestGame.Start()
        SelectUnit(game, 1)
        ' A second click on the selected unit turns the bar to the officer view (mode 1).
        Dim map As MapWindowClass2 = TestGame.Win(Of MapWindowClass2)(game)
        ' Hex (5,3) is where unit 1 stands, so this is a second click, with False, on the unit
        ' just selected.
        game.FormRef.Screeny.DoCommands(map, map.UdsClickUnit(5, 3, 0, False))
        Assert.Equal(1, game.EditObj.rightSideBarMode)
        Dim bar As RightSideBar = TestGame.Win(Of RightSideBar)(game)
        bar.DoRefresh()
        ' Mouse area 50 is the commander portrait in mode 1, the same area RightSideBarTests
        ' clicks through ClickMouse.
        TestGame.ClickArea(game, bar, 50)
        Dim p As PopupOfficerWindowClass = TestGame.Win(Of PopupOfficerWindowClass)(game)
        Assert.NotNull(p)
        ' The officer shown belongs to unit 0, the HQ, not to the selected unit 1. Closing the
        ' popup must still leave unit 1 selected.
        Assert.Equal(0, p.OfficerUnit())
        Assert.Equal("Gen. Marek Holm", game.Data.HistoricalUnitObj(game.Data.UnitObj(p.OfficerUnit()).Historical).CommanderName)
        TestGame.ClickPart(game, p, "Close")
        Assert.Null(TestGame.Win(Of PopupOfficerWindowClass)(game))
        Assert.Equal(1, game.EditObj.UnitSelected)
    End Sub

    <Fact>
    Public Sub TransportAttachesWithinCapacityRefusesAboveItAndDetaches()
        Dim game As GameClass = TestGame.Start()
        ' I Corps HQ with 10 trucks: capacity 100, own weight 10 + 30, so 60 left.
        game.Data.SFObj(game.Data.UnitObj(0).SFList(1)).Qty = 10
        ' Units 1 and 3 are moved onto the HQ's hex (3,4) so that they appear in the popup's list
        ' of units to attach.
        Place(game, 1, 3, 4)
        Place(game, 3, 3, 4)
        Dim p As PopupTransportWindowClass = OpenPopup(Of PopupTransportWindowClass)(game, 0, "Click to attach Units for Transport")
        Assert.NotNull(p)

        ' The rifle division (weight 30 + 18 = 48) fits.
        TestGame.ClickArea(game, p, 1000 + 1)
        TestGame.ClickPart(game, p, "Attach the selected unit for transport")
        ' An attached unit leaves the map: X becomes -1 and OnBoard holds the carrier's number.
        ' The carrier's TransportCounter, the last index of its cargo list, goes from -1 to 0.
        Assert.Equal(-1, game.Data.UnitObj(1).X)
        Assert.Equal(0, game.Data.UnitObj(1).OnBoard)
        Assert.Equal(0, game.Data.UnitObj(0).TransportCounter)
        Assert.Equal(-1, Array.IndexOf(game.Data.MapObj(0).HexObj(3, 4).UnitList, 1))

        ' The artillery (weight 72) is more than the 12 left.
        TestGame.ClickArea(game, p, 1000 + 3)
        ' 60 - 48 leaves 12, and 72 > 12. No part carries the attach tooltip any more, and the
        ' refusal appears among the greyed tooltips instead.
        Assert.Equal(-1, TestGame.FindPart(p, "Attach the selected unit for transport"))
        Assert.True(GreyedTips(p).Contains("Weight 72 is more than the 12 carry capacity left."), GreyedTips(p))

        ' 100000 + n selects unit n in the list of attached units for detaching.
        TestGame.ClickArea(game, p, 100000 + 1)
        TestGame.ClickPart(game, p, "Detach the selected unit")
        Assert.Equal(-1, game.Data.UnitObj(0).TransportCounter)
        ' Detaching puts unit 1 back at the carrier's hex (3,4) and in that hex's unit list, and
        ' sets OnBoard to -1. The carrier's TransportCounter falls back to -1, its value for an
        ' empty list.
        Assert.Equal(3, game.Data.UnitObj(1).X)
        Assert.Equal(4, game.Data.UnitObj(1).Y)
        Assert.Equal(-1, game.Data.UnitObj(1).OnBoard)
        Assert.True(Array.IndexOf(game.Data.MapObj(0).HexObj(3, 4).UnitList, 1) > -1)
    End Sub

    <Fact>
    Public Sub SetHQPaysThePPCostAndIsRefusedWhenPPAreShort()
        Dim game As GameClass = TestGame.Start()
        ' Unit 3 is made an HQ so that it is offered as a new superior. Choosing it below is 1000
        ' + 3.
        game.Data.UnitObj(3).IsHQ = True
        ' 30 rifle squads of 20 power points: 600, so 6 PP to switch.
        game.Data.SFTypeObj(1).PowerPts = 20
        ' The cost is checked before the popup relies on it: 30 squads × 20 power points.
        Assert.Equal(6, game.HandyFunctionsObj.ExtraHQSwitchPPCost(1))

        Dim p As PopupSetHQWindowClass = OpenPopup(Of PopupSetHQWindowClass)(game, 1, "Set Units HQ")
        ' Resource points are lowered only after the popup is open, to 5, one short of the 6
        ' needed.
        game.Data.RegimeObj(0).ResPts = 5
        TestGame.ClickArea(game, p, 1000 + 3)
        Assert.Equal(-1, TestGame.FindPart(p, "Put the unit under the selected HQ"))
        Assert.True(GreyedTips(p).Contains("You dont have the required 6 PP"), GreyedTips(p))

        game.Data.RegimeObj(0).ResPts = 50
        ' The same choice is clicked again after the points change, so the popup re-evaluates it
        ' and now offers the confirm button.
        TestGame.ClickArea(game, p, 1000 + 3)
        TestGame.ClickPart(game, p, "Put the unit under the selected HQ")
        ' Confirming sets unit 1's HQ to 3 and deducts the cost, 50 - 6 = 44. The popup then
        ' closes itself.
        Assert.Equal(3, game.Data.UnitObj(1).HQ)
        Assert.Equal(44, game.Data.RegimeObj(0).ResPts)
        Assert.Null(TestGame.Win(Of PopupSetHQWindowClass)(game))
    End Sub

    ' Unit 2 (20 tanks, 5 rifle squads) at the bridge hex (6,5), the rifle squads engineers.
    Private Function EngineerAtBridge() As GameClass
        Dim game As GameClass = TestGame.Start()
        ' Hex (6,5) has a bridge on side 2 whose far bank is (7,5), where it is stored as side 5.
        ' Side 1 leads to (7,4), side 4 there. Each side s meets side s + 3 (mod 6) of the
        ' neighbour.
        Place(game, 2, 6, 5)
        ' EP 1 on subformation type 1, the rifle squads, makes them engineers. The 60 EP on unit
        ' 2's SFList(1) subformation are what a build pays from.
        game.Data.SFTypeObj(1).EP = 1
        game.Data.SFTypeObj(1).PowerPts = 20
        game.Data.SFObj(game.Data.UnitObj(2).SFList(1)).EP = 60
        Return game
    End Function

    <Fact>
    Public Sub BlowBridgeWritesResultToTheBarWhoseTimerReopensPopup5()
        Dim game As GameClass = EngineerAtBridge()
        Dim p As PopupBridgeWindowClass = OpenPopup(Of PopupBridgeWindowClass)(game, 2, "Click to blow a bridge")
        Dim bar As RightSideBar = TestGame.Win(Of RightSideBar)(game)
        ' The blow button opens the bridge popup with BlowMode True. The build button opens the
        ' same class with False.
        Assert.True(p.BlowMode)
        ' 1000 + 2 selects hex side 2 (SE), the bridge at (6,5).
        TestGame.ClickArea(game, p, 1000 + 2)
        TestGame.ClickPart(game, p, "Click to blow the bridge")

        Assert.Null(TestGame.Win(Of PopupBridgeWindowClass)(game))
        ' Both halves of the bridge are cleared, and the lowest AP among unit 2's subformations
        ' ends at 50.
        Assert.False(game.Data.MapObj(0).HexObj(6, 5).Bridge(2))
        Assert.False(game.Data.MapObj(0).HexObj(7, 5).Bridge(5))
        Assert.Equal(50, game.HandyFunctionsObj.GetLowestAp(2))
        ' The result is not shown by the popup. It is left in the bar's form3_ fields, with 35
        ' marking a blow, for the bar's timer to pick up.
        Assert.True(bar.form3_returnInstruction)
        Assert.Equal(35, bar.form3_data1)
        Assert.True(bar.form3_orderResult.OK)

        ' Carrying out the timer's return opens message popup mode 5 with the outcome. The flag is
        ' cleared, so the result is reported once.
        game.FormRef.Screeny.DoCommands(bar, bar.handleTimer())
        Assert.False(bar.form3_returnInstruction)
        Dim m As PopupMessageWindowClass = TestGame.Win(Of PopupMessageWindowClass)(game)
        Assert.Equal(5, m.Mode)
        Dim title As String = "", text As String = ""
        m.GetContent(title, text)
        Assert.True(text.Contains("has been blown"), text)
    End Sub

    <Fact>
    Public Sub BlowBridgeNeedsEngineersAnd50AP()
        Dim game As GameClass = EngineerAtBridge()
        Dim p As PopupBridgeWindowClass = OpenPopup(Of PopupBridgeWindowClass)(game, 2, "Click to blow a bridge")
        ' SFList(0) holds the 20 tanks. At 49 AP the unit's lowest AP falls below the 50 an
        ' attempt needs.
        game.Data.SFObj(game.Data.UnitObj(2).SFList(0)).Ap = 49
        TestGame.ClickArea(game, p, 1000 + 2)
        Assert.True(GreyedTips(p).Contains("You need at least 50 Action Pts for an attempt."), GreyedTips(p))
        game.Data.SFObj(game.Data.UnitObj(2).SFList(0)).Ap = 100
        game.Data.SFTypeObj(1).EP = 0
        ' DoRefresh re-evaluates the side already chosen without a new click. With EP 0 on type 1,
        ' no subformation counts as an engineer.
        p.DoRefresh()
        Assert.True(GreyedTips(p).Contains("Unit does not have capability to blow bridge."), GreyedTips(p))
        ' Neither refusal touched the bridge.
        Assert.True(game.Data.MapObj(0).HexObj(6, 5).Bridge(2))
    End Sub

    <Fact>
    Public Sub BuildBridgeSpendsEPAndReopensPopup5()
        Dim game As GameClass = EngineerAtBridge()
        game.Data.MapObj(0).HexObj(7, 4).Regime = 0
        Dim p As PopupBridgeWindowClass = OpenPopup(Of PopupBridgeWindowClass)(game, 2, "Click to build bridge [R]")
        Dim bar As RightSideBar = TestGame.Win(Of RightSideBar)(game)
        Assert.False(p.BlowMode)
        ' NE (side 1) leads to (7,4), now own ground; 50 EP of the unit's 60.
        TestGame.ClickArea(game, p, 1000 + 1)
        TestGame.ClickPart(game, p, "Click to build the bridge")
        ' A built bridge is set on both hexes, side 1 of (6,5) and side 4 of (7,4). It costs 50 of
        ' the 60 EP, leaving 10, and 36 in form3_data1 marks a build for the timer.
        Assert.True(game.Data.MapObj(0).HexObj(6, 5).Bridge(1))
        Assert.True(game.Data.MapObj(0).HexObj(7, 4).Bridge(4))
        Assert.Equal(10, game.HandyFunctionsObj.GetUnitEP(2))
        Assert.Equal(36, bar.form3_data1)

        ' As with blowing, the message appears only once the bar's timer runs.
        game.FormRef.Screeny.DoCommands(bar, bar.handleTimer())
        Dim m As PopupMessageWindowClass = TestGame.Win(Of PopupMessageWindowClass)(game)
        Dim title As String = "", text As String = ""
        m.GetContent(title, text)
        Assert.Equal("The bridge has been built for 50 EP.", text)
    End Sub

    <Fact>
    Public Sub BuildBridgeIsRefusedTowardsAnEnemyHexAndWithTooFewEP()
        Dim game As GameClass = EngineerAtBridge()
        game.Data.MapObj(0).HexObj(7, 4).Regime = 0
        ' The bridge at SE is gone and its far bank (7,5) is Borovian.
        game.Data.MapObj(0).HexObj(7, 5).Regime = 1
        ' Both halves are cleared so that side 2 becomes a site to build on. It is then refused
        ' because (7,5) belongs to regime 1.
        game.Data.MapObj(0).HexObj(6, 5).Bridge(2) = False
        game.Data.MapObj(0).HexObj(7, 5).Bridge(5) = False
        Dim p As PopupBridgeWindowClass = OpenPopup(Of PopupBridgeWindowClass)(game, 2, "Click to build bridge [R]")
        TestGame.ClickArea(game, p, 1000 + 2)
        Assert.True(GreyedTips(p).Contains("The other side of the river is an enemy hex."), GreyedTips(p))
        ' At 40 EP, below the 50 a build costs, the friendly side 1 is refused for EP instead.
        game.Data.SFObj(game.Data.UnitObj(2).SFList(1)).EP = 40
        TestGame.ClickArea(game, p, 1000 + 1)
        Assert.True(GreyedTips(p).Contains("Unit does not have the 50 EP required."), GreyedTips(p))
        Assert.False(game.Data.MapObj(0).HexObj(6, 5).Bridge(1))
    End Sub

    <Fact>
    Public Sub BattlegroupFormsAndScrapsBack()
        Dim game As GameClass = TestGame.Start()
        Dim p As PopupBattlegroupWindowClass = OpenPopup(Of PopupBattlegroupWindowClass)(game, 1, "Click to create Battlegroup, Scrap or Transfer")
        ' Unit 1's subformations are 2 and 3. 1000 + 3 selects subformation 3 to split off.
        TestGame.ClickArea(game, p, 1000 + 3)
        TestGame.ClickPart(game, p, "Form a battlegroup of the selected subformation")
        ' UnitCounter is the last unit index. The new battlegroup takes index 8, holds
        ' subformation 3 alone, and stands on unit 1's hex (5,3).
        Assert.Equal(8, game.Data.UnitCounter)
        Assert.True(game.HandyFunctionsObj.CheckIsBattlegroup(8))
        Assert.Equal("3", String.Join(", ", game.Data.UnitObj(8).SFList))
        Assert.Equal("2", String.Join(", ", game.Data.UnitObj(1).SFList))
        Assert.True(Array.IndexOf(game.Data.MapObj(0).HexObj(5, 3).UnitList, 8) > -1)
        ' The division keeps its last subformation.
        TestGame.ClickArea(game, p, 1000 + 2)
        ' 1000 + 2 selects the remaining subformation, and 1000000 + 8 makes the battlegroup the
        ' target. Moving the last subformation away is refused.
        TestGame.ClickArea(game, p, 1000000 + 8)
        Assert.True(GreyedTips(p).Contains("The unit must keep at least one subformation."), GreyedTips(p))
        TestGame.ClickPart(game, p, "Close")

        ' The popup is reopened on the battlegroup itself, and 1000000 + 1 names unit 1 to receive
        ' its troops.
        p = OpenPopup(Of PopupBattlegroupWindowClass)(game, 8, "Click to create Battlegroup, Scrap or Transfer")
        TestGame.ClickArea(game, p, 1000000 + 1)
        TestGame.ClickPart(game, p, "Scrap this battlegroup: its troops go to the selected unit")
        ' Scrapping removes unit 8 (UnitCounter back to 7) and appends subformation 3 to unit 1's
        ' list. The selection then moves to unit 1.
        Assert.Equal(7, game.Data.UnitCounter)
        Assert.Equal("2, 3", String.Join(", ", game.Data.UnitObj(1).SFList))
        Assert.Equal(1, game.EditObj.UnitSelected)
    End Sub

    <Fact>
    Public Sub BattlegroupTransfersASubformationToAUnitOfTheHex()
        Dim game As GameClass = TestGame.Start()
        ' Unit 3 is moved onto unit 1's hex so it is a transfer target. The moved subformation is
        ' appended after unit 3's own 6 and 7.
        Place(game, 3, 5, 3)
        Dim p As PopupBattlegroupWindowClass = OpenPopup(Of PopupBattlegroupWindowClass)(game, 1, "Click to create Battlegroup, Scrap or Transfer")
        TestGame.ClickArea(game, p, 1000 + 3)
        TestGame.ClickArea(game, p, 1000000 + 3)
        TestGame.ClickPart(game, p, "Move the selected subformation to the selected unit")
        Assert.Equal("2", String.Join(", ", game.Data.UnitObj(1).SFList))
        Assert.Equal("6, 7, 3", String.Join(", ", game.Data.UnitObj(3).SFList))
    End Sub

    <Fact>
    Public Sub AutoMoveCancelClearsTheDestination()
        Dim game As GameClass = TestGame.Start()
        ' A destination is set beforehand so that the popup offers the clear button. Once cleared,
        ' the button is no longer there.
        game.Data.UnitObj(1).autoMoveX = 8
        game.Data.UnitObj(1).autoMoveY = 3
        Dim p As PopupAutoMoveWindowClass = OpenPopup(Of PopupAutoMoveWindowClass)(game, 1, "Click to go to the auto movement popup")
        TestGame.ClickPart(game, p, "Clear the unit's auto-move destination")
        Assert.Equal(-1, game.Data.UnitObj(1).autoMoveX)
        Assert.Equal(-1, game.Data.UnitObj(1).autoMoveY)
        Assert.Equal(-1, TestGame.FindPart(p, "Clear the unit's auto-move destination"))
    End Sub
End Class
