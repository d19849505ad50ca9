''' <summary>
''' A unit's move mode (UnitObj.moveMode): combat move or march move.
''' </summary>
Public Enum eMoveMode
    combatmove = 0
    marchmove = 1
End Enum
