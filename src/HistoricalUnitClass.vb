''' <summary>
''' A historical unit: the named formation and its commander behind one or more units, with its
''' traits (HisVar), its hand and deck of action cards and its counter artwork.
''' </summary>
Public Class HistoricalUnitClass
    Public Name As String = ""
    Public CounterString As String = ""
    Public CommanderName As String = ""
    Public CommanderSpriteID As Integer = -1
    Public Descript As String = ""
    Public Type As Integer
    Public StaffSize As Integer
    Public CombatMod As Integer
    Public PP As Integer
    Public StartSize As Integer
    Public UsePeopleGfx As Integer = -1
    Public People As Integer = -1
    Public TempRegime As Integer = -1
    Public SmallGfx As Integer = -1
    Public Counter As Integer = -1
    Public Red As Integer
    Public Green As Integer
    Public Blue As Integer
    Public AIlist As Integer
    Public BattleGroup As Integer = -1
    Public HisVarCount As Integer = -1
    Public HisVarType() As Integer = New Integer() {}
    Public HisVarValue() As Integer = New Integer() {}
    Public HisVarNato() As Integer = New Integer() {}
    Public HisVarSmall() As Integer = New Integer() {}
    Public HandCardCounter As Integer = -1
    Public HandCard() As Integer = New Integer() {}
    Public DeckCardCounter As Integer = -1
    Public DeckCard() As Integer = New Integer() {}
    Public DeckChance() As Integer = New Integer() {}
    Public SubPartCounter As Integer = -1
    Public SubParts() As Integer = New Integer() {}
    Public Designation() As Integer = New Integer() {}
    Public DesignationSmall() As Integer = New Integer() {}

    ''' <summary>The summed value of the traits of type t (0 when the unit has none).</summary>
    Public Function GiveHisVarValue(ByVal t As Integer) As Integer
        Dim total As Integer = 0
        For i As Integer = 0 To HisVarCount
            If HisVarType(i) = t Then total += HisVarValue(i)
        Next
        Return total
    End Function
End Class
