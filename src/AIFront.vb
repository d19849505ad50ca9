''' <summary>
''' A front of the AI stand-in (DC2AIClass): the own hexes facing one enemy regime, the troops on
''' each side, and the HQs and strategic reserves assigned to it.
''' </summary>
Public Class AIFront
    Public FrontID As Integer
    Public EnemyRegime As Integer = -1
    Public HexCount As Integer
    Public OwnTroops As Single
    Public EnemyTroops As Single
    Public UnitsOutOfPlace As Integer
    Public HQs As New AIUnitList
    Public Reserves As New AIUnitList

    ''' <summary>Own troops against enemy troops (own troops when the enemy has none).</summary>
    Public Function Ratio() As Single
        If EnemyTroops <= 0 Then Return OwnTroops
        Return OwnTroops / EnemyTroops
    End Function
End Class
