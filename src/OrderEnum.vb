''' <summary>
''' Values of EditObj.OrderType named by the windows: Nothing = no order pending, StartingUp =
''' history mode (the start-of-turn replay, 40). The numbered order types (2 attack, 11 ranged ...)
''' are used as plain numbers.
''' </summary>
Public Enum OrderEnum
    [Nothing] = 0
    StartingUp = 40
End Enum
