''' <summary>
''' An action card: title and text, political point cost, look, and how it is played: on a hex
''' (AreaSlot > -1, with PreExecuteEvent marking the possible hexes), on a unit (UnitSelect, with
''' PreExecuteEvent marking the selectable units) or directly. ExecuteEvent is the event played.
''' </summary>
Public Class ActionCardClass
    Public Title As String = ""
    Public Text As String = ""
    Public MouseOver As String = ""
    Public PPCost As Integer
    Public ColorScheme As Integer
    Public Category As Integer
    Public quickButton As Integer
    Public LimitedShow As Integer
    Public EventPicNr As Integer = -1
    Public AlternateEventPicNr As Integer = -1
    Public SmallGfx As Integer = -1
    Public Nato As Integer = -1
    Public HisVarCostType As Integer = -1
    Public HisVarCostQty As Integer
    Public PreExecuteEvent As Integer = -1
    Public ExecuteEvent As Integer = -1
    Public AreaSlot As Integer = -1
    Public AreaValue As Integer
    Public UnitSelect As Boolean
End Class
