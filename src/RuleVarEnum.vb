''' <summary>
''' Named rule variable indices (Data.RuleVar): the move type used for the stack row (99).
''' </summary>
Public Enum RuleVarEnum
    StackUnitMoveType = 99
End Enum
