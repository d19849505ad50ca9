''' <summary>
''' A river type: name, bridge cost factor, attack penalty per unit group, move penalty per move
''' type (0..99) and the height levels it cuts into the land in the height map.
''' </summary>
Public Class RiverTypeClass
    Public Name As String = ""
    Public BridgeCostModifier As Single = 1
    Public AttackPenalty(99) As Single
    Public MovePenalty(99) As Integer
    Public RiverHeight As Integer

    ''' <summary>
    ''' How many height levels the river on side (0..5) of hex (x, y) of map 0 cuts into the land
    ''' (RiverHeight when that side holds a river of this type, else 0); below 1 = no valley.
    ''' </summary>
    Public Function GetRiverHeight(ByRef game As GameClass, ByVal x As Integer, ByVal y As Integer, ByVal side As Integer) As Integer
        Dim map As MapClass = game.Data.MapObj(0)
        If x < 0 Or y < 0 Or x > map.MapWidth Or y > map.MapHeight Or side < 0 Or side > 5 Then Return 0
        Dim t As Integer = map.HexObj(x, y).RiverType(side)
        If t < 0 OrElse t > game.Data.RiverTypeCounter OrElse Not game.Data.RiverTypeObj(t) Is Me Then Return 0
        Return RiverHeight
    End Function
End Class
