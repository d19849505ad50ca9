''' <summary>
''' The combat part of HandyFunctionsClass: the attack window's odds preview, a dry run of the combat
''' engine that changes no game data (it runs on the attack window's worker thread).
''' </summary>
Partial Public Class HandyFunctionsClass

    ''' <summary>
    ''' Odds preview for EditObj.TempUnitList attacking hex (x, y) of map 0 (EditObj.OrderType), from a
    ''' dry-run CombatClass set up as for round 1 of a regular attack. Each entry: Id "Title#Tooltip",
    ''' Data1 icon (1-based cell of COMBATICONS), Data2 value (percent modifier, or raw total for icons
    ''' 25-28: 25 attacking troops, 26 attack strength, 27 defending troops, 28 defence strength),
    ''' Data3 1 offensive / 0 defensive column, Data4 1 = show. Attack strength is the sum of the
    ''' attackers' shot values against the (visible) defenders, defence strength the sum of the
    ''' defenders' values against those shots: a shot kills in proportion to attack / (attack + defence).
    ''' Hidden defenders (fog of war) give no totals: "unknown odds".
    ''' </summary>
    Public Function CombatPreviewStats(ByVal x As Integer, ByVal y As Integer) As SimpleStringList
        Dim res As New SimpleStringList
        If Not OnMap(x, y, 0) Then Return res
        Dim cc As New CombatClass(game)
        cc.DryRun = True
        cc.InitBattle(x, y, 0, game.EditObj.OrderType, 2)
        cc.CombatRound = 1

        ' One representative individual per subformation (all of an SF start alike), with its count.
        Dim rep(1)() As Integer
        Dim cnt(1)() As Integer
        Dim repCounter(1) As Integer
        rep(0) = New Integer() {}
        rep(1) = New Integer() {}
        cnt(0) = New Integer() {}
        cnt(1) = New Integer() {}
        repCounter(0) = -1
        repCounter(1) = -1
        Dim hidden As Boolean = False
        Dim fow As Boolean = game.Data.FOWOn And game.Data.Round > 0
        Dim lastSf As Integer = -1
        For i As Integer = 0 To cc.ICounter
            Dim ind As CombatClass.IndividualClass = cc.IList(i)
            If ind.IAttacker = 0 And fow AndAlso CanWeSeeUnit(ind.IUnr, game.Data.Turn) <= 0 Then
                hidden = True
            Else
                If ind.ISFNr <> lastSf Then
                    repCounter(ind.IAttacker) += 1
                    ReDim Preserve rep(ind.IAttacker)(repCounter(ind.IAttacker))
                    ReDim Preserve cnt(ind.IAttacker)(repCounter(ind.IAttacker))
                    rep(ind.IAttacker)(repCounter(ind.IAttacker)) = i
                    cnt(ind.IAttacker)(repCounter(ind.IAttacker)) = 0
                    lastSf = ind.ISFNr
                End If
                cnt(ind.IAttacker)(repCounter(ind.IAttacker)) += 1
            End If
        Next
        Dim nAtt As Integer = 0
        For j As Integer = 0 To repCounter(1)
            nAtt += cnt(1)(j)
        Next
        Dim nDef As Integer = 0
        For j As Integer = 0 To repCounter(0)
            nDef += cnt(0)(j)
        Next
        If nAtt = 0 Then Return res
        AddPreview(res, "Attacking troops#Men, guns and vehicles that join the attack.", 25, nAtt, 1)
        If nDef > 0 Then AddPreview(res, "Defending troops#Men, guns and vehicles seen on the hex.", 27, nDef, 0)
        If nDef = 0 And hidden Then Return res

        Dim attTot, defTot, w As Double
        Dim offM(11), defM(11) As Double
        Dim offW, defW As Double
        Dim nMods As Integer = 0
        If cc.CustomCalls.HasCustumCalls() Then nMods = Math.Max(0, CInt(cc.CustomCalls.numberOfMods()))
        Dim cusM(nMods * 2) As Double
        Dim s9 As String = ""
        Dim av, dv As Single
        For a As Integer = 0 To repCounter(1)
            For t As Integer = 0 To repCounter(0)
                w = CDbl(cnt(1)(a)) * cnt(0)(t)
                cc.ShotValues(rep(1)(a), rep(0)(t), False, False, av, dv, s9)
                attTot += w * av / nDef
                defTot += w * dv / nAtt
                For k As Integer = 0 To 11
                    offM(k) += w * cc.LastMods(k)
                Next
                For k As Integer = 0 To Math.Min(nMods * 2, cc.LastCustomMods.Length) - 1
                    cusM(k) += w * cc.LastCustomMods(k)
                Next
                offW += w
                cc.ShotValues(rep(0)(t), rep(1)(a), True, False, av, dv, s9)
                For k As Integer = 0 To 11
                    defM(k) += w * cc.LastMods(k)
                Next
                defW += w
            Next
        Next
        If nDef > 0 Then
            ' Offensive mods: the attackers' shots; attack type hit points: the defenders' shots at them.
            AddPreview(res, "Readiness#Attackers' readiness (100 = full attack value, 0 = half).", 1, Pct(offM(0), offW), 1)
            AddPreview(res, "Experience#Attackers' experience (up to +50%).", 2, Pct(offM(1), offW), 1)
            AddPreview(res, "Attack type#The attack option's attack value.", 3, Pct(offM(2), offW), 1)
            AddPreview(res, "River#Attacking across a river without a bridge.", 4, Pct(offM(3), offW), 1)
            AddPreview(res, "Terrain attack#The troop types' attack modifier for the target's landscape.", 5, Pct(offM(4), offW), 1)
            AddPreview(res, "Dice#The battle and unit dice.", 6, Pct(offM(9), offW), 1)
            AddPreview(res, "First round#Attackers fight at -20% in the first round.", 7, Pct(offM(10), offW), 1)
            AddPreview(res, "Small battlegroup#Units with fewer than 10 troops in the battle.", 8, Pct(offM(11), offW), 1)
            AddPreview(res, "Hit points#The attack option's hit points of the attackers.", 9, Pct(defM(8), defW), 1)
            ' Defensive mods: the defenders as targets, then their own return fire.
            AddPreview(res, "Terrain defence#The defending troop types' defence modifier for the landscape.", 10, Pct(offM(5), offW), 0)
            AddPreview(res, "Entrenchment#Defenders' entrenchment with the landscape's (+0.5% hit points a point).", 11, Pct(offM(6), offW), 0)
            AddPreview(res, "Readiness#Defenders' readiness for their return fire.", 13, Pct(defM(0), defW), 0)
            AddPreview(res, "Experience#Defenders' experience for their return fire.", 14, Pct(defM(1), defW), 0)
            ' Custom modifiers (CustomCombatCalls), icons from 15 on.
            For m As Integer = 0 To nMods - 1
                Dim nm As String = cc.CustomCalls.GetModName(m)
                AddPreview(res, nm & "#Custom attack modifier '" & nm & "'.", Math.Min(24, 15 + m), Pct(cusM(m * 2), offW), 1)
                AddPreview(res, nm & "#Custom defence modifier '" & nm & "'.", Math.Min(24, 15 + m), Pct(cusM(m * 2 + 1), offW), 0)
            Next
        End If
        AddPreview(res, "Attack strength#Sum of the attackers' attack values.", 26, CInt(Math.Round(attTot)), 1)
        AddPreview(res, "Defence strength#Sum of the defenders' hit points against them.", 28, CInt(Math.Round(defTot)), 0)
        Return res
    End Function

    ' Weighted mean factor as a percent change (1.2 -> 20).
    Private Function Pct(ByVal sum As Double, ByVal weight As Double) As Integer
        If weight <= 0 Then Return 0
        Return CInt(Math.Round((sum / weight - 1) * 100))
    End Function

    Private Sub AddPreview(ByVal res As SimpleStringList, ByVal id As String, ByVal icon As Integer, ByVal value As Integer, ByVal offensive As Integer)
        res.Add(id, 0, icon, value, offensive, 1, 0, False, False)
    End Sub

End Class
