''' <summary>
''' Rule variable indices (Data.RuleVar) of the point thresholds: recon needed to spot a unit (55)
''' and to see it fully (56), the stack limit (30), the ZOC multiplier (32), the ZOC penalty (323).
''' </summary>
Public Enum UnitPtsEnum
    StackPts = 30
    ZOCmult = 32
    MaxReconSpot = 55
    MaxReconFull = 56
    ZOCPen = 323
End Enum
