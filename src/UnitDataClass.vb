''' <summary>
''' One unit taking part in a battle (an entry of CombatClass.UList): which unit, its side, and how
''' it leaves the fight (retreat, out of AP, panic, destroyed), as the battle window reads it.
''' </summary>
Public Class UnitDataClass
    ' Index into Data.UnitObj.
    Public UNr As Integer
    ' 1 attacker, 0 defender.
    Public Uattacker As Integer
    ' Above 0 when the unit has left the fight; URetreatMode says why: 1 losses, 2 out of AP, 5 panic.
    Public URetreat As Integer
    Public URetreatMode As Integer
    ' Above 0 once EndBattle has carried out the retreat.
    Public URetreated As Integer
    ' 1 when nothing of the unit is left.
    Public UDead As Integer
    ' The unit broke in its panic: its troops count as broken.
    Public UBreaks As Boolean
    ' AP spent in this battle (taken from its fighting subformations when the battle is applied).
    Public UApSpend As Integer
    ' The unit's die (1..6) when Data.UncertaintyOn, else 0.
    Public UDice As Integer
    ' Intercept fire flags; this engine runs no intercept fire, so they stay False.
    Public UDefIntercept As Boolean
    Public USupportInterceptFire As Boolean
    ' Lowest AP of the unit's fighting subformations at the start.
    Public UApStart As Integer
    ' Direction (1..6) from the target hex to the unit, 0 when not adjacent.
    Public UFacing As Integer
End Class
