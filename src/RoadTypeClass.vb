''' <summary>
''' A road type: name and the move cost it sets per move type (0..99).
''' </summary>
Public Class RoadTypeClass
    Public Name As String = ""
    Public MoveCostOverrule(99) As Integer
End Class
