Public Class RulesTests
    <Fact>
    Public Sub ReconLevelsAndVisibilityUnderFogOfWar()
        Dim game As GameClass = TestGame.Start()
        Dim hf As HandyFunctionsClass = game.HandyFunctionsObj
        Assert.True(game.Data.FOWOn)
        ' Own units are fully known; the enemy across the river is unseen.
        Assert.Equal(3, hf.GetReconMinusHide(1, 0).x)
        Assert.Equal(0, hf.CanWeSeeUnit(5, 0))
        Assert.False(hf.VisibleEnemyUnitsInHex(8, 4, 0, 0))
        Assert.False(hf.VisibleEnemyUnitsInOrAroundHEx(8, 3, 0, 0))

        ' Unit 1 (recon 30) moves next to unit 5 on plain: 30 is above the spot level RuleVar(55) = 25
        ' and below full recon RuleVar(56) = 100, so level 2 with 5 points above the spot level.
        MoveUnit(game, 1, 7, 3)
        Dim c As Coordinate = hf.GetReconMinusHide(5, 0)
        Assert.Equal(2, c.x)
        Assert.Equal(5, c.y)
        Assert.True(hf.VisibleEnemyUnitsInHex(8, 4, 0, 0))
        Assert.True(hf.VisibleEnemyUnitsInOrAroundHEx(8, 3, 0, 0))
        ' On hills (hide 10) the same unit is only spotted.
        MoveUnit(game, 5, 8, 3)
        Assert.Equal(1, hf.GetReconMinusHide(5, 0).x)
        ' Without fog of war everything is known.
        game.Data.FOWOn = False
        Assert.Equal(3, hf.CanWeSeeUnit(7, 0))
    End Sub

    <Fact>
    Public Sub HexNeighboursAndDistanceAtTheMapEdges()
        Dim game As GameClass = TestGame.Start()
        Dim hf As HandyFunctionsClass = game.HandyFunctionsObj
        ' Top-left corner (even column): up and both left-hand sides are off the map.
        Assert.False(hf.HexNeighbour(0, 0, 0, 1).onmap)
        Assert.False(hf.HexNeighbour(0, 0, 0, 6).onmap)
        Assert.False(hf.HexNeighbour(0, 0, 0, 5).onmap)
        Dim c As Coordinate = hf.HexNeighbour(0, 0, 0, 3)
        Assert.True(c.onmap)
        Assert.Equal(1, c.x) : Assert.Equal(0, c.y)
        ' Bottom-right corner (odd column, shifted down): down, both right-hand sides and left-down are off.
        Assert.False(hf.HexNeighbour(11, 9, 0, 4).onmap)
        Assert.False(hf.HexNeighbour(11, 9, 0, 3).onmap)
        Assert.False(hf.HexNeighbour(11, 9, 0, 5).onmap)
        c = hf.HexNeighbour(11, 9, 0, 6)
        Assert.True(c.onmap)
        Assert.Equal(10, c.x) : Assert.Equal(9, c.y)
        ' Every neighbour is one step away, in odd and even columns.
        For Each hx As Integer In {4, 5}
            For d As Integer = 1 To 6
                c = hf.HexNeighbour(hx, 4, 0, d)
                Assert.Equal(1, hf.Distance(hx, 4, 0, c.x, c.y, 0))
            Next
        Next
        Assert.Equal(15, hf.Distance(0, 0, 0, 11, 9, 0))
        Assert.Equal(9, hf.Distance(11, 0, 0, 11, 9, 0))
        Assert.Equal(0, hf.Distance(3, 4, 0, 3, 4, 0))
    End Sub

    <Fact>
    Public Sub HQChainFollowsSuperiorsAndStopsOnALoop()
        Dim game As GameClass = TestGame.Start()
        Dim hf As HandyFunctionsClass = game.HandyFunctionsObj
        Assert.True(hf.IsUnitInHQChain(1, 0))
        Assert.True(hf.IsUnitInHQChain(5, 4))
        Assert.False(hf.IsUnitInHQChain(5, 0))
        Assert.False(hf.IsUnitInHQChain(0, 0))
        Assert.False(hf.IsUnitInHQChain(0, 1))
        ' Indirect: unit 2 under unit 1 under HQ 0.
        game.Data.UnitObj(2).HQ = 1
        Assert.True(hf.IsUnitInHQChain(2, 0))
        ' A loop in the data (0 under 1 under 0) ends the walk.
        game.Data.UnitObj(0).HQ = 1
        Assert.False(hf.IsUnitInHQChain(2, 4))
    End Sub

    <Fact>
    Public Sub LowestApAndMarchMode()
        Dim game As GameClass = TestGame.Start()
        Dim hf As HandyFunctionsClass = game.HandyFunctionsObj
        Assert.Equal(100, hf.GetLowestAp(1))
        game.Data.SFObj(3).Ap = 40
        Assert.Equal(40, hf.GetLowestAp(1))

        ' March mode costs 25 AP from every subformation, once.
        game.ProcessingObj.GoToMarchMode(1)
        Assert.Equal(1, game.Data.UnitObj(1).moveMode)
        Assert.Equal(75, game.Data.SFObj(2).Ap)
        Assert.Equal(15, hf.GetLowestAp(1))
        game.ProcessingObj.GoToMarchMode(1)
        Assert.Equal(75, game.Data.SFObj(2).Ap)
        ' Below 25 AP nothing happens.
        game.Data.SFObj(5).Ap = 20
        game.ProcessingObj.GoToMarchMode(2)
        Assert.Equal(0, game.Data.UnitObj(2).moveMode)
        Assert.Equal(100, game.Data.SFObj(4).Ap)
    End Sub

    <Fact>
    Public Sub LandAttackEligibility()
        Dim game As GameClass = TestGame.Start()
        Dim hf As HandyFunctionsClass = game.HandyFunctionsObj
        MoveUnit(game, 1, 6, 3)
        ' Across the river into Borovian land (7,3): allowed with all troops able.
        Dim r As OrderResult = hf.CanDoLandAttack2(1, Hex(7, 3))
        Assert.True(r.OK)
        Assert.Equal(100, r.Data)
        ' Own land, a hex two steps away, and the sea are not targets.
        Assert.False(hf.CanDoLandAttack2(1, Hex(6, 2)).OK)
        Assert.False(hf.CanDoLandAttack2(1, Hex(8, 4)).OK)
        MoveUnit(game, 0, 1, 4)
        Assert.False(hf.CanDoLandAttack2(0, Hex(0, 4)).OK)
        ' Only the side on turn attacks: Borovia's unit 5 next to unit 1's hex cannot.
        MoveUnit(game, 5, 7, 3)
        Assert.False(hf.CanDoLandAttack2(5, Hex(6, 3)).OK)
        ' Data is the share of the power that still has AP: the trucks (6 x 1) are out of it.
        game.Data.SFObj(3).Ap = 0
        r = hf.CanDoLandAttack2(1, Hex(7, 3))
        Assert.True(r.OK)
        Assert.Equal(90, r.Data)
        game.Data.SFObj(2).Ap = 0
        Assert.False(hf.CanDoLandAttack2(1, Hex(7, 3)).OK)
    End Sub

    <Fact>
    Public Sub TransportAndBridgeChecks()
        Dim game As GameClass = TestGame.Start()
        Dim hf As HandyFunctionsClass = game.HandyFunctionsObj
        ' Unit 1's trucks carry 60 against its 48 own weight; the armour has no trucks.
        Assert.True(hf.CanTransport(1))
        Assert.False(hf.CanTransport(2))

        ' The bridge at (6,5)/(7,5): only from an own bank.
        Assert.True(hf.CanWeBlowBridge(6, 5, 0))
        Assert.True(hf.CanWeBlowBridge(7, 5, 0))
        game.Data.MapObj(0).HexObj(7, 5).Regime = 1
        Assert.False(hf.CanWeBlowBridge(7, 5, 0))
        Assert.False(hf.CanWeBlowBridge(5, 5, 0))
        Assert.False(hf.CanWeBlowBridge(12, 5, 0))

        ' Without engineers: no demolition points, no infrastructure work.
        game.Data.SFTypeObj(1).EP = 0
        game.Data.SFObj(5).EP = 0
        Assert.Equal(0, hf.GetBlowBridgePts(1))
        Assert.False(hf.CanUnitInfra(1))
        game.Data.SFTypeObj(1).EP = 5
        Assert.Equal(60, hf.GetBlowBridgePts(1))
        game.Data.SFObj(2).EP = 10
        Assert.Equal(10, hf.GetUnitEP(1))
        Assert.True(hf.CanUnitInfra(1))
    End Sub

    Private Function Hex(ByVal x As Integer, ByVal y As Integer) As Coordinate
        Dim c As New Coordinate
        c.x = x : c.y = y : c.map = 0 : c.onmap = True
        Return c
    End Function

    ' Puts the unit on hex (x, y) of map 0, in the hexes' unit lists too.
    Private Sub MoveUnit(ByVal game As GameClass, ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer)
        Dim u As UnitClass = game.Data.UnitObj(unr)
        game.Data.MapObj(0).HexObj(u.X, u.Y).RemoveUnitList(unr)
        u.X = x : u.Y = y
        game.Data.MapObj(0).HexObj(x, y).AddUnitList(unr)
    End Sub
End Class
