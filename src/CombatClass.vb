''' <summary>
''' The combat engine (game.TempCombat). InitBattle takes the attackers (EditObj.TempUnitList) and the
''' defenders on the target hex and splits their subformations into individuals (IList, one per Qty);
''' DoRound resolves one round of fire (losses, retreats, panic, out of AP) until BattleEnded is set,
''' and as the battle ends the attackers pay their AP; EndBattle applies the rest of the result to
''' game.Data once. A DryRun instance (the odds preview) never writes
''' game data and calls no event hooks.
''' </summary>
Public Class CombatClass

    ''' <summary>One man, gun or vehicle of a subformation taking part in the battle (an entry of IList).</summary>
    Public Class IndividualClass
        ' Index into UList, unit nr, subformation nr, SF type, 1 attacker / 0 defender.
        Public IUlistNr As Integer
        Public IUnr As Integer
        Public ISFNr As Integer
        Public ISFType As Integer
        Public IAttacker As Integer
        ' Round it was killed in (0 = alive) and the IList index of the individual that hit it (-1 = none).
        Public IKilled As Integer
        Public IKilledBy As Integer = -1
        ' Round it left the fight (0 = fighting), round its retreat took effect, why it left (1 losses, 2 out of AP, 5 panic).
        Public IRetreat As Integer
        Public IRetreated As Integer
        Public IRetreatMode As Integer
        Public ICapitulate As Boolean
        Public IBroken As Boolean
        ' Round from which the enemy sees it; above 999 never.
        Public IvisibleFromRound As Integer
        ' Attack value of its shot this round (0 = did not fire).
        Public ILastAttackDone As Integer
        ' Current readiness, experience, morale and entrenchment.
        Public IRdn As Integer
        Public IXp As Integer
        Public IMor As Integer
        Public IEntrench As Integer
        ' At the front this round (inside the stacking limit).
        Public IFront As Boolean
    End Class

    ' AP each round costs an attacking unit; the round cap of battles without one; rounds of a ranged attack.
    Private Const APPERROUND As Integer = 10
    Private Const MAXROUNDS As Integer = 20
    Private Const RANGEDROUNDS As Integer = 3
    ' Units of fewer individuals than this are a small battlegroup (-20% attack).
    Private Const SMALLSIZE As Integer = 10
    ' Share of the hit chance attval / (attval + defval) that kills.
    Private Const KILLCHANCE As Double = 0.25

    Public game As GameClass
    Public UCounter As Integer = -1
    Public UList() As UnitDataClass = New UnitDataClass() {}
    Public ICounter As Integer = -1
    Public IList() As IndividualClass = New IndividualClass() {}
    ' 1 land battle, 3 artillery bombardment (ranged attack).
    Public CombatType As Integer
    ' 0 ongoing, 1 attacker won, 2 defender held, 3 standoff.
    Public BattleEnded As Integer
    Public CombatRound As Integer
    Public InterceptFire As Boolean
    Public AttackerRegime As Integer = -1
    Public DefenderRegime As Integer = -1
    Public TargetX As Integer = -1
    Public TargetY As Integer = -1
    Public TargetMap As Integer
    ' Structural points of the target hex's location at the start.
    Public initialStrucDam As Integer
    ' Battle-wide dice (1..6) when Data.UncertaintyOn, else 0.
    Public AttackerDice As Integer
    Public DefenderDice As Integer
    Public OrderType As Integer
    ' 0 probe, 1 recon in force, 2 attack, 3 all-out (RuleVar(482) > 0 land attacks; else 2).
    Public AttackType As Integer = 2
    Public MaxRound As Integer
    Public RetreatPercent As Integer = 50
    Public AttackerHpMod As Single = 1
    Public AttackerAttMod As Single = 1
    ' AI help per side in percent (0 = none), from CustomCombatCalls.AIHelpCombatChanger.
    Public AttackerHelp As Integer
    Public DefenderHelp As Integer
    ' Structural points the attackers' stray fire does to the target location.
    Public StructuralDamage As Integer
    ' Most frontage the attackers put at the front in a round (added to the hex's battle stack).
    Public StackPtsUsed As Integer
    Public Applied As Boolean
    Public DryRun As Boolean
    Public CustomCalls As CustomCombatCalls
    ' The factors of the last ShotValues call: 0 readiness, 1 experience, 2 attack type, 3 river,
    ' 4 landscape attack, 5 landscape defence, 6 entrenchment, 7 (unused), 8 attack type hit points,
    ' 9 dice, 10 early round, 11 small battlegroup.
    Public LastMods(11) As Single
    ' Per custom modifier m (CustomCombatCalls.numberOfMods): factor on attval at 2m, on defval at 2m+1.
    Public LastCustomMods() As Single = New Single() {}

    Private rand As Random
    ' Individuals per UList entry at the start.
    Private UStartCount() As Integer

    Public Sub New(ByVal tGame As GameClass, Optional ByVal seed As Integer = -1)
        game = tGame
        If seed >= 0 Then rand = New Random(seed) Else rand = New Random()
        CustomCalls = New CustomCombatCalls()
    End Sub

    ' Custom calls are on (value hooks, also in a dry run).
    Private Function Hooks() As Boolean
        Return CustomCalls.HasCustumCalls()
    End Function

    ' Event hooks run only in a real battle.
    Private Function EventHooks() As Boolean
        Return (Not DryRun) AndAlso CustomCalls.HasCustumCalls()
    End Function

    ''' <summary>
    ''' Sets up a battle on hex (x, y) of map: attackers are the units of EditObj.TempUnitList (side on
    ''' turn), defenders the hostile units on the hex. tOrderType 2 land attack (CombatType 1), 11 ranged
    ''' (CombatType 3). attackOption -1 takes EditObj.attackTypeOption (used when RuleVar(482) > 0).
    ''' </summary>
    Public Sub InitBattle(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal tOrderType As Integer, Optional ByVal attackOption As Integer = -1)
        Dim d As DataClass = game.Data
        TargetX = x
        TargetY = y
        TargetMap = map
        OrderType = tOrderType
        CombatRound = 0
        BattleEnded = 0
        InterceptFire = False
        Applied = False
        UCounter = -1
        ICounter = -1
        UList = New UnitDataClass() {}
        IList = New IndividualClass() {}
        UStartCount = New Integer() {}
        StructuralDamage = 0
        StackPtsUsed = 0
        AttackerRegime = d.Turn
        If tOrderType = 11 Then CombatType = 3 Else CombatType = 1

        Dim hx As HexClass = d.MapObj(map).HexObj(x, y)
        DefenderRegime = -1
        If hx.Regime > -1 And hx.Regime <> AttackerRegime Then DefenderRegime = hx.Regime
        For i As Integer = 0 To hx.UnitCounter
            If IsEnemy(d.UnitObj(hx.UnitList(i)).Regime) Then
                DefenderRegime = d.UnitObj(hx.UnitList(i)).Regime
                Exit For
            End If
        Next

        ' Attack type: probe, recon in force, attack, all-out (the attack window's tooltips).
        If attackOption < 0 Then attackOption = game.EditObj.attackTypeOption
        AttackType = 2
        If d.RuleVar(482) > 0 And CombatType = 1 Then AttackType = Math.Max(0, Math.Min(3, attackOption))
        MaxRound = MAXROUNDS
        Select Case AttackType
            Case 0
                AttackerHpMod = 2.5 : AttackerAttMod = 0.34 : MaxRound = 2 : RetreatPercent = 10
            Case 1
                AttackerHpMod = 1.66 : AttackerAttMod = 0.5 : MaxRound = 4 : RetreatPercent = 25
            Case 3
                AttackerHpMod = 0.5 : AttackerAttMod = 1.66 : RetreatPercent = 75
            Case Else
                AttackerHpMod = 1 : AttackerAttMod = 1 : RetreatPercent = 50
        End Select
        If CombatType = 3 Then MaxRound = RANGEDROUNDS
        If Hooks() Then
            Dim r As Integer = CustomCalls.AlterCombatLastRound(Me)
            If r > -1 Then MaxRound = r
        End If

        ' Attackers (a copy of the list: the attack window may change it meanwhile), then defenders.
        Dim attCounter As Integer = -1
        Dim att() As Integer = New Integer() {}
        Dim tl As UnitList = game.EditObj.TempUnitList
        If Not IsNothing(tl) Then
            For i As Integer = 0 To tl.counter
                attCounter += 1
                ReDim Preserve att(attCounter)
                att(attCounter) = tl.unr(i)
            Next
        End If
        Dim sideCount(1) As Integer
        For i As Integer = 0 To attCounter
            Dim unr As Integer = att(i)
            If unr >= 0 And unr <= d.UnitCounter Then
                If d.UnitObj(unr).Regime = AttackerRegime Then
                    If sideCount(1) > 99 Then Exit For
                    If AddUnit(unr, 1) Then sideCount(1) += 1
                End If
            End If
        Next
        For i As Integer = 0 To hx.UnitCounter
            Dim unr As Integer = hx.UnitList(i)
            If IsEnemy(d.UnitObj(unr).Regime) Then
                If sideCount(0) > 99 Then Exit For
                If AddUnit(unr, 0) Then sideCount(0) += 1
            End If
        Next

        If d.UncertaintyOn Then
            AttackerDice = rand.Next(1, 7)
            DefenderDice = rand.Next(1, 7)
        Else
            AttackerDice = 0
            DefenderDice = 0
        End If
        initialStrucDam = 0
        If hx.Location > -1 Then initialStrucDam = d.LocObj(hx.Location).StructuralPts

        AttackerHelp = 0
        DefenderHelp = 0
        If Hooks() Then
            AttackerHelp = CustomCalls.AIHelpCombatChanger(Me, AttackerRegime, DefenderRegime, 0)
            DefenderHelp = CustomCalls.AIHelpCombatChanger(Me, DefenderRegime, AttackerRegime, 0)
        End If
        If EventHooks() Then CustomCalls.PreCombatCall(Me, game)
    End Sub

    ' A regime the attacker fights: not the attacker and not allied to it.
    Private Function IsEnemy(ByVal regime As Integer) As Boolean
        If regime = AttackerRegime Then Return False
        Return Not game.HandyFunctionsObj.IsAlliedOrSelf(AttackerRegime, regime)
    End Function

    ' Adds unit unr to UList and its fighting subformations to IList; False when none of its troops fight.
    ' Attackers: land SFs (Theater 0) with AP left; ranged: SFs whose artillery or direct range reaches.
    Private Function AddUnit(ByVal unr As Integer, ByVal side As Integer) As Boolean
        Dim d As DataClass = game.Data
        Dim u As UnitClass = d.UnitObj(unr)
        Dim dist As Integer = game.HandyFunctionsObj.Distance(TargetX, TargetY, TargetMap, u.X, u.Y, TargetMap)
        Dim sfsCounter As Integer = -1
        Dim sfs() As Integer = New Integer() {}
        Dim lowAp As Integer = Integer.MaxValue
        For i As Integer = 0 To u.SFCount
            Dim sf As Integer = u.SFList(i)
            Dim t As Integer = d.SFObj(sf).Type
            If d.SFObj(sf).Qty >= 1 Then
                Dim takes As Boolean = True
                If side = 1 Then
                    If d.SFObj(sf).Ap < 1 Then
                        takes = False
                    ElseIf CombatType = 1 And d.SFTypeObj(t).Theater <> 0 Then
                        takes = False
                    ElseIf CombatType = 3 And d.SFTypeObj(t).ArtRange < dist And d.SFTypeObj(t).directRange < dist Then
                        takes = False
                    Else
                        lowAp = Math.Min(lowAp, d.SFObj(sf).Ap)
                    End If
                End If
                If takes Then
                    sfsCounter += 1
                    ReDim Preserve sfs(sfsCounter)
                    sfs(sfsCounter) = sf
                End If
            End If
        Next
        If sfsCounter = -1 Then Return False

        UCounter += 1
        ReDim Preserve UList(UCounter)
        ReDim Preserve UStartCount(UCounter)
        Dim ud As New UnitDataClass
        ud.UNr = unr
        ud.Uattacker = side
        If side = 1 Then ud.UApStart = lowAp
        If dist = 1 Then ud.UFacing = game.HandyFunctionsObj.HexFacing(TargetX, TargetY, TargetMap, u.X, u.Y)
        If d.UncertaintyOn Then ud.UDice = rand.Next(1, 7)
        UList(UCounter) = ud

        ' Hidden units (RuleVar(431) with fog of war): unseen defenders show once they fire; ranged
        ' attackers out of sight stay hidden.
        Dim visible As Integer = 0
        If d.RuleVar(431) > 0 And d.FOWOn Then
            If side = 0 Then
                If Not (u.Spotted Or game.HandyFunctionsObj.CanWeSeeUnit(unr, AttackerRegime) > 0) Then visible = 1
            ElseIf CombatType = 3 And dist > 1 Then
                visible = 1000
            End If
        End If
        Dim bonus As Integer = 0
        If Hooks() Then bonus = CustomCalls.UnitAirBridgeBonus(game, unr)

        For j As Integer = 0 To sfsCounter
            Dim sf As Integer = sfs(j)
            Dim s As SFClass = d.SFObj(sf)
            For q As Integer = 1 To s.Qty
                ICounter += 1
                ReDim Preserve IList(ICounter)
                Dim ind As New IndividualClass
                ind.IUlistNr = UCounter
                ind.IUnr = unr
                ind.ISFNr = sf
                ind.ISFType = s.Type
                ind.IAttacker = side
                ind.IRdn = Math.Min(100, s.Rdn + bonus)
                ind.IXp = s.Xp
                ind.IMor = s.Mor
                ind.IvisibleFromRound = visible
                IList(ICounter) = ind
                If side = 0 Then
                    ' The landscape adds its entrenchment (DefBonus) up to its maximum (DefBonusMax).
                    Dim lt As LandscapeTypeClass = d.LandscapeTypeObj(d.MapObj(TargetMap).HexObj(TargetX, TargetY).LandscapeType)
                    Dim grp As Integer = Math.Max(0, Math.Min(99, d.SFTypeObj(s.Type).UnitGroup))
                    ind.IEntrench = s.CurrentEntrench + CInt(lt.DefBonus(grp))
                    If lt.DefBonusMax(grp) > 0 Then ind.IEntrench = Math.Min(ind.IEntrench, CInt(lt.DefBonusMax(grp)))
                    If Hooks() Then ind.IEntrench = CustomCalls.EntrenchModifier(Me, ICounter, TargetX, TargetY, ind.IEntrench)
                End If
                UStartCount(UCounter) += 1
            Next
        Next
        Return True
    End Function

    ''' <summary>Still in the fight: alive, not retreated, broken or capitulated, and its unit still fights.</summary>
    Public Function Fighting(ByVal i As Integer) As Boolean
        Dim ind As IndividualClass = IList(i)
        If ind.IKilled > 0 Or ind.IRetreat > 0 Or ind.ICapitulate Or ind.IBroken Then Return False
        Return UList(ind.IUlistNr).URetreat = 0 And UList(ind.IUlistNr).UDead = 0
    End Function

    ' Frontage the side may put at the front: attackers RuleVar(31) per direction they attack from
    ' (ranged RuleVar(834)) minus the battle stack already used on the hex this turn; defenders
    ' RuleVar(30). -1 = no limit.
    Private Function FrontLimit(ByVal side As Integer) As Integer
        Dim d As DataClass = game.Data
        Dim hx As HexClass = d.MapObj(TargetMap).HexObj(TargetX, TargetY)
        If side = 0 Then
            If d.RuleVar(30) <= 0 Then Return -1
            Return CInt(d.RuleVar(30))
        End If
        If CombatType = 3 Then
            If d.RuleVar(834) <= 0 Then Return -1
            Return CInt(d.RuleVar(834)) - StackOf(hx.BattleStackArt)
        End If
        If d.RuleVar(31) <= 0 Then Return -1
        Dim dirs(6) As Boolean
        Dim n As Integer = 0
        For i As Integer = 0 To UCounter
            If UList(i).Uattacker = 1 And UList(i).UFacing >= 1 And UList(i).UFacing <= 6 Then
                If Not dirs(UList(i).UFacing) Then n += 1
                dirs(UList(i).UFacing) = True
            End If
        Next
        Return CInt(d.RuleVar(31)) * Math.Max(1, n) - StackOf(hx.BattleStack)
    End Function

    Private Function StackOf(ByVal arr() As Integer) As Integer
        If AttackerRegime < 0 Or AttackerRegime > arr.GetUpperBound(0) Then Return 0
        Return arr(AttackerRegime)
    End Function

    ' Puts a random choice of the side's fighting individuals at the front, up to the frontage limit
    ' (the first always goes); returns the frontage used.
    Private Function SelectFront(ByVal side As Integer) As Integer
        Dim limit As Integer = FrontLimit(side)
        Dim cCounter As Integer = -1
        Dim c() As Integer = New Integer() {}
        For i As Integer = 0 To ICounter
            If IList(i).IAttacker = side Then
                IList(i).IFront = False
                If Fighting(i) Then
                    cCounter += 1
                    ReDim Preserve c(cCounter)
                    c(cCounter) = i
                End If
            End If
        Next
        Shuffle(c, cCounter)
        Dim used As Integer = 0
        Dim n As Integer = 0
        For k As Integer = 0 To cCounter
            Dim i As Integer = c(k)
            Dim f As Integer = Math.Max(0, game.Data.SFTypeObj(IList(i).ISFType).Frontage)
            If limit < 0 Or n = 0 Or f = 0 Or used + f <= limit Then
                IList(i).IFront = True
                used += f
                n += 1
            End If
        Next
        Return used
    End Function

    ' Shuffles c(0) .. c(cCounter) in place.
    Private Sub Shuffle(ByVal c() As Integer, ByVal cCounter As Integer)
        For i As Integer = cCounter To 1 Step -1
            Dim j As Integer = rand.Next(0, i + 1)
            Dim t As Integer = c(i)
            c(i) = c(j)
            c(j) = t
        Next
    End Sub

    ''' <summary>
    ''' One round: both sides' front individuals fire once at a random enemy at the front (in a ranged
    ''' attack only the attackers fire); a shot kills with chance 25% x attval / (attval + defval). Then each
    ''' unit pays AP (attackers), checks its losses against the retreat threshold and may panic, and
    ''' the battle ends when a side has nobody left fighting or the round cap is reached.
    ''' </summary>
    Public Sub DoRound()
        If BattleEnded > 0 Then Exit Sub
        CombatRound += 1
        If EventHooks() Then CustomCalls.StartCombatRound(Me, game, CombatRound)

        StackPtsUsed = Math.Max(StackPtsUsed, SelectFront(1))
        SelectFront(0)
        ' targets(side, 0 .. targetsCounter(side)): the side's individuals at the front.
        Dim targets(1, ICounter) As Integer
        Dim targetsCounter(1) As Integer
        targetsCounter(0) = -1
        targetsCounter(1) = -1
        Dim firersCounter As Integer = -1
        Dim firers() As Integer = New Integer() {}
        For i As Integer = 0 To ICounter
            IList(i).ILastAttackDone = 0
            If IList(i).IFront Then
                Dim side As Integer = IList(i).IAttacker
                targetsCounter(side) += 1
                targets(side, targetsCounter(side)) = i
                If IList(i).IAttacker = 1 Or CombatType = 1 Then
                    firersCounter += 1
                    ReDim Preserve firers(firersCounter)
                    firers(firersCounter) = i
                End If
            End If
        Next
        Shuffle(firers, firersCounter)
        Dim lostNow(UCounter) As Integer
        For k As Integer = 0 To firersCounter
            Dim a As Integer = firers(k)
            Dim enemy As Integer = 1 - IList(a).IAttacker
            If targetsCounter(enemy) > -1 Then
                Dim t As Integer = targets(enemy, rand.Next(0, targetsCounter(enemy) + 1))
                If Fire(a, t) Then lostNow(IList(t).IUlistNr) += 1
            End If
        Next

        For u As Integer = 0 To UCounter
            UnitAfterRound(u, lostNow(u))
        Next

        Dim attF As Boolean = False
        Dim defF As Boolean = False
        For i As Integer = 0 To ICounter
            If Fighting(i) Then
                If IList(i).IAttacker = 1 Then attF = True Else defF = True
            End If
        Next
        If Not defF Then
            BattleEnded = 1
        ElseIf Not attF Then
            BattleEnded = 2
        ElseIf CombatRound >= MaxRound Then
            BattleEnded = 3
        End If
        If BattleEnded > 0 And Not DryRun Then
            Dim lost(1) As Integer
            For i As Integer = 0 To ICounter
                If IList(i).IKilled > 0 Then lost(IList(i).IAttacker) += 1
            Next
            game.EditObj.CombatOneSentence = "The attacker lost " & lost(1).ToString & " and the defender " & lost(0).ToString & " troops."
            PayAp()
            If EventHooks() Then CustomCalls.EndCombatCall(Me, game)
        End If
    End Sub

    ' When the battle ends: the attackers' fighting subformations pay the AP spent (UApSpend), so the
    ' battle window's end view shows the AP left.
    Private Sub PayAp()
        Dim paidCounter As Integer = -1
        Dim paid() As Integer = New Integer() {}
        For i As Integer = 0 To ICounter
            If IList(i).IAttacker = 1 Then
                Dim done As Boolean = False
                For j As Integer = 0 To paidCounter
                    If paid(j) = IList(i).ISFNr Then done = True
                Next
                If Not done Then
                    paidCounter += 1
                    ReDim Preserve paid(paidCounter)
                    paid(paidCounter) = IList(i).ISFNr
                    Dim s As SFClass = game.Data.SFObj(IList(i).ISFNr)
                    s.Ap = Math.Max(0, s.Ap - UList(IList(i).IUlistNr).UApSpend)
                End If
            End If
        Next
    End Sub

    ' One shot of individual a at individual t; True when t is killed by it.
    Private Function Fire(ByVal a As Integer, ByVal t As Integer) As Boolean
        Dim isCounter As Boolean = (IList(a).IAttacker = 0)
        Dim s9 As String = ""
        Dim attval, defval As Single
        ShotValues(a, t, isCounter, True, attval, defval, s9)
        Dim result As Integer = 0
        If attval > 0 AndAlso rand.NextDouble() * (attval + defval) < attval * KILLCHANCE Then result = 1
        If EventHooks() Then result = CustomCalls.IndividualCombatCall_ResultModifier(result, Me, game, a, t, isCounter, attval, defval, s9)

        Dim ia As IndividualClass = IList(a)
        ia.ILastAttackDone = Math.Max(1, CInt(attval))
        ia.IRdn = Math.Max(0, ia.IRdn - 2)
        If ia.IvisibleFromRound > CombatRound And ia.IvisibleFromRound <= 999 Then ia.IvisibleFromRound = CombatRound
        If result = 1 And IList(t).IKilled = 0 Then
            IList(t).IKilled = CombatRound
            IList(t).IKilledBy = a
            Dim xp As Integer = 1
            If Hooks() Then xp = CustomCalls.IndividualXPMod(Me, a, xp, ia.ISFNr)
            ia.IXp = Math.Min(100, ia.IXp + xp)
            If EventHooks() Then CustomCalls.PersonalCombatRoll(IList(t).IUnr, t, CInt(100 * attval / Math.Max(1, attval + defval)), game.Data.SFTypeObj(ia.ISFType).Name)
            Return True
        End If
        If ia.IAttacker = 1 Then
            ' Attackers' misses land on the location: 1 point, 2 for a bombardment.
            If CombatType = 3 Then StructuralDamage += 2 Else StructuralDamage += 1
        End If
        Return False
    End Function

    ''' <summary>
    ''' The values of a shot of individual a at individual t (LastMods holds the factors).
    ''' attval = AttackPower (attacker) or DefencePower (defender firing back) against t's unit group,
    ''' x readiness (50%..100%), x experience (up to +50%), x attack type, x AI help, x dice, x early
    ''' round (-20% for attackers in round 1), x small battlegroup (-20%), x terrain (river attack
    ''' penalty x the firing attacker's CombatModAtt for the target hex's landscape / the defending
    ''' target's CombatModDef for it). defval = t's HitPoints (0 read as 10) x entrenchment (defenders,
    ''' +0.5% a point) or x the attack type's hit points (attackers). shot = False for the preview (no
    ''' per-shot hooks).
    ''' </summary>
    Public Sub ShotValues(ByVal a As Integer, ByVal t As Integer, ByVal isCounter As Boolean, ByVal shot As Boolean, ByRef attval As Single, ByRef defval As Single, ByRef s9 As String)
        Dim d As DataClass = game.Data
        Dim ia As IndividualClass = IList(a)
        Dim it As IndividualClass = IList(t)
        Dim ta As SFTypeClass = d.SFTypeObj(ia.ISFType)
        Dim tt As SFTypeClass = d.SFTypeObj(it.ISFType)
        Dim hx As HexClass = d.MapObj(TargetMap).HexObj(TargetX, TargetY)
        Dim land As Integer = hx.LandscapeType
        Dim grpA As Integer = Math.Max(0, Math.Min(99, ta.UnitGroup))
        Dim grpT As Integer = Math.Max(0, Math.Min(99, tt.UnitGroup))
        For i As Integer = 0 To 11
            LastMods(i) = 1
        Next

        If ia.IAttacker = 1 Then attval = ta.AttackPower(grpT) Else attval = ta.DefencePower(grpT)
        LastMods(0) = (50 + ia.IRdn / 2.0!) / 100
        LastMods(1) = 1 + ia.IXp / 200.0!
        If ia.IAttacker = 1 Then LastMods(2) = AttackerAttMod
        Dim help As Integer
        If ia.IAttacker = 1 Then
            help = AttackerHelp
        Else
            help = DefenderHelp
        End If
        If d.UncertaintyOn Then
            Dim side As Integer
            If ia.IAttacker = 1 Then
                side = AttackerDice
            Else
                side = DefenderDice
            End If
            LastMods(9) = 1 + (UList(ia.IUlistNr).UDice + side - 7) * 0.05!
        End If
        If ia.IAttacker = 1 And CombatType = 1 And CombatRound = 1 Then
            Dim pct As Integer = 100
            If shot And Hooks() Then pct = CustomCalls.IndividualCombatCall_HasNoEarlyCombatRoundPenalties(Me, game, a, t, isCounter, s9)
            LastMods(10) = 1 - 0.2! * pct / 100
        End If
        If UStartCount(ia.IUlistNr) < SMALLSIZE Then
            Dim applies As Boolean = True
            If Hooks() Then applies = CustomCalls.IndividualCombatCall_SmallSizeBGmodifierApplies(Me, game, a, t)
            If applies Then LastMods(11) = 0.8!
        End If
        attval = attval * LastMods(0) * LastMods(1) * LastMods(2) * LastMods(9) * LastMods(10) * LastMods(11) * (100 + help) / 100
        If shot And Hooks() Then attval = attval * (100 + CustomCalls.IndividualCombatCall_FirstAttackOfRound(Me, game, a, t, s9)) / 100

        ' Terrain: river crossing and landscape attack modifier for an attacker, the landscape defence
        ' modifier for a defending target.
        Dim river As Integer = 100
        Dim landAtt As Integer = 100
        Dim landDef As Integer = 100
        If ia.IAttacker = 1 Then
            If ta.CombatModAtt(land) > 0 Then landAtt = CInt(ta.CombatModAtt(land) * 100)
            Dim f As Integer = UList(ia.IUlistNr).UFacing
            If CombatType = 1 And f >= 1 And f <= 6 Then
                Dim rt As Integer = hx.RiverType(f - 1)
                If rt > -1 And rt <= d.RiverTypeCounter And Not hx.Bridge(f - 1) Then
                    river = Math.Max(0, CInt(100 - d.RiverTypeObj(rt).AttackPenalty(grpA) * 100))
                End If
            End If
        End If
        If it.IAttacker = 0 And tt.CombatModDef(land) > 0 Then landDef = CInt(tt.CombatModDef(land) * 100)
        Dim terrain As Integer = CInt(river * landAtt / landDef)
        If Hooks() Then terrain = CustomCalls.IndividualCombatCall_RiverTypeAndLandscapeTypeModifier(Me, game, a, t, isCounter, s9, river, landAtt, landDef, 100)
        LastMods(3) = river / 100.0!
        LastMods(4) = landAtt / 100.0!
        LastMods(5) = landDef / 100.0!
        attval = attval * terrain / 100

        defval = tt.HitPoints
        If defval <= 0 Then defval = 10
        If it.IAttacker = 0 Then
            LastMods(6) = 1 + it.IEntrench / 200.0!
        Else
            LastMods(8) = AttackerHpMod
        End If
        defval = defval * LastMods(6) * LastMods(8)

        If Hooks() Then
            Dim n As Integer = CInt(CustomCalls.numberOfMods())
            ReDim LastCustomMods(Math.Max(0, n) * 2)
            For m As Integer = 0 To n - 1
                Dim av As Single = attval
                Dim dv As Single = defval
                attval = CustomCalls.IndividualCombatCall_AttValModder(m, Me, game, a, t, isCounter, attval, s9)
                defval = CustomCalls.IndividualCombatCall_DefValModder(m, Me, game, a, t, isCounter, defval, s9)
                If av > 0 Then
                    LastCustomMods(m * 2) = attval / av
                Else
                    LastCustomMods(m * 2) = 1
                End If
                If dv > 0 Then
                    LastCustomMods(m * 2 + 1) = defval / dv
                Else
                    LastCustomMods(m * 2 + 1) = 1
                End If
            Next
        End If
        If attval < 0 Then attval = 0
        If defval < 1 Then defval = 1
    End Sub

    ' After the fire of a round: AP for attackers, morale loss, retreat at the loss threshold (attackers
    ' RetreatPercent, defenders the unit's SODefendPercent or 50), panic, out of AP, destroyed.
    Private Sub UnitAfterRound(ByVal u As Integer, ByVal lostNow As Integer)
        Dim ud As UnitDataClass = UList(u)
        If ud.URetreat > 0 Or ud.UDead > 0 Then Exit Sub
        Dim total As Integer = UStartCount(u)
        Dim killed As Integer = 0
        Dim morSum As Integer = 0
        Dim alive As Integer = 0
        For i As Integer = 0 To ICounter
            If IList(i).IUlistNr = u Then
                If IList(i).IKilled > 0 Or IList(i).ICapitulate Then
                    killed += 1
                Else
                    alive += 1
                End If
            End If
        Next
        If alive = 0 Then
            ud.UDead = 1
            Exit Sub
        End If
        ' Losses this round cost the survivors morale: half the percentage lost.
        If lostNow > 0 Then
            Dim drop As Integer = CInt(lostNow * 100 / Math.Max(1, total)) \ 2
            For i As Integer = 0 To ICounter
                If IList(i).IUlistNr = u AndAlso IList(i).IKilled = 0 Then
                    Dim m As Integer = -drop
                    If Hooks() Then m = CustomCalls.IndividualMORMod(Me, i, m, IList(i).ISFNr)
                    IList(i).IMor = Math.Max(0, Math.Min(100, IList(i).IMor + m))
                End If
            Next
        End If
        For i As Integer = 0 To ICounter
            If IList(i).IUlistNr = u AndAlso IList(i).IKilled = 0 Then morSum += IList(i).IMor
        Next
        Dim avgMor As Integer = morSum \ alive
        Dim lossPct As Integer = CInt(killed * 100 / Math.Max(1, total))

        If ud.Uattacker = 1 Then ud.UApSpend = Math.Min(ud.UApStart, ud.UApSpend + APPERROUND)
        Dim threshold As Integer = RetreatPercent
        If ud.Uattacker = 0 Then
            threshold = game.Data.UnitObj(ud.UNr).SODefendPercent
            If threshold <= 0 Then threshold = 50
        End If

        Dim mode As Integer = 0
        If killed > 0 And lossPct >= threshold Then
            mode = 1
        ElseIf lostNow > 0 AndAlso rand.Next(0, 100) < lossPct * (100 - avgMor) \ 100 Then
            Dim avoid As Integer = 0
            If Hooks() Then avoid = CustomCalls.UnitCombatCall_AvoidPanic(game, ud.UNr, "")
            If avoid = 0 Then
                mode = 5
                ud.UBreaks = avgMor < 25
            End If
        End If
        If mode = 0 And ud.Uattacker = 1 And ud.UApStart - ud.UApSpend < APPERROUND Then mode = 2
        If mode = 0 Then Exit Sub
        ud.URetreat = CombatRound
        ud.URetreatMode = mode
        For i As Integer = 0 To ICounter
            If IList(i).IUlistNr = u AndAlso IList(i).IKilled = 0 Then
                IList(i).IRetreat = CombatRound
                IList(i).IRetreatMode = mode
                If mode <> 2 Then IList(i).IRetreated = CombatRound
                IList(i).IBroken = ud.UBreaks
            End If
        Next
    End Sub

    ''' <summary>
    ''' Applies the ended battle to game.Data, once: defenders that retreat move to a free own or allied
    ''' neighbour hex (or capitulate when there is none); killed and capitulated individuals leave their
    ''' subformations (kills reported through EventRelatedObj.AddRegimeKill, the unit's Kills and the
    ''' hex's PowerPointsKilled/Lost); survivors keep their readiness, experience and morale; the location takes the structural damage; the hex's battle stack grows; a won land
    ''' attack takes the hex; emptied units are removed; a row goes to the combat history (RuleVar(485)).
    ''' </summary>
    Public Sub EndBattle()
        If Applied Or DryRun Then Exit Sub
        Applied = True
        Dim d As DataClass = game.Data
        Dim hx As HexClass = d.MapObj(TargetMap).HexObj(TargetX, TargetY)
        Dim i, u As Integer

        ' Retreats: defenders move away; those with nowhere to go capitulate.
        Dim retreatTo(UCounter) As Coordinate
        For u = 0 To UCounter
            retreatTo(u).onmap = False
            If UList(u).Uattacker = 0 And UList(u).URetreat > 0 And UList(u).UDead = 0 Then
                retreatTo(u) = FindRetreatHex(UList(u).UNr)
                If Not retreatTo(u).onmap Then
                    For i = 0 To ICounter
                        If IList(i).IUlistNr = u And IList(i).IKilled = 0 Then IList(i).ICapitulate = True
                    Next
                    UList(u).UDead = 1
                End If
            End If
        Next

        ' Losses, kills and the survivors' figures, per subformation.
        ' Kills per key killer regime * 100000 + SF type, in the order first met.
        Dim killsCounter As Integer = -1
        Dim killsKey() As Long = New Long() {}
        Dim killsQty() As Integer = New Integer() {}
        Dim lost(d.SFCounter), alive(d.SFCounter), rdn(d.SFCounter), xp(d.SFCounter), mor(d.SFCounter) As Integer
        Dim lostQty(1) As Integer
        For i = 0 To ICounter
            Dim ind As IndividualClass = IList(i)
            If ind.IKilled > 0 Or ind.ICapitulate Then
                lost(ind.ISFNr) += 1
                Dim pp As Integer = d.SFTypeObj(ind.ISFType).PowerPts
                lostQty(ind.IAttacker) += 1
                Dim own As Integer = d.UnitObj(ind.IUnr).Regime
                Dim killer As Integer
                If ind.IAttacker = 1 Then
                    killer = DefenderRegime
                Else
                    killer = AttackerRegime
                End If
                If ind.IKilledBy > -1 Then
                    killer = d.UnitObj(IList(ind.IKilledBy).IUnr).Regime
                    d.UnitObj(IList(ind.IKilledBy).IUnr).Kills += pp
                End If
                If killer > -1 Then
                    Dim key As Long = CLng(killer) * 100000 + ind.ISFType
                    Dim k As Integer = -1
                    For j As Integer = 0 To killsCounter
                        If killsKey(j) = key Then k = j
                    Next
                    If k = -1 Then
                        killsCounter += 1
                        ReDim Preserve killsKey(killsCounter)
                        ReDim Preserve killsQty(killsCounter)
                        killsKey(killsCounter) = key
                        killsQty(killsCounter) = 1
                    Else
                        killsQty(k) += 1
                    End If
                    If killer <= hx.PowerPointsKilled.GetUpperBound(0) Then hx.PowerPointsKilled(killer) += pp
                End If
                If own > -1 And own <= hx.PowerPointsLost.GetUpperBound(0) Then hx.PowerPointsLost(own) += pp
            Else
                alive(ind.ISFNr) += 1
                rdn(ind.ISFNr) += ind.IRdn
                xp(ind.ISFNr) += ind.IXp
                mor(ind.ISFNr) += ind.IMor
            End If
        Next
        For j As Integer = 0 To killsCounter
            game.EventRelatedObj.AddRegimeKill(CInt(killsKey(j) \ 100000), CInt(killsKey(j) Mod 100000), killsQty(j))
        Next
        For s As Integer = 0 To d.SFCounter
            If lost(s) > 0 Then d.SFObj(s).Qty = Math.Max(0, d.SFObj(s).Qty - lost(s))
            If alive(s) > 0 Then
                d.SFObj(s).Rdn = rdn(s) \ alive(s)
                d.SFObj(s).Xp = xp(s) \ alive(s)
                d.SFObj(s).Mor = mor(s) \ alive(s)
            End If
        Next

        ' Units that attacked are marked (their AP was paid when the battle ended).
        For u = 0 To UCounter
            If UList(u).Uattacker = 1 Then d.UnitObj(UList(u).UNr).DidAttack = True
        Next

        ' Structural damage to the location, the battle stack, the defenders now known.
        If hx.Location > -1 And StructuralDamage > 0 Then
            Dim loc As LocationClass = d.LocObj(hx.Location)
            If Not d.LocTypeObj(loc.Type).Invincible Then
                Dim dam As Integer = Math.Min(loc.StructuralPts, StructuralDamage)
                loc.StructuralPts -= dam
                If EventHooks() Then CustomCalls.DoStructuralDamageCall(Me, game, dam)
            End If
        End If
        If AttackerRegime > -1 Then
            If CombatType = 3 Then
                If AttackerRegime <= hx.BattleStackArt.GetUpperBound(0) Then hx.BattleStackArt(AttackerRegime) += StackPtsUsed
            ElseIf AttackerRegime <= hx.BattleStack.GetUpperBound(0) Then
                hx.BattleStack(AttackerRegime) += StackPtsUsed
            End If
        End If
        For i = 0 To ICounter
            If IList(i).IAttacker = 0 And IList(i).IvisibleFromRound <= CombatRound Then d.UnitObj(IList(i).IUnr).Spotted = True
        Next

        ' Moves: retreating defenders leave, a won land attack takes the hex.
        For u = 0 To UCounter
            If UList(u).URetreat > 0 And UList(u).UDead = 0 Then
                If UList(u).Uattacker = 0 Then MoveUnit(UList(u).UNr, retreatTo(u).x, retreatTo(u).y)
                UList(u).URetreated = 1
            End If
        Next
        Dim hostileLeft As Boolean = False
        For i = 0 To hx.UnitCounter
            Dim unr As Integer = hx.UnitList(i)
            If IsEnemy(d.UnitObj(unr).Regime) And Not UnitEmpty(unr) Then hostileLeft = True
        Next
        If CombatType = 1 And BattleEnded = 1 And Not hostileLeft Then
            For u = 0 To UCounter
                If UList(u).Uattacker = 1 And UList(u).URetreat = 0 And UList(u).UDead = 0 Then MoveUnit(UList(u).UNr, TargetX, TargetY)
            Next
            hx.Regime = AttackerRegime
        End If

        ' Emptied units are destroyed, emptied subformations dropped (highest index first: removal
        ' shifts the indexes above it).
        Dim unitsCounter As Integer = -1
        Dim units() As Integer = New Integer() {}
        For u = 0 To UCounter
            unitsCounter += 1
            ReDim Preserve units(unitsCounter)
            units(unitsCounter) = UList(u).UNr
        Next
        Array.Sort(units)
        For k As Integer = unitsCounter To 0 Step -1
            Dim unr As Integer = units(k)
            If UnitEmpty(unr) Then
                For u = 0 To UCounter
                    If UList(u).UNr = unr Then UList(u).UDead = 1
                Next
                If EventHooks() Then CustomCalls.UnitLost(Me, game, unr)
                d.RemoveUnit(unr)
            Else
                For j As Integer = d.UnitObj(unr).SFCount To 0 Step -1
                    Dim sf As Integer = d.UnitObj(unr).SFList(j)
                    If d.SFObj(sf).Qty < 1 Then d.RemoveSF(unr, sf)
                Next
            End If
        Next

        AddHistoryRow(lostQty(1), lostQty(0))
        game.EditObj.TempUnitList = New UnitList
        If EventHooks() Then CustomCalls.EndBattleCall(Me, game)
    End Sub

    ' No troops left in the unit.
    Private Function UnitEmpty(ByVal unr As Integer) As Boolean
        Dim d As DataClass = game.Data
        For j As Integer = 0 To d.UnitObj(unr).SFCount
            If d.SFObj(d.UnitObj(unr).SFList(j)).Qty > 0 Then Return False
        Next
        Return True
    End Function

    ' The neighbour hex a retreating defender goes to: land, held by its regime or an ally, no hostile
    ' units; the one farthest from the attackers. onmap False when there is none.
    Private Function FindRetreatHex(ByVal unr As Integer) As Coordinate
        Dim d As DataClass = game.Data
        Dim reg As Integer = d.UnitObj(unr).Regime
        Dim best As New Coordinate
        best.onmap = False
        Dim bestScore As Integer = -1
        For dir As Integer = 1 To 6
            Dim c As Coordinate = game.HandyFunctionsObj.HexNeighbour(TargetX, TargetY, TargetMap, dir)
            If c.onmap Then
                Dim h As HexClass = d.MapObj(TargetMap).HexObj(c.x, c.y)
                If Not d.LandscapeTypeObj(h.LandscapeType).IsSea Then
                    If game.HandyFunctionsObj.IsAlliedOrSelf(reg, h.Regime) Then
                        Dim free As Boolean = True
                        For i As Integer = 0 To h.UnitCounter
                            If Not game.HandyFunctionsObj.IsAlliedOrSelf(reg, d.UnitObj(h.UnitList(i)).Regime) Then free = False
                        Next
                        If free Then
                            Dim score As Integer = 0
                            For u As Integer = 0 To UCounter
                                If UList(u).Uattacker = 1 Then
                                    Dim au As UnitClass = d.UnitObj(UList(u).UNr)
                                    score += game.HandyFunctionsObj.Distance(c.x, c.y, TargetMap, au.X, au.Y, TargetMap)
                                End If
                            Next
                            If score > bestScore Then
                                bestScore = score
                                best = c
                            End If
                        End If
                    End If
                End If
            End If
        Next
        Return best
    End Function

    ' Moves a unit to hex (x, y) of the target map (retreat or advance); a moved unit loses its entrenchment.
    Private Sub MoveUnit(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer)
        Dim d As DataClass = game.Data
        Dim u As UnitClass = d.UnitObj(unr)
        If u.X = x And u.Y = y Then Exit Sub
        If u.X >= 0 And u.Y >= 0 Then d.MapObj(TargetMap).HexObj(u.X, u.Y).RemoveUnitList(unr)
        u.X = x
        u.Y = y
        u.Map = TargetMap
        d.MapObj(TargetMap).HexObj(x, y).AddUnitList(unr)
        For j As Integer = 0 To u.SFCount
            d.SFObj(u.SFList(j)).CurrentEntrench = 0
        Next
    End Sub

    ' A row in the combat history string list (id RuleVar(485)) for the attacker and for the defender:
    ' 0 regime that sees it, 1-2 hex, 3 kind (1 land attack, 2 ranged), 4 attacker, 5 defender,
    ' 6 BattleEnded, 7 round, 8 regime on turn, 9 text.
    Private Sub AddHistoryRow(ByVal attLost As Integer, ByVal defLost As Integer)
        Dim d As DataClass = game.Data
        If DefenderRegime < 0 Then Exit Sub
        Dim key As Integer = game.HandyFunctionsObj.GetStringListByID(CInt(d.RuleVar(485)))
        If key < 0 Then Exit Sub
        Dim sl As StringListClass = d.StringListObj(key)
        If sl.Width < 9 Then Exit Sub
        Dim txt As String
        If CombatType = 3 Then
            txt = "Bombardment"
        ElseIf BattleEnded = 1 Then
            txt = "Attack won"
        ElseIf BattleEnded = 2 Then
            txt = "Attack held"
        Else
            txt = "Attack standoff"
        End If
        txt = txt & " " & attLost.ToString & ":" & defLost.ToString
        Dim viewers() As Integer = {AttackerRegime, DefenderRegime}
        For Each v As Integer In viewers
            Dim r As Integer = sl.AddRow()
            sl.Data(r, 0) = v.ToString
            sl.Data(r, 1) = TargetX.ToString
            sl.Data(r, 2) = TargetY.ToString
            If CombatType = 3 Then
                sl.Data(r, 3) = "2"
            Else
                sl.Data(r, 3) = "1"
            End If
            sl.Data(r, 4) = AttackerRegime.ToString
            sl.Data(r, 5) = DefenderRegime.ToString
            sl.Data(r, 6) = BattleEnded.ToString
            sl.Data(r, 7) = d.Round.ToString
            sl.Data(r, 8) = d.Turn.ToString
            sl.Data(r, 9) = txt
        Next
    End Sub

End Class
