''' <summary>
''' The scenario's AI hooks (CustomDC2AICalls) as the AI stand-in DC2AIClass calls them on the
''' sample's AI regime (1, Borovia): the garrison thresholds, the fuel top-up and the strategic
''' reserve weights.
''' </summary>
Public Class AITests
    Private Shared Function RunAI(ByVal game As GameClass) As DC2AIClass
        Dim ai As New DC2AIClass(game)
        ai.RunTurn(1)
        Return ai
    End Function

    <Fact>
    Public Sub GarrisonThresholdsFollowTheMapsVPHexesAgainstTheAIsUnits()
        Dim game As GameClass = TestGame.Start()
        ' VP hexes 2, 5, 10 and 20 against Borovia's 4 units: only the 10 VP tier is scarce enough.
        Dim ai As DC2AIClass = RunAI(game)
        Assert.Equal(10, ai.VAR_GARRISON_RULE1_MIN_VP)
        Assert.Equal(10, ai.VAR_GARRISON_RULE1_MAX_ENEMY_DISTANCE)
        Assert.Equal(0, ai.VAR_GARRISON_RULE2_MIN_VP)
        Assert.Equal(0, ai.VAR_GARRISON_RULE2_MAX_ENEMY_DISTANCE)
        Assert.Equal(0, ai.VAR_FORTRESSMODE_MIN_VP)

        ' Without the 2 and 5 VP hexes, rule 1 takes every VP hex and rule 2 the 5 VP tier.
        game.Data.MapObj(0).HexObj(2, 5).VP = 0
        game.Data.MapObj(0).HexObj(8, 2).VP = 0
        ai = RunAI(game)
        Assert.Equal(2, ai.VAR_GARRISON_RULE1_MIN_VP)
        Assert.Equal(10, ai.VAR_GARRISON_RULE1_MAX_ENEMY_DISTANCE)
        Assert.Equal(5, ai.VAR_GARRISON_RULE2_MIN_VP)
        Assert.Equal(16, ai.VAR_GARRISON_RULE2_MAX_ENEMY_DISTANCE)

        ' A unit off the map does not count: with 3 units rule 1 reaches 8 hexes, rule 2 none.
        game.Data.UnitObj(7).X = -1
        ai = RunAI(game)
        Assert.Equal(2, ai.VAR_GARRISON_RULE1_MIN_VP)
        Assert.Equal(8, ai.VAR_GARRISON_RULE1_MAX_ENEMY_DISTANCE)
        Assert.Equal(0, ai.VAR_GARRISON_RULE2_MIN_VP)
    End Sub

    <Fact>
    Public Sub RuleVar602KeepsTheGarrisonSettings()
        Dim game As GameClass = TestGame.Start()
        game.Data.RuleVar(602) = 1
        Dim ai As New DC2AIClass(game)
        ai.VAR_GARRISON_RULE1_MIN_VP = 7
        ai.VAR_GARRISON_RULE1_MAX_ENEMY_DISTANCE = 3
        ai.RunTurn(1)
        Assert.Equal(7, ai.VAR_GARRISON_RULE1_MIN_VP)
        Assert.Equal(3, ai.VAR_GARRISON_RULE1_MAX_ENEMY_DISTANCE)
    End Sub

    <Fact>
    Public Sub FuelIsToppedUpAtTheAIsOwnedSupplySourcesOnly()
        Dim game As GameClass = TestGame.Start()
        Dim d As DataClass = game.Data
        ' Kessel (a city, a supply source) is Borovia's; Astor Depot (150 fuel) is Astoria's.
        RunAI(game)
        Assert.Equal(4 * (100 + 20), d.LocObj(0).fuel)
        Assert.Equal(150, d.LocObj(1).fuel)
        ' The human regime has the turn again.
        Assert.Equal(0, game.Data.Turn)

        ' A source holding more keeps it; a source of another regime is left alone.
        d.LocObj(0).fuel = 900
        RunAI(game)
        Assert.Equal(900, d.LocObj(0).fuel)
        d.LocObj(0).fuel = 0
        d.MapObj(0).HexObj(9, 5).Regime = 0
        RunAI(game)
        Assert.Equal(0, d.LocObj(0).fuel)
    End Sub

    <Fact>
    Public Sub StrategicReserveWeightsExcludeHQsAndTripleUnitsWithoutBattlegroup()
        Dim game As GameClass = TestGame.Start()
        Dim d As DataClass = game.Data
        Dim ai As DC2AIClass = RunAI(game)
        Dim hooks As CustomDC2AICalls = ai.CustomCalls
        ' The HQ (category 2, a top unit) is out; a division without battlegroup weighs 3.
        Assert.Equal(0.0F, hooks.CustomAllowedAsStrategicReserve(4))
        Assert.Equal(3.0F, hooks.CustomAllowedAsStrategicReserve(5))
        ' In a battlegroup: 1; a historical with two units on the map: 0.1.
        d.HistoricalUnitObj(d.UnitObj(6).Historical).BattleGroup = 0
        Assert.Equal(1.0F, hooks.CustomAllowedAsStrategicReserve(6))
        d.UnitObj(7).Historical = d.UnitObj(6).Historical
        Assert.Equal(0.1F, hooks.CustomAllowedAsStrategicReserve(6), 5)

        ' The reserve is a tenth of the units times 2, or times 1 with zone type 1.
        Assert.Equal(2, hooks.CustomStrategicReserveMultiplier())
        ai.VAR_ZONES_TYPE = 1
        Assert.Equal(1, hooks.CustomStrategicReserveMultiplier())
    End Sub
End Class
