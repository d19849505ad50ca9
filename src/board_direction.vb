''' <summary>
''' Board orientation passed to HexNeighbour: C = the standard one (0).
''' </summary>
Public Enum board_direction
    C = 0
End Enum
