''' <summary>
''' Unit decision kinds; only NoUnitDecision, value 0, is defined.
''' </summary>
Public Enum UnitDecisionSubEnum
    NoUnitDecision = 0
End Enum
