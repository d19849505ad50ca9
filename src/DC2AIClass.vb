''' <summary>
''' A plain stand-in for the AI engine, which is not in the source: the real engine (front lines,
''' theaters, HQ assignment, move planning) would outgrow all its callers. It holds the AI settings
''' (VAR_*) that the scenario hooks in CustomDC2AICalls read and write, and RunTurn plays an AI
''' regime's turn through those hooks (when HasCustumCalls()) in the order their names give, acting
''' on their answers in the plainest way: it sets the settings, lets the hooks top up the fuel,
''' lists the enemies, the strategic reserve, the fronts and the HQs assigned to them, the attack
''' targets and the hexes to garrison. It moves no unit.
''' </summary>
Public Class DC2AIClass
    Public game As GameClass
    Public CustomCalls As CustomDC2AICalls
    Public RegimeNr As Integer = -1

    ' The settings the hooks read and write. 0 turns a garrison or fortress rule off.
    ' Zone type: 1 and 2 are the two zone layouts the hooks tell apart, 0 none.
    Public VAR_ZONES_TYPE As Integer = 0
    ' Size of a super-HQ group (zone type 1 sets 6).
    Public VAR_SSHQ_SIZE1 As Integer = 4
    Public VAR_ALLOW_OPPORTUNITY_ENCIRCLE As Boolean = True
    Public VAR_ALLOW_THREAT_ENCIRCLE As Boolean = True
    ' An own hex with at least MIN_VP gets a garrison when an enemy unit is within MAX_ENEMY_DISTANCE.
    Public VAR_GARRISON_RULE1_MIN_VP As Integer = 0
    Public VAR_GARRISON_RULE1_MAX_ENEMY_DISTANCE As Integer = 0
    Public VAR_GARRISON_RULE2_MIN_VP As Integer = 0
    Public VAR_GARRISON_RULE2_MAX_ENEMY_DISTANCE As Integer = 0
    ' An own hex with at least this VP always gets a garrison.
    Public VAR_GARRISON_MIN_VP_ALWAYS As Integer = 0
    ' An own hex with at least this VP is held as a fortress.
    Public VAR_FORTRESSMODE_MIN_VP As Integer = 0
    ' Attack odds (own power against the hex's) a target needs, before the theater hook's multiplier.
    Public VAR_MINIMAL_ATTACK_ODDS As Single = 2

    ' Own units up to this many hexes from a front hex hold that front.
    Public VAR_FRONT_DEPTH As Integer = 2

    ' What the turn worked out.
    Public EnemyRegime() As Boolean = New Boolean() {}
    Public UnitPower() As Single = New Single() {}
    Public StrategicReserve As New AIUnitList
    Public FrontLines As AIMatrix
    Public Fronts As New AIFrontList
    Public HQList As New AIUnitList
    Public TheaterValue As AIMatrix
    Public GarrisonHexes As AIMatrix
    Public AttackTargetCounter As Integer = -1
    Public AttackTarget() As Coordinate = New Coordinate() {}

    Private hooks As Boolean

    Public Sub New(ByVal tGame As GameClass)
        game = tGame
        CustomCalls = New CustomDC2AICalls(Me)
    End Sub

    ''' <summary>
    ''' Plays regime regnr's turn: the settings (CustomRuleInitVars) and the fuel top-up
    ''' (CustomAfterInitialization), the enemies (TargetRegimeRelationIsActuallyNotWar), the strategic
    ''' reserve, the fronts, the HQs to fronts, the theater (VP values, attack targets), the garrisons
    ''' and the reserves handed to the fronts. Data.Turn is regnr meanwhile (the hooks read it).
    ''' </summary>
    Public Sub RunTurn(ByVal regnr As Integer)
        Dim oldTurn As Integer = game.Data.Turn
        RegimeNr = regnr
        game.Data.Turn = regnr
        hooks = CustomCalls.HasCustumCalls()

        If hooks Then
            CustomCalls.CustomRuleInitVars()
            CustomCalls.CustomAfterInitialization()
        End If
        SetEnemies()
        SetUnits()
        If (Not hooks) OrElse CustomCalls.CustomDoStrategicIterations() Then
            SetStrategicReserve()
        End If
        InitFrontlines()
        AssignHQsToFronts()
        SetTheater()
        SetGarrisons()
        DelegateReserves()

        game.Data.Turn = oldTurn
    End Sub

    Private Function OwnUnit(ByVal u As Integer) As Boolean
        Dim un As UnitClass = game.Data.UnitObj(u)
        Return un.Regime = RegimeNr AndAlso un.PreDef = -1 AndAlso un.X > -1 AndAlso un.Map = 0
    End Function

    Private Function EnemyUnit(ByVal u As Integer) As Boolean
        Dim un As UnitClass = game.Data.UnitObj(u)
        If un.PreDef > -1 Or un.X < 0 Or un.Map <> 0 Then Return False
        If un.Regime < 0 Or un.Regime > EnemyRegime.GetUpperBound(0) Then Return False
        Return EnemyRegime(un.Regime)
    End Function

    ''' <summary>A regime is an enemy when hostile and the hook does not call the relation "not war".</summary>
    Private Sub SetEnemies()
        ReDim EnemyRegime(Math.Max(game.Data.RegimeCounter, 0))
        For r As Integer = 0 To game.Data.RegimeCounter
            If r <> RegimeNr AndAlso game.HandyFunctionsObj.IsHostileNotSelf(RegimeNr, r) Then
                EnemyRegime(r) = True
                If hooks AndAlso CustomCalls.TargetRegimeRelationIsActuallyNotWar(RegimeNr, r) Then EnemyRegime(r) = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each own unit's category (2 HQ, 1 the others), whether it is a top HQ, and its power: its
    ''' power points times GetUnitPowerModifier.
    ''' </summary>
    Private Sub SetUnits()
        ReDim UnitPower(Math.Max(game.Data.UnitCounter, 0))
        For u As Integer = 0 To game.Data.UnitCounter
            Dim un As UnitClass = game.Data.UnitObj(u)
            If un.Regime = RegimeNr AndAlso un.PreDef = -1 Then
                If un.IsHQ Then un.TempCategory = 2 Else un.TempCategory = 1
                un.TempTopUnit = un.IsHQ AndAlso un.HQ = -1
            End If
            Dim m As Single = 1
            If hooks Then m = CustomCalls.GetUnitPowerModifier(u)
            UnitPower(u) = game.HandyFunctionsObj.GetPowerPtsAbsolute(u) * m
        Next
    End Sub

    ''' <summary>
    ''' The strategic reserve: own units on the map weighted by CustomAllowedAsStrategicReserve times
    ''' StrategicReserveModForUnit (0 excludes), the strongest weighted first, as many as a tenth of
    ''' the own units times CustomStrategicReserveMultiplier (rounded up).
    ''' </summary>
    Private Sub SetStrategicReserve()
        StrategicReserve = New AIUnitList
        Dim cand As New AIUnitList
        Dim own As Integer = 0
        For u As Integer = 0 To game.Data.UnitCounter
            If OwnUnit(u) Then
                own += 1
                Dim w As Single = 1
                If hooks Then w = CustomCalls.CustomAllowedAsStrategicReserve(u) * CustomCalls.StrategicReserveModForUnit(u)
                If w > 0 Then cand.Add(u, w * Math.Max(UnitPower(u), 1))
            End If
        Next
        Dim mult As Integer = 1
        If hooks Then mult = CustomCalls.CustomStrategicReserveMultiplier()
        Dim size As Integer = CInt(Math.Ceiling(own * mult / 10.0))
        Dim taken(cand.Counter) As Boolean
        For n As Integer = 1 To Math.Min(size, cand.Counter + 1)
            Dim best As Integer = -1
            For i As Integer = 0 To cand.Counter
                If Not taken(i) AndAlso (best = -1 OrElse cand.Weight(i) > cand.Weight(best)) Then best = i
            Next
            taken(best) = True
            StrategicReserve.Add(cand.Unr(best), cand.Weight(best))
        Next
    End Sub

    ''' <summary>
    ''' The fronts: every own hex of map 0 bordering a hex of an enemy regime belongs to the front
    ''' facing that regime (FrontLines holds front number + 1), unless the hook says the main lines
    ''' are already set. Own troops are the power of the own units up to VAR_FRONT_DEPTH hexes from
    ''' the front (times the ratio weight hook), enemy troops the power on the bordering enemy hexes plus the hook's extra
    ''' troops. A front without own troops is kept only when the hook says no units are needed.
    ''' </summary>
    Private Sub InitFrontlines()
        Dim m As MapClass = game.Data.MapObj(0)
        FrontLines = New AIMatrix(m.MapWidth, m.MapHeight)
        Fronts = New AIFrontList
        If hooks Then CustomCalls.CustomRuleInitFrontlines_ResetMatrixes()
        If hooks AndAlso CustomCalls.CustomRuleInitFrontlines_MLAalreadySet() Then Return

        Dim counted As New AIMatrix(m.MapWidth, m.MapHeight)
        For x As Integer = 0 To m.MapWidth
            For y As Integer = 0 To m.MapHeight
                If m.HexObj(x, y).Regime = RegimeNr Then
                    For d As Integer = 1 To 6
                        Dim c As Coordinate = game.HandyFunctionsObj.HexNeighbour(x, y, 0, d)
                        If c.onmap Then
                            Dim r2 As Integer = m.HexObj(c.x, c.y).Regime
                            If r2 >= 0 AndAlso r2 <= EnemyRegime.GetUpperBound(0) AndAlso EnemyRegime(r2) Then
                                Dim f As Integer = Fronts.FindEnemy(r2)
                                If f = -1 Then
                                    Dim nf As New AIFront
                                    nf.EnemyRegime = r2
                                    Fronts.Add(nf)
                                    f = Fronts.Counter
                                End If
                                If FrontLines.Value(x, y) = 0 Then
                                    FrontLines.Value(x, y) = f + 1
                                    Fronts.Front(f).HexCount += 1
                                End If
                                If counted.Value(c.x, c.y) = 0 Then
                                    counted.Value(c.x, c.y) = 1
                                    Dim troops As Single = HexTroops(c.x, c.y, False)
                                    If hooks Then troops += CustomCalls.CustomRuleWorld_ExtraTroopsOnHex(c.x, c.y, CInt(troops))
                                    Fronts.Front(f).EnemyTroops += troops
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        Next

        For f As Integer = 0 To Fronts.Counter
            For u As Integer = 0 To game.Data.UnitCounter
                If OwnUnit(u) AndAlso FrontDistance(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y, f) <= VAR_FRONT_DEPTH Then
                    Dim w As Single = 1
                    If hooks Then w = CustomCalls.CustomRuleInitFrontlines_UnitRatioWeightModifier(u)
                    Fronts.Front(f).OwnTroops += UnitPower(u) * w
                End If
            Next
        Next
        Dim kept As New AIFrontList
        For f As Integer = 0 To Fronts.Counter
            If Fronts.Front(f).OwnTroops > 0 OrElse (hooks AndAlso CustomCalls.CustomRule_MakeFrontsFromDefensiveZones_NoUnitsAssignedNeeded()) Then
                kept.Add(Fronts.Front(f))
            End If
        Next
        For x As Integer = 0 To m.MapWidth
            For y As Integer = 0 To m.MapHeight
                Dim f As Integer = FrontLines.Value(x, y) - 1
                If f > -1 Then
                    FrontLines.Value(x, y) = 0
                    For k As Integer = 0 To kept.Counter
                        If kept.Front(k).EnemyRegime = Fronts.Front(f).EnemyRegime Then FrontLines.Value(x, y) = k + 1
                    Next
                End If
            Next
        Next
        Fronts = kept
    End Sub

    ''' <summary>Power of the own (or enemy) units on the hex; own units times the ratio weight hook.</summary>
    Private Function HexTroops(ByVal x As Integer, ByVal y As Integer, ByVal ownSide As Boolean) As Single
        Dim h As HexClass = game.Data.MapObj(0).HexObj(x, y)
        Dim t As Single = 0
        For i As Integer = 0 To h.UnitCounter
            Dim u As Integer = h.UnitList(i)
            If ownSide AndAlso OwnUnit(u) Then
                Dim w As Single = 1
                If hooks Then w = CustomCalls.CustomRuleInitFrontlines_UnitRatioWeightModifier(u)
                t += UnitPower(u) * w
            ElseIf (Not ownSide) AndAlso EnemyUnit(u) Then
                t += UnitPower(u)
            End If
        Next
        Return t
    End Function

    ''' <summary>Distance from the hex to the nearest hex of front f (9999 when none).</summary>
    Private Function FrontDistance(ByVal x As Integer, ByVal y As Integer, ByVal f As Integer) As Integer
        Dim best As Integer = 9999
        For fx As Integer = 0 To FrontLines.Width
            For fy As Integer = 0 To FrontLines.Height
                If FrontLines.Value(fx, fy) = f + 1 Then
                    best = Math.Min(best, game.HandyFunctionsObj.Distance(x, y, 0, fx, fy, 0))
                End If
            Next
        Next
        Return best
    End Function

    ''' <summary>
    ''' Each own HQ on the map goes to the front with the best score: part 1 the front's hexes times
    ''' ModifyScore1, part 2 the nearness of the front, part 3 the enemy's edge there; SetScore gives
    ''' the total. With zones, howmanySSHQperDefensiveZone caps the HQs of a front (0 = no cap).
    ''' Units without an HQ count only when the hooks allow HQ groups without an HQ; units off their
    ''' HQ's front (the superior HQ's front standing in unless SeeSSHQasSeperateHQ) are counted.
    ''' </summary>
    Private Sub AssignHQsToFronts()
        HQList = New AIUnitList
        For u As Integer = 0 To game.Data.UnitCounter
            If OwnUnit(u) AndAlso game.Data.UnitObj(u).IsHQ Then HQList.Add(u, UnitPower(u))
        Next
        If hooks Then CustomCalls.CustomRuleHQtoFrontAssign_CustomScripting_BeforeHqsToFrontAssigns(HQList, Fronts)
        If Fronts.Counter = -1 Then Return

        Dim hqFront(Math.Max(game.Data.UnitCounter, 0)) As Integer
        For u As Integer = 0 To hqFront.GetUpperBound(0)
            hqFront(u) = -1
        Next
        For i As Integer = 0 To HQList.Counter
            Dim hq As Integer = HQList.Unr(i)
            Dim un As UnitClass = game.Data.UnitObj(hq)
            Dim bestF As Integer = -1
            Dim bestScore As Integer = Integer.MinValue
            For f As Integer = 0 To Fronts.Counter
                Dim fr As AIFront = Fronts.Front(f)
                Dim full As Boolean = False
                If VAR_ZONES_TYPE > 0 AndAlso hooks Then
                    Dim cap As Integer = CustomCalls.CustomRuleHQtoFrontAssign_howmanySSHQperDefensiveZone(f)
                    If cap > 0 AndAlso fr.HQs.Counter + 1 >= cap Then full = True
                End If
                If Not full Then
                    Dim s1 As Single = fr.HexCount
                    If hooks Then s1 *= CustomCalls.CustomRuleHQtoFrontAssign_ModifyScore1(FrontLines, fr, hq, un.HQ, fr.EnemyRegime, f)
                    Dim s2 As Single = 100.0F / (1 + FrontDistance(un.X, un.Y, f))
                    Dim s3 As Single = fr.EnemyTroops / (fr.OwnTroops + 1)
                    Dim total As Integer = CInt(s1 + s2 + s3)
                    If hooks Then total = CustomCalls.CustomRuleHQToFrontAssign_SetScore(total, s1, s2, s3)
                    If total > bestScore Then
                        bestScore = total
                        bestF = f
                    End If
                End If
            Next
            If bestF > -1 Then
                Fronts.Front(bestF).HQs.Add(hq, bestScore)
                hqFront(hq) = bestF
            End If
        Next

        Dim noHQGroups As Boolean = hooks AndAlso CustomCalls.CustomRuleHQtoFrontAssign_AllowHQGroupsWithoutHQ()
        For u As Integer = 0 To game.Data.UnitCounter
            If OwnUnit(u) AndAlso Not game.Data.UnitObj(u).IsHQ Then
                Dim hq As Integer = game.Data.UnitObj(u).HQ
                Dim f As Integer = -1
                If hq > -1 Then
                    f = hqFront(hq)
                    If f = -1 AndAlso game.Data.UnitObj(hq).HQ > -1 Then
                        If Not (hooks AndAlso CustomCalls.CustomRuleHQtoFrontAssign_UnitInCorrectFront_SeeSSHQasSeperateHQ(u)) Then f = hqFront(game.Data.UnitObj(hq).HQ)
                    End If
                    If f > -1 AndAlso FrontLines.Value(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y) <> f + 1 Then
                        Fronts.Front(f).UnitsOutOfPlace += 1
                    End If
                ElseIf noHQGroups OrElse (hooks AndAlso CustomCalls.CustomRuleHQtoFrontAssign_AllowHQGroupsWithoutHQ(u)) Then
                    f = FrontLines.Value(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y) - 1
                    If f > -1 Then Fronts.Front(f).HQs.Add(u, UnitPower(u))
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' The theater: each VP hex valued VP times the VP hook; an enemy-held VP hex is an attack
    ''' target when the own power next to it (through the help-combat hook) reaches the minimal odds
    ''' times the minimal-attack hook against the power on it.
    ''' </summary>
    Private Sub SetTheater()
        Dim m As MapClass = game.Data.MapObj(0)
        TheaterValue = New AIMatrix(m.MapWidth, m.MapHeight)
        AttackTargetCounter = -1
        ReDim AttackTarget(-1)
        If hooks AndAlso Not CustomCalls.CustomDoStrategicIterations() Then Return
        For x As Integer = 0 To m.MapWidth
            For y As Integer = 0 To m.MapHeight
                Dim h As HexClass = m.HexObj(x, y)
                If h.VP > 0 Then
                    Dim vm As Single = 1
                    If hooks Then vm = CustomCalls.CustomRuleTheaterModifiers_VpModifier(x, y)
                    TheaterValue.Value(x, y) = CInt(h.VP * vm)
                    If h.Regime >= 0 AndAlso h.Regime <= EnemyRegime.GetUpperBound(0) AndAlso EnemyRegime(h.Regime) Then
                        Dim own As Single = 0
                        For d As Integer = 1 To 6
                            Dim c As Coordinate = game.HandyFunctionsObj.HexNeighbour(x, y, 0, d)
                            If c.onmap Then own += HexTroops(c.x, c.y, True)
                        Next
                        Dim help As Integer = CInt(own)
                        If hooks Then help = CustomCalls.CustomHelpCombatModifier(help, RegimeNr)
                        Dim minimal As Single = VAR_MINIMAL_ATTACK_ODDS
                        If hooks Then minimal *= CustomCalls.CustomRuleTheater_MinimalAttackModifier(x, y, VAR_MINIMAL_ATTACK_ODDS)
                        If help > 0 AndAlso help >= minimal * Math.Max(HexTroops(x, y, False), 1) Then
                            AttackTargetCounter += 1
                            ReDim Preserve AttackTarget(AttackTargetCounter)
                            AttackTarget(AttackTargetCounter).x = x
                            AttackTarget(AttackTargetCounter).y = y
                            AttackTarget(AttackTargetCounter).map = 0
                            AttackTarget(AttackTargetCounter).onmap = True
                        End If
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' The hexes to garrison (GarrisonHexes): own hexes by the settings: 1 rule 1 (VP and enemy
    ''' distance), 2 rule 2, 3 VP always garrisoned, 4 fortress.
    ''' </summary>
    Private Sub SetGarrisons()
        Dim m As MapClass = game.Data.MapObj(0)
        GarrisonHexes = New AIMatrix(m.MapWidth, m.MapHeight)
        For x As Integer = 0 To m.MapWidth
            For y As Integer = 0 To m.MapHeight
                Dim h As HexClass = m.HexObj(x, y)
                If h.Regime = RegimeNr AndAlso h.VP > 0 Then
                    Dim dist As Integer = EnemyDistance(x, y)
                    Dim g As Integer = 0
                    If VAR_GARRISON_RULE1_MIN_VP > 0 AndAlso h.VP >= VAR_GARRISON_RULE1_MIN_VP AndAlso dist <= VAR_GARRISON_RULE1_MAX_ENEMY_DISTANCE Then g = 1
                    If g = 0 AndAlso VAR_GARRISON_RULE2_MIN_VP > 0 AndAlso h.VP >= VAR_GARRISON_RULE2_MIN_VP AndAlso dist <= VAR_GARRISON_RULE2_MAX_ENEMY_DISTANCE Then g = 2
                    If g = 0 AndAlso VAR_GARRISON_MIN_VP_ALWAYS > 0 AndAlso h.VP >= VAR_GARRISON_MIN_VP_ALWAYS Then g = 3
                    If VAR_FORTRESSMODE_MIN_VP > 0 AndAlso h.VP >= VAR_FORTRESSMODE_MIN_VP Then g = 4
                    GarrisonHexes.Value(x, y) = g
                End If
            Next
        Next
    End Sub

    ''' <summary>Distance from the hex to the nearest enemy unit on map 0 (9999 when none).</summary>
    Private Function EnemyDistance(ByVal x As Integer, ByVal y As Integer) As Integer
        Dim best As Integer = 9999
        For u As Integer = 0 To game.Data.UnitCounter
            If EnemyUnit(u) Then best = Math.Min(best, game.HandyFunctionsObj.Distance(x, y, 0, game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y, 0))
        Next
        Return best
    End Function

    ''' <summary>When the hook lets reserves go to the front lines, each goes to the front with the weakest ratio.</summary>
    Private Sub DelegateReserves()
        If Fronts.Counter = -1 Then Return
        If hooks AndAlso Not CustomCalls.CustomStrategicReserveDelegateToFrontline(1) Then Return
        For i As Integer = 0 To StrategicReserve.Counter
            Dim weakest As Integer = 0
            For f As Integer = 1 To Fronts.Counter
                If Fronts.Front(f).Ratio() < Fronts.Front(weakest).Ratio() Then weakest = f
            Next
            Fronts.Front(weakest).Reserves.Add(StrategicReserve.Unr(i), StrategicReserve.Weight(i))
            Fronts.Front(weakest).OwnTroops += UnitPower(StrategicReserve.Unr(i))
        Next
    End Sub
End Class
