''' <summary>
''' A hex: landscape, owner, location, units, roads/rivers/bridges per side (0..5 = directions
''' 1..6) and the per-regime values (index = regime) the windows show.
''' </summary>
Public Class HexClass
    Public LandscapeType As Integer
    Public SpriteNr As Integer
    Public Location As Integer = -1
    Public Location2 As Integer = -1
    Public Regime As Integer = -1
    Public VP As Integer
    Public MaxRecon As Integer
    Public MaxLos As Integer
    Public HeightLevel As Integer
    Public UnitCounter As Integer = -1
    Public UnitList() As Integer = New Integer() {}
    Public RoadType() As Integer = {-1, -1, -1, -1, -1, -1}
    Public RiverType() As Integer = {-1, -1, -1, -1, -1, -1}
    Public Bridge(5) As Boolean
    Public LISpoints(5) As Integer
    Public AreaCode(9) As Integer
    Public ReconPts() As Integer = New Integer() {}
    Public ZocPts() As Integer = New Integer() {}
    Public APPenalty() As Integer = New Integer() {}
    Public BattlePenalty() As Integer = New Integer() {}
    Public BattleStack() As Integer = New Integer() {}
    Public BattleStackArt() As Integer = New Integer() {}
    Public BattleStackAir() As Integer = New Integer() {}
    Public SupplyLost() As Integer = New Integer() {}
    Public PowerPointsLost() As Integer = New Integer() {}
    Public SupplyKilled() As Integer = New Integer() {}
    Public PowerPointsKilled() As Integer = New Integer() {}

    Public Sub New()
    End Sub

    Public Sub New(ByVal regimeCount As Integer)
        SetRegimeCount(regimeCount)
    End Sub

    ''' <summary>Appends unit unr to the hex's UnitList.</summary>
    Public Sub AddUnitList(ByVal unr As Integer)
        AddToList(UnitList, UnitCounter, unr)
    End Sub

    ''' <summary>Takes unit unr out of the hex's UnitList (keeping the order of the others).</summary>
    Public Sub RemoveUnitList(ByVal unr As Integer)
        RemoveFromList(UnitList, UnitCounter, unr)
    End Sub

    ''' <summary>Sizes the per-regime arrays for regimeCount regimes, keeping the values held.</summary>
    Public Sub SetRegimeCount(ByVal regimeCount As Integer)
        Dim last As Integer = Math.Max(regimeCount, 1) - 1
        ReDim Preserve ReconPts(last)
        ReDim Preserve ZocPts(last)
        ReDim Preserve APPenalty(last)
        ReDim Preserve BattlePenalty(last)
        ReDim Preserve BattleStack(last)
        ReDim Preserve BattleStackArt(last)
        ReDim Preserve BattleStackAir(last)
        ReDim Preserve SupplyLost(last)
        ReDim Preserve PowerPointsLost(last)
        ReDim Preserve SupplyKilled(last)
        ReDim Preserve PowerPointsKilled(last)
    End Sub
End Class
