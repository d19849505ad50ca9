''' <summary>
''' Supplies the per-game hooks that the AI in DC2AIClass consults, and almost all of them return a
''' fixed neutral value (1, 0, True, False, or their input unchanged). Only four do real work.
''' CustomAfterInitialization raises fuel at the current regime's supply sources.
''' CustomAllowedAsStrategicReserve weights a unit for reserve duty. CustomRuleInitVars, through
''' CustomRuleInitVars_Gar, derives garrison and fortress thresholds from how many victory-point
''' hexes the map has compared with the regime's unit count. These methods read the shared game data
''' and write settings on the ai instance, so VAR_ZONES_TYPE must be set on ai before
''' CustomRuleInitVars runs.
''' </summary>
Public Class CustomDC2AICalls
    ''' <summary>
    ''' Set once by the constructor; the init-vars methods read VAR_ZONES_TYPE from it and write
    ''' their thresholds back onto it.
    ''' </summary>
    Public ai As DC2AIClass

    Sub New(ByRef tai As DC2AIClass)
        ai = tai

    End Sub

#Region "fixed calls"

    Public Function TargetRegimeRelationIsActuallyNotWar(ByVal regnr As Integer, ByVal targetregnr As Integer, Optional ByVal isMove As Boolean = False) As Boolean
        Return False
    End Function

    Public Function CustomStrategicReserveMultiplier() As Integer
        ' Zone type 1 gives multiplier 1; every other zone type gives 2.
        If ai.VAR_ZONES_TYPE = 1 Then Return 1
        Return 2

    End Function

    ''' <summary>
    ''' Passes the help-combat value through unchanged for any regime.
    ''' </summary>
    Public Function CustomHelpCombatModifier(ByVal tHelpCombat As Integer, ByVal forRegimeNr As Integer) As Integer
        Return tHelpCombat

    End Function


    Public Function CustomRuleInitFrontlines_UnitRatioWeightModifier(ByVal unr As Integer) As Single
        Return 1

    End Function

    Public Function CustomRuleInitFrontlines_MLAalreadySet() As Boolean
        Return False
    End Function

    Public Function CustomStrategicReserveDelegateToFrontline(ByVal phase As Integer) As Boolean
        Return True

    End Function

    Public Function CustomRuleHQtoFrontAssign_AllowHQGroupsWithoutHQ(ByVal unr As Integer) As Boolean
        Return False
    End Function

    Public Function CustomDoStrategicIterations() As Boolean
        Return True
    End Function


    Public Function GetUnitPowerModifier(ByVal unr As Integer) As Single
        Return 1
    End Function

    Public Function HasCustumCalls() As Boolean
        Return True

    End Function

    Public Function StrategicReserveModForUnit(ByVal unr As Integer) As Single
        Return 1

    End Function
    Public Sub CustomAfterInitialization()
        ' Totals Fuel plus FuelRequested over units with PreDef -1 belonging to the regime whose
        ' turn it is. For example, units holding 100+50 and 30+0 give t = 180.
        Dim t As Integer = 0
        For n = 0 To DrawMod.TGame.Data.UnitCounter
            If DrawMod.TGame.Data.UnitObj(n).PreDef = -1 And DrawMod.TGame.Data.UnitObj(n).Regime = DrawMod.TGame.Data.Turn Then
                t = t + DrawMod.TGame.Data.UnitObj(n).FuelRequested + DrawMod.TGame.Data.UnitObj(n).Fuel
            End If

        Next

        ' Each supply-source location on a hex owned by the current regime is raised to at least t
        ' and never lowered. With t = 180, a source holding 200 keeps 200, while one holding 120
        ' becomes 180.
        For a = 0 To DrawMod.TGame.Data.LocCounter
            Dim x As Integer = DrawMod.TGame.Data.LocObj(a).X
            Dim y As Integer = DrawMod.TGame.Data.LocObj(a).Y

            If DrawMod.TGame.Data.MapObj(0).HexObj(x, y).Regime = DrawMod.TGame.Data.Turn Then

                Dim loct As Integer = DrawMod.TGame.Data.LocObj(a).Type

                If DrawMod.TGame.Data.LocTypeObj(loct).isSupplySource Then

                    If t > DrawMod.TGame.Data.LocObj(a).fuel Then
                        DrawMod.TGame.Data.LocObj(a).fuel = t
                    End If
                End If
            End If

        Next

    End Sub
    Public Function CustomRuleHQtoFrontAssign_UnitInCorrectFront_SeeSSHQasSeperateHQ(ByVal unr As Integer) As Boolean
        Return False
    End Function
    Public Function CustomRuleHQtoFrontAssign_AllowHQGroupsWithoutHQ() As Boolean
        Return False
    End Function

    Public Function CustomRuleHQtoFrontAssign_ModifyScore1(ByRef frontlines As AIMatrix, ByRef tempFront As AIFront, ByVal hq As Integer, ByVal sshq As Integer, ByVal curEnm As Integer, ByVal curFr As Integer) As Single
        Return 1
    End Function

    Public Function CustomRuleTheaterModifiers_VpModifier(ByVal x As Integer, ByVal y As Integer) As Single
        Return 1
    End Function

    Public Sub CustomRuleHQtoFrontAssign_CustomScripting_BeforeHqsToFrontAssigns(ByRef hqlist As AIUnitList, ByRef fronts As AIFrontList)

    End Sub

    Public Sub CustomRuleInitFrontlines_ResetMatrixes()

    End Sub
    Public Function CustomRule_MakeFrontsFromDefensiveZones_NoUnitsAssignedNeeded() As Boolean
        Return False
    End Function
    Public Function CustomRuleHQtoFrontAssign_howmanySSHQperDefensiveZone(ByVal defZoneNr As Integer) As Integer
        Return 0
    End Function
    Public Function CustomRuleTheater_MinimalAttackModifier(ByVal x As Integer, ByVal y As Integer, ByVal currentMinimal As Single) As Single
        Return 1
    End Function
    Public Function CustomRuleWorld_ExtraTroopsOnHex(ByVal x As Integer, ByVal y As Integer, ByVal curTroops As Integer) As Integer
        Return 0
    End Function
    Public Function CustomRuleHQToFrontAssign_SetScore(ByVal totalScore As Integer, ByVal score1 As Single, ByVal score2 As Single, ByVal score3 As Single) As Integer
        Return totalScore
    End Function
    Public Function CustomAllowedAsStrategicReserve(ByVal unr As Integer) As Single
        ' Starts at 1, and each later check overrides it in order. Units with more than one
        ' sub-unit drop to 0.1. Temp categories 2, 4 and 5, and top units, drop to 0. Because the
        ' battle-group tripling comes last, a 0 stays 0, 0.1 becomes 0.3 and 1 becomes 3.
        Dim modifier As Single = 1
        If DrawMod.TGame.HandyFunctionsObj.GetHistoricalsSubUnitCount(DrawMod.TGame.Data.UnitObj(unr).Historical) > 1 Then modifier = 0.1
        If DrawMod.TGame.Data.UnitObj(unr).TempCategory = 5 Then modifier = 0
        If DrawMod.TGame.Data.UnitObj(unr).TempCategory = 2 Then modifier = 0
        If DrawMod.TGame.Data.UnitObj(unr).TempCategory = 4 Then modifier = 0
        If DrawMod.TGame.Data.UnitObj(unr).TempTopUnit = True Then modifier = 0
        If DrawMod.TGame.Data.UnitObj(unr).Historical > -1 Then If DrawMod.TGame.Data.HistoricalUnitObj(DrawMod.TGame.Data.UnitObj(unr).Historical).BattleGroup = -1 Then modifier = modifier * 3

        Return modifier
    End Function
    ''' <summary>
    ''' Has no declared return type and returns nothing. The garrison setup runs only while
    ''' RuleVar(602) is below 1, and zone type 1 additionally sets the SSHQ size to 6.
    ''' </summary>
    Public Function CustomRuleInitVars()
        If DrawMod.TGame.Data.RuleVar(602) < 1 Then CustomRuleInitVars_Gar()
        If ai.VAR_ZONES_TYPE = 1 Then
            ai.VAR_SSHQ_SIZE1 = 6
            ai.VAR_ALLOW_OPPORTUNITY_ENCIRCLE = ai.VAR_ALLOW_OPPORTUNITY_ENCIRCLE
            ai.VAR_ALLOW_THREAT_ENCIRCLE = ai.VAR_ALLOW_THREAT_ENCIRCLE
        End If

    End Function
    Public Function CustomRuleInitVars_Gar()
        ' Counts on-map units (X above -1) that belong to the current regime and have PreDef -1;
        ' despite the variable name, this is a unit count.
        Dim hexCount As Integer = 0
        For a = 0 To ai.game.Data.UnitCounter
            If ai.game.Data.UnitObj(a).X > -1 And ai.game.Data.UnitObj(a).Regime = ai.game.Data.Turn AndAlso ai.game.Data.UnitObj(a).PreDef = -1 Then hexCount = hexCount + 1
        Next
        Dim count10 As Integer = 0
        Dim count20 As Integer = 0
        Dim count2 As Integer = 0
        Dim count5 As Integer = 0
        ' Both bounds are inclusive. Each hex falls into exactly one band: 20+, 10–19, 5–9 or 2–4.
        ' count10 therefore excludes 20+ hexes.
        For x = 0 To ai.game.Data.MapObj(0).MapWidth
            For y = 0 To ai.game.Data.MapObj(0).MapHeight
                If ai.game.Data.MapObj(0).HexObj(x, y).VP >= 20 Then
                    count20 = count20 + 1
                ElseIf ai.game.Data.MapObj(0).HexObj(x, y).VP >= 10 Then
                    count10 = count10 + 1
                ElseIf ai.game.Data.MapObj(0).HexObj(x, y).VP >= 5 Then
                    count5 = count5 + 1
                ElseIf ai.game.Data.MapObj(0).HexObj(x, y).VP >= 2 Then
                    count2 = count2 + 1
                End If
            Next
        Next

        ' Every rule starts at 0, so any rule whose branches all fail keeps 0 as its value.
        ai.VAR_GARRISON_RULE1_MIN_VP = 0
        ai.VAR_GARRISON_RULE1_MAX_ENEMY_DISTANCE = 0

        ai.VAR_GARRISON_RULE2_MIN_VP = 0
        ai.VAR_GARRISON_RULE2_MAX_ENEMY_DISTANCE = 0

        ai.VAR_GARRISON_MIN_VP_ALWAYS = 0

        ' Scales the unit count by zone type, and the Integer assignment rounds the result; for
        ' example, 40 units under type 1 give 26.4, which becomes 26.
        If ai.VAR_ZONES_TYPE = 2 Then
            hexCount = hexCount * 1.5
        ElseIf ai.VAR_ZONES_TYPE = 1 Then
            hexCount = hexCount * 0.66
        End If

        Dim setupRuleA As Boolean = False

        ' The first matching band wins: the fewer 2–19 VP hexes there are per unit, the wider the
        ' enemy distance. With hexCount 90, ten or fewer such hexes give min VP 2 and distance 12.
        If count2 + count5 + count10 <= CInt(hexCount / 9) Then
            ai.VAR_GARRISON_RULE1_MIN_VP = 2
            ai.VAR_GARRISON_RULE1_MAX_ENEMY_DISTANCE = 12
            setupRuleA = True
        ElseIf count2 + count5 + count10 <= CInt(hexCount / 7) Then
            ai.VAR_GARRISON_RULE1_MIN_VP = 2
            ai.VAR_GARRISON_RULE1_MAX_ENEMY_DISTANCE = 10
            setupRuleA = True
        ElseIf count2 + count5 + count10 <= CInt(hexCount / 5) Then
            ai.VAR_GARRISON_RULE1_MIN_VP = 2
            ai.VAR_GARRISON_RULE1_MAX_ENEMY_DISTANCE = 8
            setupRuleA = True
        ElseIf count5 + count10 <= CInt(hexCount / 5) Then
            ai.VAR_GARRISON_RULE1_MIN_VP = 5
            ai.VAR_GARRISON_RULE1_MAX_ENEMY_DISTANCE = 12
            setupRuleA = True
        ElseIf count10 <= CInt(hexCount / 5) Then
            ai.VAR_GARRISON_RULE1_MIN_VP = 10
            ai.VAR_GARRISON_RULE1_MAX_ENEMY_DISTANCE = 12
            setupRuleA = True
        End If

        ' Same scheme for the second rule, except that distance is the larger of a floor and a
        ' share of map width. With MapWidth 150, 150/4.5 rounds to 33, and Max(22, 33) gives 33.
        If count5 + count10 <= CInt(hexCount / 11) Then
            ai.VAR_GARRISON_RULE2_MIN_VP = 5
            ai.VAR_GARRISON_RULE2_MAX_ENEMY_DISTANCE = Math.Max(22, CInt(ai.game.Data.MapWidth / 4.5))
            setupRuleA = True
        ElseIf count5 + count10 <= CInt(hexCount / 9) Then
            ai.VAR_GARRISON_RULE2_MIN_VP = 5
            ai.VAR_GARRISON_RULE2_MAX_ENEMY_DISTANCE = Math.Max(18, CInt(ai.game.Data.MapWidth / 5.5))
            setupRuleA = True
        ElseIf count5 + count10 <= CInt(hexCount / 7) Then
            ai.VAR_GARRISON_RULE2_MIN_VP = 5
            ai.VAR_GARRISON_RULE2_MAX_ENEMY_DISTANCE = Math.Max(16, CInt(ai.game.Data.MapWidth / 8))
            setupRuleA = True
        ElseIf count10 <= CInt(hexCount / 11) Then
            ai.VAR_GARRISON_RULE2_MIN_VP = 10
            ai.VAR_GARRISON_RULE2_MAX_ENEMY_DISTANCE = Math.Max(18, CInt(ai.game.Data.MapWidth / 5.5))
            setupRuleA = True
        ElseIf count10 <= CInt(hexCount / 8) Then
            ai.VAR_GARRISON_RULE2_MIN_VP = 10
            ai.VAR_GARRISON_RULE2_MAX_ENEMY_DISTANCE = Math.Max(16, CInt(ai.game.Data.MapWidth / 8))
            setupRuleA = True
        End If

        ' Fortress min VP picks the highest band that is present but rarer than hexCount/35 for
        ' type 2, or hexCount/100 otherwise. If no band qualifies, the value is left untouched.
        ' For example, with hexCount 70 and one 20+ hex, 1 < 2 gives 20.
        If ai.VAR_ZONES_TYPE = 2 Then
            If count20 > 0 And count20 < hexCount / 35 Then
                ai.VAR_FORTRESSMODE_MIN_VP = 20
            ElseIf count10 > 0 And count10 < hexCount / 35 Then
                ai.VAR_FORTRESSMODE_MIN_VP = 10
            ElseIf count5 > 0 And count5 < hexCount / 35 Then
                ai.VAR_FORTRESSMODE_MIN_VP = 5
            End If
        Else
            ' These caps run after the rule-2 branches, so for non-type-2 zones even the 22 floor
            ' ends up as 20.
            If ai.VAR_GARRISON_RULE2_MAX_ENEMY_DISTANCE > 20 Then ai.VAR_GARRISON_RULE2_MAX_ENEMY_DISTANCE = 20

            If ai.VAR_GARRISON_RULE1_MAX_ENEMY_DISTANCE > 10 Then ai.VAR_GARRISON_RULE1_MAX_ENEMY_DISTANCE = 10

            If count20 > 0 And count20 < hexCount / 100 Then
                ai.VAR_FORTRESSMODE_MIN_VP = 20
            ElseIf count10 > 0 And count10 < hexCount / 100 Then
                ai.VAR_FORTRESSMODE_MIN_VP = 10
            ElseIf count5 > 0 And count5 < hexCount / 100 Then
                ai.VAR_FORTRESSMODE_MIN_VP = 5
            End If

        End If

    End Function


#End Region
End Class
