''' <summary>
''' A map: its hexes HexObj(0..MapWidth, 0..MapHeight) (MapWidth and MapHeight are last indexes).
''' </summary>
Public Class MapClass
    Public MapWidth As Integer = -1
    Public MapHeight As Integer = -1
    Public HexObj(,) As HexClass

    Public Sub New()
        ReDim HexObj(-1, -1)
    End Sub

    ''' <summary>A map of width x height hexes, per-regime values sized for regimeCount regimes.</summary>
    Public Sub New(ByVal width As Integer, ByVal height As Integer, ByVal regimeCount As Integer)
        MapWidth = width - 1
        MapHeight = height - 1
        ReDim HexObj(MapWidth, MapHeight)
        For x As Integer = 0 To MapWidth
            For y As Integer = 0 To MapHeight
                HexObj(x, y) = New HexClass(regimeCount)
            Next
        Next
    End Sub
End Class
