''' <summary>
''' Bridge rules: the engineering points a bridge costs (BridgeObj(0) holds the game's values).
''' </summary>
Public Class BridgeClass
    Public EPCost As Integer
End Class
