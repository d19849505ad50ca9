''' <summary>
''' A location on the map (city, supply base, ...): its type, place, structural points, production
''' and the supply it holds and moves.
''' </summary>
Public Class LocationClass
    Public Name As String = ""
    Public Type As Integer
    Public X As Integer
    Public Y As Integer
    Public Map As Integer
    Public StructuralPts As Integer
    Public startTurnStructuralPts As Integer
    Public Production(3) As Integer
    Public ProdPointRemainder(3) As Integer
    Public ProdPercent(3) As Integer
    Public ProdPrognosis(3) As Integer
    Public supply As Integer
    Public fuel As Integer
    Public supplyBaseMode As Integer
    Public supplyBaseFixed As Integer
    Public supplyIn As Integer
    Public supplyReq As Integer
    Public fuelIn As Integer
    Public fuelReq As Integer
    Public supplyOutUnits As Integer
    Public fuelOutUnits As Integer
    Public supplyEvacuated As Integer
    Public fuelEvacuated As Integer
    Public supplyDestroyed As Integer
    Public fuelDestroyed As Integer
End Class
