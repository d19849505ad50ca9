''' <summary>
''' A unit on the map: its regime, position, subformations (SFList into Data.SFObj), HQ links, supply
''' and the standing orders the windows show and set.
''' </summary>
Public Class UnitClass
    Public Name As String = ""
    Public Regime As Integer
    Public X As Integer
    Public Y As Integer
    Public Map As Integer
    Public OnBoard As Integer = -1
    Public HQ As Integer = -1
    Public IsHQ As Boolean
    Public Historical As Integer = -1
    Public HistoricalSubPart As Integer
    Public PreDef As Integer = -1
    Public attachedTo As Integer = -1
    Public SFCount As Integer = -1
    Public SFList() As Integer = New Integer() {}
    Public PassengerCounter As Integer = -1
    Public PassengerList() As Integer = New Integer() {}
    Public TransportCounter As Integer = -1
    Public TransportList() As Integer = New Integer() {}
    Public Supply As Integer
    Public SupplyIn As Integer
    Public SupplyInReq As Integer
    Public SupplyOut As Integer
    Public SupplyReq As Integer
    Public SupplyLost As Integer
    Public SupplyConsume As Integer
    Public StockpileCurrent As Integer
    Public Fuel As Integer
    Public FuelReceived As Integer
    Public FuelRequested As Integer
    Public supplyBaseSupplyIn As Integer
    Public supplyBaseFuelIn As Integer
    Public LogCounter As Integer = -1
    Public LogType() As Integer = New Integer() {}
    Public LogData1() As Integer = New Integer() {}
    Public LogData2() As Integer = New Integer() {}
    Public LogData3() As Integer = New Integer() {}
    Public Red As Integer
    Public Green As Integer
    Public Blue As Integer
    Public DidMove As Boolean
    Public DidAttack As Boolean
    Public TempUnitSelectable As Boolean
    Public tempCanAttack As Boolean
    Public TempCategory As Integer
    Public TempTopUnit As Boolean
    Public autoMoveX As Integer = -1
    Public autoMoveY As Integer = -1
    Public moveMode As Integer
    Public apReserve As Integer
    Public SODefendPercent As Integer
    Public SOSupReqPercent As Integer
    Public SOInterceptRdnStop As Integer
    Public SOReplacementPercent As Integer
    Public SOInterceptFire As Integer
    Public Identified As Boolean
    Public Spotted As Boolean
    Public txtLog As String = ""
    Public uncertaintyRolls As Integer
    Public uncertaintyRollsCount As Integer
    Public items As ItemList
    Public Kills As Integer

    ''' <summary>The unit's column, or the carrier's when the unit is on board another (X = -1).</summary>
    Public Function RealX(ByRef game As GameClass) As Integer
        If X = -1 And OnBoard > -1 And OnBoard <= game.Data.UnitCounter Then Return game.Data.UnitObj(OnBoard).RealX(game)
        Return X
    End Function

    ''' <summary>The unit's row, or the carrier's when the unit is on board another (X = -1).</summary>
    Public Function RealY(ByRef game As GameClass) As Integer
        If X = -1 And OnBoard > -1 And OnBoard <= game.Data.UnitCounter Then Return game.Data.UnitObj(OnBoard).RealY(game)
        Return Y
    End Function
End Class
