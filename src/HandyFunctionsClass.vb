Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip

''' <summary>
''' The game rules the windows ask about (game.HandyFunctionsObj): recon and visibility under fog of
''' war, hex geometry, unit figures (AP, power, supply, fuel, weight, staff, HQ power), the HQ chain,
''' regime relations, names and texts, transport and engineering checks, and a few host helpers
''' (map centring, load, zip, screenshot). Everything is computed from game.Data.
''' </summary>
Partial Public Class HandyFunctionsClass
    Public game As GameClass

    ''' <summary>Result of CanProduceItem: result True when the location may (still) produce the item.</summary>
    Public Class ProduceCheckResult
        Public result As Boolean
    End Class

    Public Sub New(ByVal tGame As GameClass)
        game = tGame
    End Sub

    ' ---------------------------------------------------------------------------------------
    ' Small helpers
    ' ---------------------------------------------------------------------------------------

    Private Function ValidUnit(ByVal unr As Integer) As Boolean
        Return unr > -1 AndAlso unr <= game.Data.UnitCounter
    End Function

    Private Function OnMap(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        If map < 0 Or map > game.Data.MapCounter Then Return False
        Return x >= 0 And y >= 0 And x <= game.Data.MapObj(map).MapWidth And y <= game.Data.MapObj(map).MapHeight
    End Function

    Private Function UnitMap(ByVal unr As Integer) As Integer
        Dim m As Integer = game.Data.UnitObj(unr).Map
        If m < 0 Then m = 0
        Return m
    End Function

    Private Function UnitOnMap(ByVal unr As Integer) As Boolean
        If Not ValidUnit(unr) Then Return False
        Return OnMap(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, UnitMap(unr))
    End Function

    ''' <summary>Sum over the unit's subformations of Qty times the SF type's value number what (see TypeValue).</summary>
    Private Function SumSF(ByVal unr As Integer, ByVal what As Integer, Optional ByVal theater As Integer = -1, Optional ByVal notTheater As Integer = -1) As Single
        Dim total As Single = 0
        If Not ValidUnit(unr) Then Return 0
        For i As Integer = 0 To game.Data.UnitObj(unr).SFCount
            Dim sf As Integer = game.Data.UnitObj(unr).SFList(i)
            Dim t As Integer = game.Data.SFObj(sf).Type
            If theater <= -1 OrElse game.Data.SFTypeObj(t).Theater = theater Then
                If notTheater <= -1 OrElse game.Data.SFTypeObj(t).Theater <> notTheater Then
                    total += game.Data.SFObj(sf).Qty * TypeValue(t, what)
                End If
            End If
        Next
        Return total
    End Function

    ''' <summary>
    ''' Value number what of SF type t (for SumSF): 1 PowerPts, 2 Ratio (1 when not above 0), 3 PowerPts of
    ''' artillery, 4 ReconPts, 5 ZOCPts, 6 StackPts, 7 Weight, 8 CarryCap, 9 FuelForMove, 10 SupplyUse,
    ''' 11 SupplyCarry, 12 FuelCarry, 13 all fuel use, 14 SupplyForAttack of artillery, 15 SupplyCarry of
    ''' artillery, 16 SupplyForAttack, 17 FuelForAttack, 18 SupplyForAttackDef, 19 FuelForAttackDef,
    ''' 20 StaffPts, 21 PowerPts of non-staff, 22 PowerPts (at least 1) of engineers. Artillery: ArtRange &gt; 0.
    ''' </summary>
    Private Function TypeValue(ByVal t As Integer, ByVal what As Integer) As Single
        Select Case what
            Case 1
                Return game.Data.SFTypeObj(t).PowerPts
            Case 2
                If game.Data.SFTypeObj(t).Ratio > 0 Then
                    Return game.Data.SFTypeObj(t).Ratio
                Else
                    Return 1
                End If
            Case 3
                If game.Data.SFTypeObj(t).ArtRange > 0 Then
                    Return game.Data.SFTypeObj(t).PowerPts
                Else
                    Return 0
                End If
            Case 4
                Return game.Data.SFTypeObj(t).ReconPts
            Case 5
                Return game.Data.SFTypeObj(t).ZOCPts
            Case 6
                Return game.Data.SFTypeObj(t).StackPts
            Case 7
                Return game.Data.SFTypeObj(t).Weight
            Case 8
                Return game.Data.SFTypeObj(t).CarryCap
            Case 9
                Return game.Data.SFTypeObj(t).FuelForMove
            Case 10
                Return game.Data.SFTypeObj(t).SupplyUse
            Case 11
                Return game.Data.SFTypeObj(t).SupplyCarry
            Case 12
                Return game.Data.SFTypeObj(t).FuelCarry
            Case 13
                Return game.Data.SFTypeObj(t).FuelForMove + game.Data.SFTypeObj(t).FuelForAttack + game.Data.SFTypeObj(t).FuelForAttackDef
            Case 14
                If game.Data.SFTypeObj(t).ArtRange > 0 Then
                    Return game.Data.SFTypeObj(t).SupplyForAttack
                Else
                    Return 0
                End If
            Case 15
                If game.Data.SFTypeObj(t).ArtRange > 0 Then
                    Return game.Data.SFTypeObj(t).SupplyCarry
                Else
                    Return 0
                End If
            Case 16
                Return game.Data.SFTypeObj(t).SupplyForAttack
            Case 17
                Return game.Data.SFTypeObj(t).FuelForAttack
            Case 18
                Return game.Data.SFTypeObj(t).SupplyForAttackDef
            Case 19
                Return game.Data.SFTypeObj(t).FuelForAttackDef
            Case 20
                Return game.Data.SFTypeObj(t).StaffPts
            Case 21
                If game.Data.SFTypeObj(t).StaffPts > 0 Then
                    Return 0
                Else
                    Return game.Data.SFTypeObj(t).PowerPts
                End If
            Case 22
                If game.Data.SFTypeObj(t).EP > 0 Then
                    Return Math.Max(1, game.Data.SFTypeObj(t).PowerPts)
                Else
                    Return 0
                End If
        End Select
        Return 0
    End Function

    ''' <summary>Quantity-weighted average of subformation value number what (see SFValue); 0 for a unit without troops.</summary>
    Private Function AverageSF(ByVal unr As Integer, ByVal what As Integer) As Integer
        Dim total, qty As Single
        If Not ValidUnit(unr) Then Return 0
        For i As Integer = 0 To game.Data.UnitObj(unr).SFCount
            Dim sf As Integer = game.Data.UnitObj(unr).SFList(i)
            total += game.Data.SFObj(sf).Qty * SFValue(sf, what)
            qty += game.Data.SFObj(sf).Qty
        Next
        If qty <= 0 Then Return 0
        Return CInt(total / qty)
    End Function

    ''' <summary>Value number what of subformation sf (for AverageSF): 1 Rdn, 2 Xp, 3 Mor, 4 BaseMorale of its people (0 without), 5 CurrentEntrench, 6 Vigor.</summary>
    Private Function SFValue(ByVal sf As Integer, ByVal what As Integer) As Single
        Select Case what
            Case 1
                Return game.Data.SFObj(sf).Rdn
            Case 2
                Return game.Data.SFObj(sf).Xp
            Case 3
                Return game.Data.SFObj(sf).Mor
            Case 4
                If game.Data.SFObj(sf).People >= 0 And game.Data.SFObj(sf).People <= game.Data.PeopleCounter Then
                    Return game.Data.PeopleObj(game.Data.SFObj(sf).People).BaseMorale
                Else
                    Return 0
                End If
            Case 5
                Return game.Data.SFObj(sf).CurrentEntrench
            Case 6
                Return game.Data.SFObj(sf).Vigor
        End Select
        Return 0
    End Function

    ' ---------------------------------------------------------------------------------------
    ' Regime relations (RegimeRel: 0 war, 1 peace, 2 alliance)
    ' ---------------------------------------------------------------------------------------

    Public Function IsAlliedOrSelf(ByVal regA As Integer, ByVal regB As Integer, Optional ByVal notUsed As Boolean = False) As Boolean
        If regA < 0 Or regB < 0 Then Return False
        If regA = regB Then Return True
        If regA > game.Data.RegimeCounter Or regB > game.Data.RegimeCounter Then Return False
        Return game.Data.RegimeObj(regA).RegimeRel(regB) = 2
    End Function

    Public Function IsHostileNotSelf(ByVal regA As Integer, ByVal regB As Integer) As Boolean
        If regA < 0 Or regB < 0 Or regA = regB Then Return False
        If regA > game.Data.RegimeCounter Or regB > game.Data.RegimeCounter Then Return False
        Return game.Data.RegimeObj(regA).RegimeRel(regB) = 0
    End Function

    Public Function GetHumanPlayers() As Integer
        Dim n As Integer = 0
        For r As Integer = 0 To game.Data.RegimeCounter
            If game.Data.RegimeObj(r).AI = False Then n += 1
        Next
        Return n
    End Function

    ' ---------------------------------------------------------------------------------------
    ' Hex geometry: flat-topped hexes in columns, odd columns shifted down by half a hex.
    ' Directions: 1 up, 2 right-up, 3 right-down, 4 down, 5 left-down, 6 left-up.
    ' ---------------------------------------------------------------------------------------

    Public Function HexNeighbour(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal dir As Integer) As Coordinate
        Dim c As New Coordinate
        Dim odd As Integer = x And 1
        c.x = x : c.y = y : c.map = map
        Select Case dir
            Case 1 : c.y = y - 1
            Case 2 : c.x = x + 1 : c.y = y - 1 + odd
            Case 3 : c.x = x + 1 : c.y = y + odd
            Case 4 : c.y = y + 1
            Case 5 : c.x = x - 1 : c.y = y + odd
            Case 6 : c.x = x - 1 : c.y = y - 1 + odd
        End Select
        c.onmap = (dir >= 1 And dir <= 6) AndAlso OnMap(c.x, c.y, map)
        Return c
    End Function

    ''' <summary>Hex steps between two hexes (odd-column offset to cube coordinates); 9999 across maps.</summary>
    Public Function Distance(ByVal x1 As Integer, ByVal y1 As Integer, ByVal m1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, Optional ByVal m2 As Integer = 0) As Integer
        If m1 <> m2 Then Return 9999
        Dim z1 As Integer = y1 - (x1 - (x1 And 1)) \ 2
        Dim z2 As Integer = y2 - (x2 - (x2 And 1)) \ 2
        Dim dx As Integer = x2 - x1
        Dim dz As Integer = z2 - z1
        Dim dy As Integer = -dx - dz
        Return Math.Max(Math.Abs(dx), Math.Max(Math.Abs(dy), Math.Abs(dz)))
    End Function

    Private Function HexCentreX(ByVal x As Integer) As Single
        Return x * 96.0F
    End Function

    Private Function HexCentreY(ByVal x As Integer, ByVal y As Integer) As Single
        Return y * 96.0F + (x And 1) * 48.0F
    End Function

    ''' <summary>Direction (1..6) in which the hex (ux, uy) lies seen from (tx, ty); the closest of the six.</summary>
    Public Function HexFacing(ByVal tx As Integer, ByVal ty As Integer, ByVal map As Integer, ByVal ux As Integer, ByVal uy As Integer) As Integer
        Dim vx As Single = HexCentreX(ux) - HexCentreX(tx)
        Dim vy As Single = HexCentreY(ux, uy) - HexCentreY(tx, ty)
        Dim best As Integer = 1
        Dim bestDot As Double = Double.MinValue
        ' neighbour offsets at zoom 1 (columns 96 apart, rows 96 apart, half a row is 48)
        Dim ox() As Single = {0, 0, 96, 96, 0, -96, -96}
        Dim oy() As Single = {0, -96, -48, 48, 96, 48, -48}
        If vx = 0 And vy = 0 Then Return 1
        For d As Integer = 1 To 6
            Dim dot As Double = (vx * ox(d) + vy * oy(d)) / Math.Sqrt(ox(d) * ox(d) + oy(d) * oy(d))
            If dot > bestDot Then bestDot = dot : best = d
        Next
        Return best
    End Function

    ''' <summary>The hex whose centre is nearest to a point given in zoom-1 pixel units.</summary>
    Private Function HexAtPoint(ByVal px As Single, ByVal py As Single) As Coordinate
        Dim c As New Coordinate
        Dim col As Integer = CInt(Math.Round(px / 96.0F))
        Dim bestD As Single = Single.MaxValue
        For cx As Integer = col - 1 To col + 1
            Dim row As Integer = CInt(Math.Round((py - (cx And 1) * 48.0F) / 96.0F))
            For cy As Integer = row - 1 To row + 1
                Dim ddx As Single = HexCentreX(cx) - px
                Dim ddy As Single = HexCentreY(cx, cy) - py
                Dim d As Single = ddx * ddx + ddy * ddy
                If d < bestD Then bestD = d : c.x = cx : c.y = cy
            Next
        Next
        Return c
    End Function

    ''' <summary>
    ''' Line of sight from (x, y) on map 0 up to range hexes, into EditObj.TempLos(0).Value: range - distance + 1
    ''' (at least 1) where visible, 0 elsewhere. A hex in between blocks the line when its landscape has
    ''' Obstruction > 0 or it stands higher than both ends.
    ''' </summary>
    Public Sub SetTempLos(ByVal x As Integer, ByVal y As Integer, ByVal range As Integer, Optional ByVal notUsed As Boolean = False)
        Dim map As Integer = 0
        Dim w As Integer = game.Data.MapObj(map).MapWidth
        Dim h As Integer = game.Data.MapObj(map).MapHeight
        If IsNothing(game.EditObj.TempLos) Then ReDim game.EditObj.TempLos(game.Data.MapCounter)
        If game.EditObj.TempLos.GetUpperBound(0) < game.Data.MapCounter Then ReDim Preserve game.EditObj.TempLos(game.Data.MapCounter)
        game.EditObj.TempLos(map) = New MapMatrix2(w, h)
        If Not OnMap(x, y, map) Then Return
        Dim h0 As Integer = game.Data.MapObj(map).HexObj(x, y).HeightLevel
        For tx As Integer = Math.Max(0, x - range) To Math.Min(w, x + range)
            For ty As Integer = Math.Max(0, y - range - 1) To Math.Min(h, y + range + 1)
                Dim dist As Integer = Distance(x, y, map, tx, ty, map)
                If dist <= range Then
                    Dim visible As Boolean = True
                    If dist > 1 Then
                        Dim h1 As Integer = game.Data.MapObj(map).HexObj(tx, ty).HeightLevel
                        Dim steps As Integer = dist * 3
                        For s As Integer = 1 To steps - 1
                            Dim f As Single = s / steps
                            Dim c As Coordinate = HexAtPoint(HexCentreX(x) + f * (HexCentreX(tx) - HexCentreX(x)), HexCentreY(x, y) + f * (HexCentreY(tx, ty) - HexCentreY(x, y)))
                            If (c.x <> x Or c.y <> y) And (c.x <> tx Or c.y <> ty) Then
                                If OnMap(c.x, c.y, map) Then
                                    Dim hx As HexClass = game.Data.MapObj(map).HexObj(c.x, c.y)
                                    If game.Data.LandscapeTypeObj(hx.LandscapeType).Obstruction > 0 Or (hx.HeightLevel > h0 And hx.HeightLevel > h1) Then
                                        visible = False
                                        Exit For
                                    End If
                                End If
                            End If
                        Next
                    End If
                    If visible Then game.EditObj.TempLos(map).Value(tx, ty) = Math.Max(1, range - dist + 1)
                End If
            Next
        Next
    End Sub

    ' ---------------------------------------------------------------------------------------
    ' Recon and visibility
    ' ---------------------------------------------------------------------------------------

    ''' <summary>
    ''' Effective recon: with rule 419 on, recon beyond the full-information level (RuleVar 56) adds
    ''' nothing, so the value is capped there; otherwise the raw points.
    ''' </summary>
    Public Function GetEffectiveRecon(ByVal pts As Integer) As Integer
        If pts < 0 Then Return 0
        If game.Data.RuleVar(419) > 0 AndAlso game.Data.RuleVar(56) > 0 Then
            Return Math.Min(pts, CInt(game.Data.RuleVar(56)))
        End If
        Return pts
    End Function

    ''' <summary>
    ''' Recon points the regime has on a hex: the largest of its stored ReconPts, MaxRecon (for the side
    ''' on turn) and the recon its own and allied units on the hex or next to it give (GetUnitRecon).
    ''' </summary>
    Private Function HexReconFor(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal regime As Integer) As Integer
        Dim hx As HexClass = game.Data.MapObj(map).HexObj(x, y)
        Dim pts As Integer = 0
        If regime > -1 AndAlso Not IsNothing(hx.ReconPts) AndAlso regime <= hx.ReconPts.GetUpperBound(0) Then pts = hx.ReconPts(regime)
        If regime = game.Data.Turn Then pts = Math.Max(pts, hx.MaxRecon)
        Dim live As Integer = 0
        For u As Integer = 0 To game.Data.UnitCounter
            Dim uo As UnitClass = game.Data.UnitObj(u)
            If uo.PreDef <= -1 AndAlso IsAlliedOrSelf(regime, uo.Regime) AndAlso UnitOnMap(u) AndAlso UnitMap(u) = map Then
                If Distance(x, y, map, uo.X, uo.Y, map) <= 1 Then live += GetUnitRecon(u)
            End If
        Next
        Return Math.Max(pts, live)
    End Function

    ''' <summary>
    ''' What the regime knows of the unit. .x is the level: 3 full, 2 composition blurred, 1 spotted only,
    ''' 0 unseen; .y is the points above the spot level RuleVar(55), at most RuleVar(56) - RuleVar(55), so
    ''' blur = y / (RV56 - RV55). The points are the regime's effective recon on the unit's hex minus the
    ''' hide points of the landscape. Own, allied, setup-round and no-fog cases give 3. With
    ''' reconOnly False a unit already Identified is known at least at level 2 and a Spotted one at 1.
    ''' </summary>
    Public Function GetReconMinusHide(ByVal unr As Integer, ByVal regime As Integer, Optional ByVal reconOnly As Boolean = False) As Coordinate
        Dim c As New Coordinate
        Dim spot As Single = game.Data.RuleVar(55)
        Dim full As Single = game.Data.RuleVar(56)
        Dim span As Integer = CInt(Math.Max(0, full - spot))
        c.x = 0 : c.y = 0
        If Not ValidUnit(unr) Then Return c
        Dim u As UnitClass = game.Data.UnitObj(unr)
        If Not game.Data.FOWOn Or game.Data.Round = 0 Or IsAlliedOrSelf(regime, u.Regime) Then
            c.x = 3 : c.y = span
            Return c
        End If
        If Not UnitOnMap(unr) Then Return c
        Dim map As Integer = UnitMap(unr)
        Dim pts As Integer = GetEffectiveRecon(HexReconFor(u.X, u.Y, map, regime))
        pts -= game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(u.X, u.Y).LandscapeType).HidePts
        If pts >= full Then
            c.x = 3 : c.y = span
        ElseIf pts >= spot Then
            c.x = 2 : c.y = CInt(pts - spot)
        ElseIf pts > 0 Then
            c.x = 1 : c.y = 0
        End If
        If Not reconOnly Then
            If u.Identified And c.x < 2 Then c.x = 2 : c.y = 0
            If u.Spotted And c.x < 1 Then c.x = 1
        End If
        If c.y > span Then c.y = span
        If c.y < 0 Then c.y = 0
        Return c
    End Function

    ''' <summary>Visibility of a unit to a regime: the recon level (0 = unseen, &gt;0 visible).</summary>
    Public Function CanWeSeeUnit(ByVal unr As Integer, ByVal regime As Integer) As Integer
        If Not ValidUnit(unr) Then Return 0
        Return GetReconMinusHide(unr, regime, False).x
    End Function

    ''' <summary>A unit hostile to the regime stands in the hex and the regime can see it.</summary>
    Public Function VisibleEnemyUnitsInHex(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal regime As Integer, Optional ByVal b1 As Boolean = False, Optional ByVal b2 As Boolean = False, Optional ByVal b3 As Boolean = False) As Boolean
        If Not OnMap(x, y, map) Then Return False
        Dim hx As HexClass = game.Data.MapObj(map).HexObj(x, y)
        For i As Integer = 0 To hx.UnitCounter
            Dim u As Integer = hx.UnitList(i)
            If IsHostileNotSelf(regime, game.Data.UnitObj(u).Regime) AndAlso CanWeSeeUnit(u, regime) > 0 Then Return True
        Next
        Return False
    End Function

    Public Function VisibleEnemyUnitsInOrAroundHEx(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal regime As Integer, Optional ByVal b1 As Boolean = False, Optional ByVal b2 As Boolean = False, Optional ByVal b3 As Boolean = False) As Boolean
        If VisibleEnemyUnitsInHex(x, y, map, regime, b1, b2, b3) Then Return True
        For d As Integer = 1 To 6
            Dim c As Coordinate = HexNeighbour(x, y, map, d)
            If c.onmap AndAlso VisibleEnemyUnitsInHex(c.x, c.y, map, regime, b1, b2, b3) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Seeds VB Rnd from the unit, the index and the round so that blurred figures stay the same on every
    ''' redraw within a round. The caller calls Randomize() after its draw.
    ''' </summary>
    Public Sub RandomizeForUnit(ByVal unr As Integer, ByVal idx As Integer)
        Rnd(-1)
        Randomize(CDbl(unr) * 7919 + CDbl(idx) * 104729 + CDbl(game.Data.Round) * 31)
    End Sub

    ' ---------------------------------------------------------------------------------------
    ' Unit figures
    ' ---------------------------------------------------------------------------------------

    ''' <summary>Lowest action points among the unit's subformations (0 without troops).</summary>
    Public Function GetLowestAp(ByVal unr As Integer, Optional ByVal notUsed As Boolean = False) As Integer
        If Not ValidUnit(unr) Then Return 0
        Dim u As UnitClass = game.Data.UnitObj(unr)
        If u.SFCount < 0 Then Return 0
        Dim low As Integer = Integer.MaxValue
        For i As Integer = 0 To u.SFCount
            low = Math.Min(low, game.Data.SFObj(u.SFList(i)).Ap)
        Next
        Return low
    End Function

    ''' <summary>Power points: Qty x PowerPts of the type, over all subformations.</summary>
    Public Function GetPowerPtsAbsolute(ByVal unr As Integer, Optional ByVal b1 As Boolean = False, Optional ByVal b2 As Boolean = False) As Integer
        Return CInt(SumSF(unr, 1)) ' PowerPts
    End Function

    ''' <summary>
    ''' Displayed strength: power points (usePowerPts, rule 847) or troop count (Qty x Ratio). Under fog,
    ''' for an enemy at recon level 2 (reconY &gt;= 0) the figure is blurred by a stable random factor
    ''' between f and 2 - f (f = reconY / (RV56 - RV55)); an enemy known below level 2 gives -1 (unknown).
    ''' </summary>
    Public Function GetPower(ByVal unr As Integer, ByVal regime As Integer, Optional ByVal b1 As Boolean = False, Optional ByVal b2 As Boolean = False, Optional ByVal b3 As Boolean = True, Optional ByVal reconY As Integer = -1, Optional ByVal fullRecon As Boolean = False, Optional ByVal usePowerPts As Boolean = False) As Integer
        If Not ValidUnit(unr) Then Return 0
        Dim value As Single
        If usePowerPts Then
            value = GetPowerPtsAbsolute(unr)
        Else
            value = SumSF(unr, 2) ' Ratio
        End If
        Dim own As Boolean = IsAlliedOrSelf(regime, game.Data.UnitObj(unr).Regime) Or Not game.Data.FOWOn Or game.Data.Round = 0
        If own Or fullRecon Then Return CInt(value)
        If reconY >= 0 Then
            Dim span As Single = game.Data.RuleVar(56) - game.Data.RuleVar(55)
            Dim f As Single = 1
            If span > 0 Then f = Math.Min(1, reconY / span)
            RandomizeForUnit(unr, -1)
            Dim factor As Single = f + Rnd() * (1 - f) * 2
            Randomize()
            Return Math.Max(1, CInt(Int(value * factor)))
        End If
        If GetReconMinusHide(unr, regime).x >= 3 Then Return CInt(value)
        Return -1
    End Function

    ''' <summary>Start strength: the power of the unit's predefined template (TOE) when it has one, else its current power.</summary>
    Public Function GetStartPower(ByVal unr As Integer) As Integer
        If Not ValidUnit(unr) Then Return 0
        Dim u As UnitClass = game.Data.UnitObj(unr)
        If u.Historical > -1 AndAlso u.HistoricalSubPart > -1 Then
            Dim hu As HistoricalUnitClass = game.Data.HistoricalUnitObj(u.Historical)
            If Not IsNothing(hu.SubParts) AndAlso u.HistoricalSubPart <= hu.SubParts.GetUpperBound(0) Then
                Dim t As Integer = GetPreDef(hu.SubParts(u.HistoricalSubPart))
                If t > -1 And t <> unr Then Return GetPowerPtsAbsolute(t)
            End If
        End If
        Return GetPowerPtsAbsolute(unr)
    End Function

    ''' <summary>The template unit (PreDef = predef), -1 when none.</summary>
    Public Function GetPreDef(ByVal predef As Integer) As Integer
        If predef < 0 Then Return -1
        For u As Integer = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).PreDef = predef Then Return u
        Next
        Return -1
    End Function

    ''' <summary>Break threshold %: a unit breaks below 100 - average morale percent of its start power.</summary>
    Public Function GetBreakPercent(ByVal unr As Integer) As Integer
        Return Math.Max(0, Math.Min(100, 100 - GetAverageMor(unr)))
    End Function

    Public Function GetAverageRdn(ByVal unr As Integer) As Integer
        Return AverageSF(unr, 1) ' Rdn
    End Function

    Public Function GetAverageXp(ByVal unr As Integer) As Integer
        Return AverageSF(unr, 2) ' Xp
    End Function

    Public Function GetAverageMor(ByVal unr As Integer) As Integer
        Return AverageSF(unr, 3) ' Mor
    End Function

    Public Function GetAverageBaseMor(ByVal unr As Integer) As Integer
        Return AverageSF(unr, 4) ' BaseMorale
    End Function

    Public Function GetAverageEntrench(ByVal unr As Integer) As Integer
        Return AverageSF(unr, 5) ' CurrentEntrench
    End Function

    Public Function GetAverageVigor(ByVal unr As Integer) As Integer
        Return AverageSF(unr, 6) ' Vigor
    End Function

    Public Function GetMaxArtRange(ByVal unr As Integer, Optional ByVal notUsed As Integer = 0) As Integer
        Return MaxTypeValue(unr, False)
    End Function

    Public Function GetMaxDirectRange(ByVal unr As Integer, Optional ByVal notUsed As Integer = 0) As Integer
        Return MaxTypeValue(unr, True)
    End Function

    ' The largest ArtRange (direct: directRange) of the unit's subformation types that still have troops (0 for none).
    Private Function MaxTypeValue(ByVal unr As Integer, ByVal direct As Boolean) As Integer
        Dim r As Integer = 0
        If Not ValidUnit(unr) Then Return 0
        For i As Integer = 0 To game.Data.UnitObj(unr).SFCount
            Dim sf As Integer = game.Data.UnitObj(unr).SFList(i)
            If game.Data.SFObj(sf).Qty > 0 Then
                If direct Then
                    r = Math.Max(r, game.Data.SFTypeObj(game.Data.SFObj(sf).Type).directRange)
                Else
                    r = Math.Max(r, game.Data.SFTypeObj(game.Data.SFObj(sf).Type).ArtRange)
                End If
            End If
        Next
        Return r
    End Function

    ''' <summary>% of the unit's power points in subformations with an artillery range.</summary>
    Public Function GetArtPercent(ByVal unr As Integer, Optional ByVal notUsed As Boolean = False) As Integer
        Dim all As Single = GetPowerPtsAbsolute(unr)
        If all <= 0 Then Return 0
        Dim art As Single = SumSF(unr, 3) ' PowerPts of artillery
        Return CInt(100 * art / all)
    End Function

    Public Function HasUnitAirSF(ByVal unr As Integer, Optional ByVal b1 As Boolean = False, Optional ByVal b2 As Boolean = False, Optional ByVal b3 As Boolean = False) As Boolean
        Return HasTheater(unr, 2)
    End Function

    Public Function HasUnitNavySF(ByVal unr As Integer) As Boolean
        Return HasTheater(unr, 1)
    End Function

    Private Function HasTheater(ByVal unr As Integer, ByVal theater As Integer) As Boolean
        If Not ValidUnit(unr) Then Return False
        For i As Integer = 0 To game.Data.UnitObj(unr).SFCount
            Dim sf As Integer = game.Data.UnitObj(unr).SFList(i)
            If game.Data.SFObj(sf).Qty > 0 AndAlso game.Data.SFTypeObj(game.Data.SFObj(sf).Type).Theater = theater Then Return True
        Next
        Return False
    End Function

    ''' <summary>The people with the largest share of the unit's troops; the regime's people when it has none.</summary>
    Public Function GetUnitPeople(ByVal unr As Integer) As Integer
        If Not ValidUnit(unr) Then Return 0
        Dim u As UnitClass = game.Data.UnitObj(unr)
        Dim best As Integer = -1
        Dim bestQty As Integer = -1
        For i As Integer = 0 To u.SFCount
            Dim p As Integer = game.Data.SFObj(u.SFList(i)).People
            Dim q As Integer = 0
            For j As Integer = 0 To u.SFCount
                If game.Data.SFObj(u.SFList(j)).People = p Then q += game.Data.SFObj(u.SFList(j)).Qty
            Next
            If q > bestQty Then bestQty = q : best = p
        Next
        If best < 0 AndAlso u.Regime > -1 Then best = game.Data.RegimeObj(u.Regime).People
        If best < 0 Then best = 0
        Return best
    End Function

    Public Function GetUnitRecon(ByVal unr As Integer, Optional ByVal notUsed As Integer = 0, Optional ByVal notUsed2 As Boolean = False) As Integer
        Return CInt(SumSF(unr, 4)) ' ReconPts
    End Function

    Public Function GetUnitZOC(ByVal unr As Integer) As Integer
        Return CInt(SumSF(unr, 5)) ' ZOCPts
    End Function

    Public Function GetUnitStackPts(ByVal unr As Integer) As Integer
        Return CInt(SumSF(unr, 6)) ' StackPts
    End Function

    Public Function GetHexStackPts(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Integer
        If Not OnMap(x, y, map) Then Return 0
        Dim total As Integer = 0
        Dim hx As HexClass = game.Data.MapObj(map).HexObj(x, y)
        For i As Integer = 0 To hx.UnitCounter
            total += GetUnitStackPts(hx.UnitList(i))
        Next
        Return total
    End Function

    ''' <summary>Stack points of the unit as the regime sees it: 0 for a unit it cannot see.</summary>
    Public Function GetStackWithFOW(ByVal unr As Integer, ByVal regime As Integer, Optional ByVal notUsed As Boolean = False) As Integer
        If CanWeSeeUnit(unr, regime) < 1 Then Return 0
        Return GetUnitStackPts(unr)
    End Function

    ''' <summary>Air overstack efficiency at a hex: 1 when the air subformations' stack points fit in the stack limit, else limit / stack.</summary>
    Public Function GetAirFieldStackModifier(ByVal x As Integer, ByVal y As Integer, Optional ByVal regime As Integer = -1) As Single
        If Not OnMap(x, y, 0) Then Return 1
        Dim air As Single = 0
        Dim hx As HexClass = game.Data.MapObj(0).HexObj(x, y)
        For i As Integer = 0 To hx.UnitCounter
            Dim u As Integer = hx.UnitList(i)
            If regime <= -1 OrElse game.Data.UnitObj(u).Regime = regime Then
                air += SumSF(u, 6, 2) ' StackPts
            End If
        Next
        Dim limit As Single = game.Data.RuleVar(UnitPtsEnum.StackPts)
        If air <= 0 Or limit <= 0 Or air <= limit Then Return 1
        Return limit / air
    End Function

    ' ---------------------------------------------------------------------------------------
    ' Weight, carrying and transport (Theater 0 land, 1 navy, 2 air)
    ' ---------------------------------------------------------------------------------------

    Public Function GetUnitNonSeaWeight(ByVal unr As Integer, Optional ByVal notUsed As Boolean = False) As Integer
        Return CInt(SumSF(unr, 7, -1, 1)) ' Weight
    End Function

    ''' <summary>
    ''' Extra weight the unit hauls: the supply above what its troops can store (UnitSupplyStore) and the
    ''' fuel above its fuel reserve, one weight point each. Above 0 the unit moves at supply-dump speed.
    ''' </summary>
    Public Function GetUnitExcessWeight(ByVal unr As Integer) As Integer
        If Not ValidUnit(unr) Then Return 0
        Dim u As UnitClass = game.Data.UnitObj(unr)
        Return Math.Max(0, u.Supply - UnitSupplyStore(unr)) + Math.Max(0, u.Fuel - UnitMaximumFuelReserve(unr))
    End Function

    ''' <summary>Carry capacity of the unit's subformations of a theater; with free True what is left after its passengers' weight.</summary>
    Public Function GetUnitCarryCap(ByVal unr As Integer, Optional ByVal theater As Integer = 1, Optional ByVal free As Boolean = False) As Integer
        If Not ValidUnit(unr) Then Return 0
        Dim cap As Integer = CInt(SumSF(unr, 8, theater)) ' CarryCap
        If Not free Then Return cap
        Dim used As Integer = 0
        Dim u As UnitClass = game.Data.UnitObj(unr)
        For i As Integer = 0 To u.PassengerCounter
            used += GetUnitNonSeaWeight(u.PassengerList(i))
        Next
        Return Math.Max(0, cap - used)
    End Function

    ''' <summary>A unit can transport others when its land carry capacity exceeds its own land weight.</summary>
    Public Function CanTransport(ByVal unr As Integer) As Boolean
        If Not ValidUnit(unr) Then Return False
        Dim cap As Integer = CInt(SumSF(unr, 8, 0)) ' CarryCap
        Dim w As Integer = CInt(SumSF(unr, 7, 0)) ' Weight
        Return cap > 0 And cap > w
    End Function

    ''' <summary>
    ''' Movement check. False when the unit is off the map, has no AP or hauls excess weight. Unless ignoreFuel,
    ''' also False when its fuel is below what its subformations burn for one move (FuelForMove).
    ''' </summary>
    Public Function CanUnitMoveFreeCheck(ByVal unr As Integer, Optional ByVal ignoreFuel As Boolean = False) As Boolean
        If Not UnitOnMap(unr) Then Return False
        If GetLowestAp(unr) <= 0 Then Return False
        If GetUnitExcessWeight(unr) > 0 Then Return False
        If Not ignoreFuel Then
            Dim need As Single = SumSF(unr, 9) ' FuelForMove
            If need > 0 And game.Data.UnitObj(unr).Fuel < need Then Return False
        End If
        Return True
    End Function

    ''' <summary>An on-map unit with action points left.</summary>
    Public Function CanUnitMove2(ByVal unr As Integer) As Boolean
        Return UnitOnMap(unr) AndAlso GetLowestAp(unr) > 0
    End Function

    ''' <summary>
    ''' Move type logo. .y = the slowest subformation (highest landscape MoveCost for its move type on the
    ''' unit's hex), .x = that type's symbol sprite. A unit with excess weight moves at supply-dump speed: .x =
    ''' SUPPLIESSYMBOL, .y = -1. Below recon level 2 both are -1.
    ''' </summary>
    Public Function GetMoveTypeLogo(ByVal unr As Integer, ByVal recon As Coordinate, Optional ByVal notUsed As Boolean = True) As Coordinate
        Dim c As New Coordinate
        c.x = -1 : c.y = -1
        If Not ValidUnit(unr) Or recon.x < 2 Then Return c
        Dim u As UnitClass = game.Data.UnitObj(unr)
        If GetUnitExcessWeight(unr) > 0 Then
            c.x = CInt(game.SUPPLIESSYMBOL)
            Return c
        End If
        Dim lt As Integer = -1
        If UnitOnMap(unr) Then lt = game.Data.MapObj(UnitMap(unr)).HexObj(u.X, u.Y).LandscapeType
        Dim worst As Single = Single.MinValue
        For i As Integer = 0 To u.SFCount
            Dim sf As Integer = u.SFList(i)
            Dim mt As Integer = game.Data.SFObj(sf).MoveType
            If mt < 0 Then mt = game.Data.SFTypeObj(game.Data.SFObj(sf).Type).MoveType
            Dim cost As Single = 0
            If lt > -1 AndAlso mt > -1 AndAlso mt <= game.Data.LandscapeTypeObj(lt).MoveCost.GetUpperBound(0) Then cost = game.Data.LandscapeTypeObj(lt).MoveCost(mt)
            If cost > worst Then
                worst = cost
                c.y = sf
                c.x = game.Data.SFTypeObj(game.Data.SFObj(sf).Type).SymbolSpriteID
            End If
        Next
        Return c
    End Function

    ''' <summary>
    ''' Groups the subformations into display slots (Data1, ascending, one entry per slot with Data2 = 1).
    ''' Split (or at most 8 SFs): one slot per SF, Data3 = 0. Merged with more than 8: SFs of one
    ''' reinforcement type share a slot (Data3 = 1), and if still more than 8, SFs of one unit group
    ''' (Data3 = 2). Id = the representative SF (largest Qty), Data4 = the slot's total Qty.
    ''' </summary>
    Public Function Get8Subformations(ByVal unr As Integer, Optional ByVal notUsed As Integer = 0, Optional ByVal split As Boolean = False) As SimpleList
        Dim list As New SimpleList
        If Not ValidUnit(unr) Then Return list
        Dim u As UnitClass = game.Data.UnitObj(unr)
        Dim mode As Integer = 0
        If Not split And u.SFCount + 1 > 8 Then
            mode = 1
            If CountGroups(unr, 1) > 8 Then mode = 2
        End If
        Dim keys() As Integer = New Integer() {}
        Dim reps() As Integer = New Integer() {}
        Dim qtys() As Integer = New Integer() {}
        Dim keyCounter As Integer = -1
        For i As Integer = 0 To u.SFCount
            Dim sf As Integer = u.SFList(i)
            Dim key As Integer = GroupKey(sf, mode, i)
            Dim k As Integer = Array.IndexOf(keys, key)
            If k < 0 Then
                keyCounter += 1
                ReDim Preserve keys(keyCounter)
                ReDim Preserve reps(keyCounter)
                ReDim Preserve qtys(keyCounter)
                keys(keyCounter) = key : reps(keyCounter) = sf : qtys(keyCounter) = game.Data.SFObj(sf).Qty
            Else
                qtys(k) += game.Data.SFObj(sf).Qty
                If game.Data.SFObj(sf).Qty > game.Data.SFObj(reps(k)).Qty Then reps(k) = sf
            End If
        Next
        For k As Integer = 0 To keyCounter
            list.Add(reps(k), 0, k, 1, mode, qtys(k), 0, False, False)
        Next
        Return list
    End Function

    Private Function GroupKey(ByVal sf As Integer, ByVal mode As Integer, ByVal index As Integer) As Integer
        Dim t As Integer = game.Data.SFObj(sf).Type
        If mode = 1 Then
            If game.Data.SFTypeObj(t).ReinforcementType > -1 Then Return game.Data.SFTypeObj(t).ReinforcementType
            Return 1000000 + t
        ElseIf mode = 2 Then
            Return game.Data.SFTypeObj(t).UnitGroup
        End If
        Return index
    End Function

    Private Function CountGroups(ByVal unr As Integer, ByVal mode As Integer) As Integer
        Dim keys() As Integer = New Integer() {}
        Dim keyCounter As Integer = -1
        For i As Integer = 0 To game.Data.UnitObj(unr).SFCount
            Dim key As Integer = GroupKey(game.Data.UnitObj(unr).SFList(i), mode, i)
            If Array.IndexOf(keys, key) < 0 Then
                keyCounter += 1
                ReDim Preserve keys(keyCounter)
                keys(keyCounter) = key
            End If
        Next
        Return keyCounter + 1
    End Function

    ' ---------------------------------------------------------------------------------------
    ' Supply, fuel and stockpile
    ' ---------------------------------------------------------------------------------------

    ''' <summary>Supply the unit consumes per round (Qty x SupplyUse of the type).</summary>
    Public Function UnitSupplyUse(ByVal unr As Integer, Optional ByVal notUsed As Boolean = False, Optional ByVal notUsed2 As Integer = -1) As Integer
        Return CInt(SumSF(unr, 10)) ' SupplyUse
    End Function

    ''' <summary>Supply the unit can store (Qty x SupplyCarry of the type).</summary>
    Public Function UnitSupplyStore(ByVal unr As Integer, Optional ByVal notUsed As Integer = -1) As Integer
        Return CInt(SumSF(unr, 11)) ' SupplyCarry
    End Function

    Public Function UnitMaximumFuelReserve(ByVal unr As Integer) As Integer
        Return CInt(SumSF(unr, 12)) ' FuelCarry
    End Function

    Public Function DoesUnitUseFuel(ByVal unr As Integer) As Boolean
        Return SumSF(unr, 13) > 0 ' all fuel use
    End Function

    ''' <summary>Artillery ammunition used per round of fire: Qty x SupplyForAttack of the subformations with an artillery range.</summary>
    Public Function GetStockpileUsePerRound(ByVal unr As Integer) As Integer
        Return CInt(SumSF(unr, 14)) ' SupplyForAttack of artillery
    End Function

    ''' <summary>Stockpile capacity: Qty x SupplyCarry of the subformations with an artillery range.</summary>
    Public Function GetMaxStockpile(ByVal unr As Integer) As Integer
        Return CInt(SumSF(unr, 15)) ' SupplyCarry of artillery
    End Function

    ''' <summary>Supply an HQ can hand out: its own stock plus that of a location of its regime under it.</summary>
    Public Function GetRealHQSupplyPts(ByVal unr As Integer) As Integer
        If Not ValidUnit(unr) Then Return 0
        Dim u As UnitClass = game.Data.UnitObj(unr)
        Dim pts As Integer = u.Supply
        If UnitOnMap(unr) Then
            Dim hx As HexClass = game.Data.MapObj(UnitMap(unr)).HexObj(u.X, u.Y)
            If hx.Location > -1 AndAlso hx.Regime = u.Regime Then pts += game.Data.LocObj(hx.Location).supply
        End If
        Return pts
    End Function

    ''' <summary>Shortage penalty % (-100..0): how far the stock covers the need; 0 with no need.</summary>
    Private Function ShortageMod(ByVal have As Single, ByVal need As Single) As Integer
        If need <= 0 Or have >= need Then Return 0
        Return -CInt(100 * (1 - Math.Max(0, have) / need))
    End Function

    Public Function GetAverageOffensiveMod_SupplyOnly(ByVal unr As Integer, Optional ByVal supply As Boolean = True, Optional ByVal fuel As Boolean = True) As Integer
        If Not ValidUnit(unr) Then Return 0
        Dim m As Integer = 0
        If supply Then m = Math.Min(m, ShortageMod(game.Data.UnitObj(unr).Supply, SumSF(unr, 16))) ' SupplyForAttack
        If fuel Then m = Math.Min(m, ShortageMod(game.Data.UnitObj(unr).Fuel, SumSF(unr, 17))) ' FuelForAttack
        Return m
    End Function

    Public Function GetAverageDefensiveMod_SupplyOnly(ByVal unr As Integer, Optional ByVal supply As Boolean = True, Optional ByVal fuel As Boolean = True) As Integer
        If Not ValidUnit(unr) Then Return 0
        Dim m As Integer = 0
        If supply Then m = Math.Min(m, ShortageMod(game.Data.UnitObj(unr).Supply, SumSF(unr, 18))) ' SupplyForAttackDef
        If fuel Then m = Math.Min(m, ShortageMod(game.Data.UnitObj(unr).Fuel, SumSF(unr, 19))) ' FuelForAttackDef
        Return m
    End Function

    Public Function GetAverageOffensiveMod(ByVal unr As Integer) As Integer
        Return Math.Max(-100, Math.Min(0, GetAverageOffensiveMod_SupplyOnly(unr, True, True)))
    End Function

    Public Function GetAverageDefensiveMod(ByVal unr As Integer) As Integer
        Return Math.Max(-100, Math.Min(0, GetAverageDefensiveMod_SupplyOnly(unr, True, True)))
    End Function

    ''' <summary>Fuel regime slot: the slot named "oil" + RuleVar(949) (-1 when rule 949 is off, no such slot or the hex is off the map).</summary>
    Public Function GetFuelSlot949(ByVal regime As Integer, ByVal x As Integer, ByVal y As Integer) As Integer
        If game.Data.RuleVar(949) < 1 Then Return -1
        If Not OnMap(x, y, 0) Then Return -1
        Dim name As String = "oil" & game.Data.RuleVar(949).ToString()
        For i As Integer = 0 To game.Data.RegimeSlotName.GetUpperBound(0)
            If game.Data.RegimeSlotName(i) = name Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Effective supply request % after the HQ chain: the unit's % (or pct when &gt;= 0) times each
    ''' superior HQ's standing-order %.
    ''' </summary>
    Public Function GetAggregatedSupplyRequest(ByVal unr As Integer, Optional ByVal pct As Integer = -1) As Integer
        If Not ValidUnit(unr) Then Return 0
        Dim p As Single
        If pct >= 0 Then
            p = pct
        Else
            p = game.Data.UnitObj(unr).SOSupReqPercent
        End If
        Dim h As Integer = game.Data.UnitObj(unr).HQ
        Dim guard As Integer = 0
        While h > -1 And guard < 100
            p = p * game.Data.UnitObj(h).SOSupReqPercent / 100
            h = game.Data.UnitObj(h).HQ
            guard += 1
        End While
        Return CInt(p)
    End Function

    ''' <summary>
    ''' Effective replacement request % after the HQ chain; 0 (disband) and 999 (priority) of the unit
    ''' itself pass through, and an HQ at 999 counts as 100.
    ''' </summary>
    Public Function GetAggregatedReplacementRequest(ByVal unr As Integer, Optional ByVal pct As Integer = -1) As Integer
        If Not ValidUnit(unr) Then Return 0
        Dim p As Single
        If pct >= 0 Then
            p = pct
        Else
            p = game.Data.UnitObj(unr).SOReplacementPercent
        End If
        If p = 0 Or p = 999 Then Return CInt(p)
        Dim h As Integer = game.Data.UnitObj(unr).HQ
        Dim guard As Integer = 0
        While h > -1 And guard < 100
            Dim hp As Single = game.Data.UnitObj(h).SOReplacementPercent
            If hp = 999 Then hp = 100
            p = p * hp / 100
            h = game.Data.UnitObj(h).HQ
            guard += 1
        End While
        Return CInt(p)
    End Function

    ' ---------------------------------------------------------------------------------------
    ' Staff, HQ chain and HQ power
    ' ---------------------------------------------------------------------------------------

    Public Function GetStaffPoints(ByVal unr As Integer) As Integer
        Return CInt(SumSF(unr, 20)) ' StaffPts
    End Function

    ''' <summary>
    ''' Staff needed: one staff point per 10 power points commanded, i.e. the power points of the unit's
    ''' non-staff troops and of every unit directly under it, divided by 10 and rounded up.
    ''' </summary>
    Public Function GetStaffNeeded(ByVal unr As Integer) As Integer
        If Not ValidUnit(unr) Then Return 0
        Dim total As Single = SumSF(unr, 21) ' PowerPts of non-staff
        For u As Integer = 0 To game.Data.UnitCounter
            If u <> unr AndAlso game.Data.UnitObj(u).HQ = unr AndAlso game.Data.UnitObj(u).PreDef = -1 Then total += GetPowerPtsAbsolute(u)
        Next
        Return CInt(Math.Ceiling(total / 10))
    End Function

    ''' <summary>Staff XP multiplier: staff points weighted Xp / 100 x StaffCombatMod (or StaffMoraleMod) over the staff.</summary>
    Private Function StaffMod(ByVal unr As Integer, ByVal morale As Boolean) As Single
        Dim x2, x3 As Single
        If Not ValidUnit(unr) Then Return 0
        For i As Integer = 0 To game.Data.UnitObj(unr).SFCount
            Dim sf As Integer = game.Data.UnitObj(unr).SFList(i)
            Dim t As Integer = game.Data.SFObj(sf).Type
            Dim pts As Single = game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(t).StaffPts
            Dim md As Integer
            If morale Then
                md = game.Data.SFTypeObj(t).StaffMoraleMod
            Else
                md = game.Data.SFTypeObj(t).StaffCombatMod
            End If
            x2 += pts
            x3 += pts * (game.Data.SFObj(sf).Xp / 100.0F) * md
        Next
        If x2 <= 0 Then Return 0
        Return x3 / x2
    End Function

    Public Function GetStaffCombatMod(ByVal unr As Integer) As Single
        Return StaffMod(unr, False)
    End Function

    Public Function GetStaffMoraleMod(ByVal unr As Integer) As Single
        Return StaffMod(unr, True)
    End Function

    ''' <summary>
    ''' HQ staff coverage %: staff / needed x 100 (not capped; the callers cap at 100). With xpWeighted
    ''' the coverage (capped at 100) is weighted by the staff's average Xp. 0 for hq -1.
    ''' </summary>
    Public Function GetStaffPercent(ByVal hq As Integer, Optional ByVal xpWeighted As Boolean = False, Optional ByVal notUsed As Integer = 0, Optional ByVal notUsed2 As Integer = 0) As Integer
        If Not ValidUnit(hq) Then Return 0
        Dim staff As Single = GetStaffPoints(hq)
        Dim need As Single = GetStaffNeeded(hq)
        Dim cover As Single
        If need <= 0 Then
            If staff > 0 Then
                cover = 100
            Else
                cover = 0
            End If
        Else
            cover = 100 * staff / need
        End If
        If Not xpWeighted Then Return CInt(cover)
        Dim xp As Single = 0
        Dim q As Single = 0
        For i As Integer = 0 To game.Data.UnitObj(hq).SFCount
            Dim sf As Integer = game.Data.UnitObj(hq).SFList(i)
            Dim pts As Single = game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(game.Data.SFObj(sf).Type).StaffPts
            xp += pts * game.Data.SFObj(sf).Xp
            q += pts
        Next
        If q <= 0 Then Return 0
        Return CInt(Math.Min(100, cover) * (xp / q) / 100)
    End Function

    ''' <summary>
    ''' HQ power % reaching the unit: the HQ's staff coverage (max 100), minus 10 points for every hex
    ''' beyond 5 between the unit and the HQ. 0 without an HQ or with either off the map.
    ''' </summary>
    Public Function Gethqpow(ByVal unr As Integer, Optional ByVal notUsed As Boolean = False) As Integer
        If Not ValidUnit(unr) Then Return 0
        Dim h As Integer = game.Data.UnitObj(unr).HQ
        If Not ValidUnit(h) Then Return 0
        If Not UnitOnMap(unr) Or Not UnitOnMap(h) Then Return 0
        Dim pow As Integer = Math.Min(100, GetStaffPercent(h, False))
        Dim dist As Integer = Distance(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, UnitMap(unr), game.Data.UnitObj(h).X, game.Data.UnitObj(h).Y, UnitMap(h))
        pow -= 10 * Math.Max(0, dist - 5)
        Return Math.Max(0, pow)
    End Function

    ''' <summary>The unit is a direct or indirect subordinate of hq.</summary>
    Public Function IsUnitInHQChain(ByVal unr As Integer, ByVal hq As Integer) As Boolean
        If Not ValidUnit(unr) Or Not ValidUnit(hq) Or unr = hq Then Return False
        Dim h As Integer = game.Data.UnitObj(unr).HQ
        Dim guard As Integer = 0
        While h > -1 And guard < 100
            If h = hq Then Return True
            h = game.Data.UnitObj(h).HQ
            guard += 1
        End While
        Return False
    End Function

    ''' <summary>Number of (real, non-template) units that belong to the historical unit; 0 for -1.</summary>
    Public Function GetHistoricalsSubUnitCount(ByVal hist As Integer) As Integer
        If hist < 0 Then Return 0
        Dim n As Integer = 0
        For u As Integer = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).Historical = hist AndAlso game.Data.UnitObj(u).PreDef = -1 Then n += 1
        Next
        Return n
    End Function

    Public Function CheckIsBattlegroup(ByVal unr As Integer) As Boolean
        If Not ValidUnit(unr) Then Return False
        Dim h As Integer = game.Data.UnitObj(unr).Historical
        Return h > -1 AndAlso game.Data.HistoricalUnitObj(h).BattleGroup > -1
    End Function

    ''' <summary>Number of the commander's traits that are shown (HisVarValue &gt; 0).</summary>
    Public Function GetVisibleHisVar(ByVal hist As Integer) As Integer
        If hist < 0 Or hist > game.Data.HistoricalUnitCounter Then Return 0
        Dim hu As HistoricalUnitClass = game.Data.HistoricalUnitObj(hist)
        Dim n As Integer = 0
        For i As Integer = 0 To hu.HisVarCount
            If hu.HisVarValue(i) > 0 Then n += 1
        Next
        Return n
    End Function

    ''' <summary>PP cost of switching the unit's HQ: 1 PP per 100 power points; free for a unit without HQ.</summary>
    Public Function ExtraHQSwitchPPCost(ByVal unr As Integer) As Integer
        If Not ValidUnit(unr) Then Return 0
        If game.Data.UnitObj(unr).HQ = -1 Then Return 0
        Return GetPowerPtsAbsolute(unr) \ 100
    End Function

    ''' <summary>
    ''' Rule 983 front zones (AreaCode slot RuleVar(983)): a unit is in its correct zone when the hex has
    ''' the same area code as its HQ's hex. Units without an HQ on the map, or off the map, always are.
    ''' </summary>
    Public Function CheckIfInCorrectFrontzone(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer) As Boolean
        If game.Data.RuleVar(983) <= 0 Or Not ValidUnit(unr) Then Return True
        Dim h As Integer = game.Data.UnitObj(unr).HQ
        If Not UnitOnMap(h) Or Not OnMap(x, y, 0) Then Return True
        Dim slot As Integer = CInt(game.Data.RuleVar(983))
        Dim a() As Integer = game.Data.MapObj(0).HexObj(x, y).AreaCode
        Dim b() As Integer = game.Data.MapObj(0).HexObj(game.Data.UnitObj(h).X, game.Data.UnitObj(h).Y).AreaCode
        If IsNothing(a) OrElse slot > a.GetUpperBound(0) Then Return True
        Return a(slot) = b(slot)
    End Function

    ' ---------------------------------------------------------------------------------------
    ' Attacks, engineering
    ' ---------------------------------------------------------------------------------------

    ''' <summary>
    ''' May the unit land-attack the target hex: own unit (side on turn), adjacent, target not sea, a
    ''' hostile regime holds the hex or has a unit in it. Data = % of the land power points in
    ''' subformations with AP left (OK when above 0).
    ''' </summary>
    Public Function CanDoLandAttack2(ByVal unr As Integer, ByVal target As Coordinate) As OrderResult
        Dim res As New OrderResult
        res.OK = False : res.Data = 0
        If Not UnitOnMap(unr) Then Return res
        Dim u As UnitClass = game.Data.UnitObj(unr)
        Dim map As Integer = UnitMap(unr)
        If u.Regime <> game.Data.Turn Then Return res
        If Not OnMap(target.x, target.y, map) Then Return res
        If Distance(u.X, u.Y, map, target.x, target.y, map) <> 1 Then Return res
        Dim hx As HexClass = game.Data.MapObj(map).HexObj(target.x, target.y)
        If game.Data.LandscapeTypeObj(hx.LandscapeType).IsSea Then Return res
        Dim hostile As Boolean = IsHostileNotSelf(u.Regime, hx.Regime)
        For i As Integer = 0 To hx.UnitCounter
            If IsHostileNotSelf(u.Regime, game.Data.UnitObj(hx.UnitList(i)).Regime) Then hostile = True
        Next
        If Not hostile Then Return res
        Dim all, able As Single
        For i As Integer = 0 To u.SFCount
            Dim sf As Integer = u.SFList(i)
            Dim t As Integer = game.Data.SFObj(sf).Type
            If game.Data.SFTypeObj(t).Theater = 0 Then
                Dim p As Single = game.Data.SFObj(sf).Qty * Math.Max(1, game.Data.SFTypeObj(t).PowerPts)
                all += p
                If game.Data.SFObj(sf).Ap > 0 Then able += p
            End If
        Next
        If all <= 0 Or able <= 0 Then Return res
        res.Data = CInt(Math.Max(1, Math.Floor(100 * able / all)))
        res.OK = True
        Return res
    End Function

    ''' <summary>There is a bridge on one of the hex's sides, and the hex is held by the side on turn or an ally.</summary>
    Public Function CanWeBlowBridge(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        If Not OnMap(x, y, map) Then Return False
        Dim hx As HexClass = game.Data.MapObj(map).HexObj(x, y)
        If Not IsAlliedOrSelf(game.Data.Turn, hx.Regime) Then Return False
        For d As Integer = 0 To 5
            If hx.Bridge(d) Then Return True
        Next
        Return False
    End Function

    ''' <summary>Bridge demolition points: power points of the engineer subformations (type EP &gt; 0).</summary>
    Public Function GetBlowBridgePts(ByVal unr As Integer) As Integer
        Return CInt(SumSF(unr, 22)) ' PowerPts of engineers
    End Function

    ''' <summary>Engineering points the unit has: the sum of its subformations' positive EP.</summary>
    Public Function GetUnitEP(ByVal unr As Integer) As Integer
        If Not ValidUnit(unr) Then Return 0
        Dim ep As Integer = 0
        For i As Integer = 0 To game.Data.UnitObj(unr).SFCount
            Dim sf As Integer = game.Data.UnitObj(unr).SFList(i)
            If game.Data.SFObj(sf).EP > 0 Then ep += game.Data.SFObj(sf).EP
        Next
        Return ep
    End Function

    ''' <summary>
    ''' The unit can build infrastructure: it has EP and at least one neighbouring hex is not hostile
    ''' (across a river, the far side must not be an enemy hex).
    ''' </summary>
    Public Function CanUnitInfra(ByVal unr As Integer) As Boolean
        If GetUnitEP(unr) <= 0 Or Not UnitOnMap(unr) Then Return False
        Dim u As UnitClass = game.Data.UnitObj(unr)
        Dim map As Integer = UnitMap(unr)
        For d As Integer = 1 To 6
            Dim c As Coordinate = HexNeighbour(u.X, u.Y, map, d)
            If c.onmap AndAlso Not IsHostileNotSelf(u.Regime, game.Data.MapObj(map).HexObj(c.x, c.y).Regime) Then Return True
        Next
        Return False
    End Function

    ' ---------------------------------------------------------------------------------------
    ' Production and cards
    ' ---------------------------------------------------------------------------------------

    ''' <summary>
    ''' Whether the location may produce the item for the regime: the item type exists, the location
    ''' exists and its hex belongs to the regime, and the item is not blocked (ItemTypeObj.Blocked).
    ''' </summary>
    Public Function CanProduceItem(ByVal loc As Integer, ByVal regime As Integer, ByVal item As Integer, Optional ByVal notUsed As Integer = -1, Optional ByVal notUsed2 As Boolean = False, Optional ByVal notUsed3 As Boolean = True) As ProduceCheckResult
        Dim r As New ProduceCheckResult
        r.result = False
        If loc < 0 Or loc > game.Data.LocCounter Then Return r
        If item < 0 Or item > game.Data.ItemTypeCounter Then Return r
        Dim l As LocationClass = game.Data.LocObj(loc)
        If Not OnMap(l.X, l.Y, 0) OrElse game.Data.MapObj(0).HexObj(l.X, l.Y).Regime <> regime Then Return r
        If game.Data.ItemTypeObj(item).Blocked Then Return r
        r.result = True
        Return r
    End Function

    ''' <summary>At least one hex of map 0 carries the card's area value in its area slot.</summary>
    Public Function CardSelectHexTestPossible(ByVal card As Integer, ByVal areaSlot As Integer, ByVal areaValue As Integer) As Boolean
        If areaSlot < 0 Then Return False
        Dim m As MapClass = game.Data.MapObj(0)
        For x As Integer = 0 To m.MapWidth
            For y As Integer = 0 To m.MapHeight
                Dim a() As Integer = m.HexObj(x, y).AreaCode
                If Not IsNothing(a) AndAlso areaSlot <= a.GetUpperBound(0) AndAlso a(areaSlot) = areaValue Then Return True
            Next
        Next
        Return False
    End Function

    ''' <summary>At least one unit was marked selectable (TempUnitSelectable) by the card's pre-event.</summary>
    Public Function CardSelectUnitTestPossible(ByVal card As Integer) As Boolean
        For u As Integer = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).TempUnitSelectable Then Return True
        Next
        Return False
    End Function

    ' ---------------------------------------------------------------------------------------
    ' Names and texts
    ' ---------------------------------------------------------------------------------------

    ''' <summary>Index of the string list with that ID, -1 when there is none.</summary>
    Public Function GetStringListByID(ByVal id As Integer) As Integer
        For i As Integer = 0 To game.Data.StringListCounter
            If game.Data.StringListObj(i).ID = id Then Return i
        Next
        Return -1
    End Function

    ''' <summary>The name of the location on the hex, else of its landscape type.</summary>
    Public Function GetHexName(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, Optional ByVal notUsed As Boolean = False) As String
        If Not OnMap(x, y, map) Then Return ""
        Dim hx As HexClass = game.Data.MapObj(map).HexObj(x, y)
        If hx.Location > -1 AndAlso Len(game.Data.LocObj(hx.Location).Name) > 0 Then Return game.Data.LocObj(hx.Location).Name
        If hx.Location2 > -1 AndAlso hx.Location2 <= game.Data.LocCounter AndAlso Len(game.Data.LocObj(hx.Location2).Name) > 0 Then Return game.Data.LocObj(hx.Location2).Name
        Return game.Data.LandscapeTypeObj(hx.LandscapeType).Name
    End Function

    ''' <summary>Description of the selected hex: name, landscape, hide points, roads, rivers, owner.</summary>
    Public Function GetLandscapeMouseOverText() As String
        Dim map As Integer = game.EditObj.MapSelected
        If Not OnMap(game.SelectX, game.SelectY, map) Then Return ""
        Dim hx As HexClass = game.Data.MapObj(map).HexObj(game.SelectX, game.SelectY)
        Dim lt As LandscapeTypeClass = game.Data.LandscapeTypeObj(hx.LandscapeType)
        Dim s As String = GetHexName(game.SelectX, game.SelectY, map) & vbCrLf
        s &= "Landscape: " & lt.Name & vbCrLf
        s &= "Hide points: " & lt.HidePts.ToString()
        For d As Integer = 0 To 5
            If hx.RoadType(d) > -1 Then s &= vbCrLf & "Road: " & game.Data.RoadTypeObj(hx.RoadType(d)).Name : Exit For
        Next
        For d As Integer = 0 To 5
            If hx.RiverType(d) > -1 Then s &= vbCrLf & "River: " & game.Data.RiverTypeObj(hx.RiverType(d)).Name : Exit For
        Next
        If hx.Regime > -1 Then s &= vbCrLf & "Owner: " & game.Data.RegimeObj(hx.Regime).Name
        Return s
    End Function

    Private Shared ReadOnly MonthNames() As String = {"January", "February", "March", "April", "May", "June", "July", "August", "September", "October", "November", "December"}

    Public Function GetMonth(ByVal m As Integer) As String
        If m < 1 Or m > 12 Then Return ""
        Return MonthNames(m - 1)
    End Function

    ''' <summary>Caption of management tab n (1..3).</summary>
    Public Function GetUDSmanagementTabName(ByVal n As Integer, Optional ByVal notUsed As Boolean = False) As String
        Return "Management " & n.ToString()
    End Function

    ' ---------------------------------------------------------------------------------------
    ' Map helpers: clicks and centring
    ' ---------------------------------------------------------------------------------------

    ''' <summary>
    ''' The unit under a pixel (relX, relY) of a 128 x 96 zoom-1 hex: the map draws the top of the stack
    ''' (UnitList(UnitCounter)) as a 76 x 76 counter centred in the hex, so a click on that counter gives
    ''' the topmost unit the side on turn can see; elsewhere, or with no visible unit, -1.
    ''' </summary>
    Public Function ClickOnHexGivesUnit(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal notUsed As Boolean, ByVal button As Integer, ByVal relX As Integer, ByVal relY As Integer) As Integer
        If Not OnMap(x, y, map) Then Return -1
        If relX < (128 - 76) \ 2 Or relX >= (128 + 76) \ 2 Or relY < (96 - 76) \ 2 Or relY >= (96 + 76) \ 2 Then Return -1
        Dim hx As HexClass = game.Data.MapObj(map).HexObj(x, y)
        For i As Integer = hx.UnitCounter To 0 Step -1
            If CanWeSeeUnit(hx.UnitList(i), game.Data.Turn) > 0 Then Return hx.UnitList(i)
        Next
        Return -1
    End Function

    ''' <summary>Hexes of the map window in columns and rows at the current zoom.</summary>
    Private Sub VisibleHexes(ByRef cols As Integer, ByRef rows As Integer)
        Dim step1 As Integer = 96
        If game.EditObj.Zoom = 0 Then step1 = 48
        If game.EditObj.Zoom < 0 Then step1 = 24
        Dim w As Integer = Math.Max(step1, game.ScreenWidth - 320)
        Dim h As Integer = Math.Max(step1, game.ScreenHeight - 75 - 150)
        cols = Math.Max(1, w \ step1)
        rows = Math.Max(1, h \ step1)
    End Sub

    ''' <summary>Sets game.CornerX/CornerY so that the map window is centred on the hex, kept within the map.</summary>
    Public Sub SetcornerXY2(Optional ByVal x As Integer = -1, Optional ByVal y As Integer = -1, Optional ByVal notUsed As Boolean = False)
        If x = -1 Then x = game.SelectX
        If y = -1 Then y = game.SelectY
        If x < 0 Or y < 0 Then Return
        Dim map As Integer = Math.Max(0, game.EditObj.MapSelected)
        Dim cols, rows As Integer
        VisibleHexes(cols, rows)
        Dim cx As Integer = x - cols \ 2
        Dim cy As Integer = y - rows \ 2
        cx = Math.Min(cx, game.Data.MapObj(map).MapWidth + 1 - cols)
        cy = Math.Min(cy, game.Data.MapObj(map).MapHeight + 1 - rows)
        game.CornerX = Math.Max(0, cx)
        game.CornerY = Math.Max(0, cy)
    End Sub

    Public Sub CenterOnXY(ByVal x As Integer, ByVal y As Integer, Optional ByVal notUsed As Boolean = False, Optional ByVal notUsed2 As Integer = -1, Optional ByVal notUsed3 As Integer = -1)
        SetcornerXY2(x, y, False)
    End Sub

    ' ---------------------------------------------------------------------------------------
    ' Temp buffers of EditObj (one matrix per map)
    ' ---------------------------------------------------------------------------------------

    Private Function NewMatrices(ByVal fill As Integer) As MapMatrix2()
        Dim a(game.Data.MapCounter) As MapMatrix2
        For m As Integer = 0 To game.Data.MapCounter
            a(m) = New MapMatrix2(game.Data.MapObj(m).MapWidth, game.Data.MapObj(m).MapHeight)
            If fill <> 0 Then
                For x As Integer = 0 To game.Data.MapObj(m).MapWidth
                    For y As Integer = 0 To game.Data.MapObj(m).MapHeight
                        a(m).Value(x, y) = fill
                    Next
                Next
            End If
        Next
        Return a
    End Function

    Public Sub RedimTempValue(Optional ByVal fill As Integer = 0)
        game.EditObj.TempValue = NewMatrices(fill)
    End Sub

    Public Sub RedimTempValue2(Optional ByVal fill As Integer = 0)
        game.EditObj.TempValue2 = NewMatrices(fill)
    End Sub

    Public Sub RedimTempValueSpecial(Optional ByVal fill As Integer = 0)
        game.EditObj.TempValueSpecial = NewMatrices(fill)
    End Sub

    Public Sub RedimTempValueSpecial2(Optional ByVal fill As Integer = 0)
        game.EditObj.TempValueSpecial2 = NewMatrices(fill)
    End Sub

    Public Sub RedimTempCameFrom()
        Dim a(game.Data.MapCounter) As MapMatrix2Coordinate
        For m As Integer = 0 To game.Data.MapCounter
            a(m) = New MapMatrix2Coordinate(game.Data.MapObj(m).MapWidth, game.Data.MapObj(m).MapHeight)
        Next
        game.EditObj.TempCameFrom = a
    End Sub

    Public Sub RedimTempAttack(Optional ByVal notUsed As Boolean = True)
        Dim a(game.Data.MapCounter) As MapMatrix2Plus6
        For m As Integer = 0 To game.Data.MapCounter
            a(m) = New MapMatrix2Plus6(game.Data.MapObj(m).MapWidth, game.Data.MapObj(m).MapHeight)
        Next
        game.EditObj.TempAttack = a
    End Sub

    ' ---------------------------------------------------------------------------------------
    ' Files: load, zip, screenshot
    ' ---------------------------------------------------------------------------------------

    ''' <summary>Loads the game named by Data.LoadGame (as given, or under AppPath) into game.Data and clears the selection.</summary>
    Public Sub LoadGameNow()
        Dim name As String = game.Data.LoadGame
        If Len(name) = 0 Then Return
        Dim path As String = name
        If Not File.Exists(path) AndAlso File.Exists(game.AppPath & name) Then path = game.AppPath & name
        game.Data = DataClass.LoadFromFile(path)
        game.Data.LoadGame = ""
        game.SelectX = -1
        game.SelectY = -1
        game.EditObj.UnitSelected = -1
    End Sub

    ''' <summary>Writes path &amp; ".zip" holding the file.</summary>
    Public Sub ZipFile(ByVal path As String)
        If Not File.Exists(path) Then Return
        Using fs As FileStream = File.Create(path & ".zip")
            Using zs As New ZipOutputStream(fs)
                Dim entry As New ZipEntry(System.IO.Path.GetFileName(path))
                entry.DateTime = File.GetLastWriteTime(path)
                zs.PutNextEntry(entry)
                Dim bytes() As Byte = File.ReadAllBytes(path)
                zs.Write(bytes, 0, bytes.Length)
                zs.CloseEntry()
            End Using
        End Using
    End Sub

    ''' <summary>Saves a PNG of the main form to AppPath &amp; "screenshots/" (prefix, round, regime, n).</summary>
    Public Sub doscreenshot(ByVal prefix As String, ByVal n As Integer)
        If IsNothing(game.FormRef) Then Return
        Dim dir As String = game.AppPath & "screenshots/"
        Directory.CreateDirectory(dir)
        Dim w As Integer = Math.Max(1, game.FormRef.ClientSize.Width)
        Dim h As Integer = Math.Max(1, game.FormRef.ClientSize.Height)
        Using bmp As New Bitmap(w, h)
            game.FormRef.DrawToBitmap(bmp, New Rectangle(0, 0, w, h))
            bmp.Save(dir & prefix & "_" & game.Data.Round.ToString() & "_" & game.Data.Turn.ToString() & "_" & n.ToString() & ".png", Imaging.ImageFormat.Png)
        End Using
    End Sub
End Class
