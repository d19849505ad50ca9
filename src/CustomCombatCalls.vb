''' <summary>
''' Supplies default combat hooks that change nothing: each value-returning member either hands back
''' one of its arguments unchanged or returns a constant, and every Sub has an empty body. None of
''' the members reads or writes the CombatClass or GameClass arguments, including those passed
''' ByRef, so calling any of them in any order leaves shared state as it was. HasCustumCalls returns
''' False and numberOfMods returns 0, and GetModName gives an empty string for every number.
''' </summary>
Public Class CustomCombatCalls

    ''' <summary>
    ''' Always returns -1, whatever cc holds.
    ''' </summary>
    Function AlterCombatLastRound(ByRef cc As CombatClass) As Integer
        Return -1
    End Function

    Function UnitAirBridgeBonus(ByVal game As GameClass, ByVal unr As Integer) As Integer
        Return 0
    End Function

    Function UnitCombatCall_AvoidPanic(ByVal game As GameClass, ByVal unr As Integer, ByRef s9 As String) As Integer
        Return 0
    End Function

    Function HasCustumCalls() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Returns defval as passed, for example 12.5 gives 12.5; modNr, the unit numbers, the
    ''' counterattack flag and s9 have no effect.
    ''' </summary>
    Function IndividualCombatCall_DefValModder(ByVal modNr As Integer, ByRef cc As CombatClass, ByVal game As GameClass, ByVal attnr2 As Integer, ByVal defnr As Integer, ByVal isCounterAttack As Boolean, ByVal defval As Single, ByVal s9 As String) As Single
        Return defval
    End Function

    Function IndividualCombatCall_AttValModder(ByVal modNr As Integer, ByRef cc As CombatClass, ByVal game As GameClass, ByVal attnr As Integer, ByVal defnr As Integer, ByVal isCounterAttack As Boolean, ByVal attval As Single, ByVal s9 As String) As Single
        Return attval
    End Function

    Sub StartCombatRound(ByRef cc As CombatClass, ByVal game As GameClass, ByVal combatRound As Integer)

    End Sub

    Function GetUnitFeatName(ByVal game As GameClass, ByVal id As Integer) As String
        Return ""
    End Function

    ''' <summary>
    ''' Returns entr unchanged; the individual number and the curX, curY position do not alter it.
    ''' </summary>
    Function EntrenchModifier(ByRef cc As CombatClass, ByVal indNr As Integer, ByVal curX As Integer, ByVal curY As Integer, ByVal entr As Integer) As Integer
        Return entr
    End Function

    ''' <summary>
    ''' With no As clause the return type is Object, so callers receive the Integer 0 boxed.
    ''' </summary>
    Function numberOfMods()
        Return 0
    End Function

    Function IndividualCombatCall_SmallSizeBGmodifierApplies(ByRef cc As CombatClass, ByVal game As GameClass, ByVal attnr As Integer, ByVal defnr As Integer) As Boolean
        Return True
    End Function

    Sub PersonalCombatRoll(ByVal unr As Integer, ByVal inr As Integer, ByVal randomizedDiff As Integer, ByVal wasKilledByString As String)

    End Sub


    Sub PreCombatCall(ByRef cc As CombatClass, ByVal game As GameClass)

    End Sub

    Function GetModName(ByVal nr As Integer) As String
        Return ""
    End Function

    Sub EndCombatCall(ByRef cc As CombatClass, ByVal game As GameClass)

    End Sub

    Sub EndBattleCall(ByRef cc As CombatClass, ByVal game As GameClass)

    End Sub

    Function AIHelpCombatChanger(ByRef cc As CombatClass, ByVal forNr As Integer, ByVal againstNr As Integer, ByVal tHelpCombat As Integer) As Integer
        Return tHelpCombat
    End Function

    ''' <summary>
    ''' Returns 100 for every combination of attacker, defender and counterattack flag.
    ''' </summary>
    Function IndividualCombatCall_HasNoEarlyCombatRoundPenalties(ByRef cc As CombatClass, ByVal game As GameClass, ByVal attnr As Integer, ByVal defnr As Integer, ByVal isCounterAttack As Boolean, ByVal s9 As String) As Integer
        Return 100
    End Function

    Function IndividualCombatCall_ResultModifier(ByVal result As Integer, ByRef cc As CombatClass, ByVal game As GameClass, ByVal attnr As Integer, ByVal defnr As Integer, ByVal isCounterAttack As Boolean, ByVal attval As Single, ByVal defval As Single, ByRef s9 As String) As Integer
        ' CInt converts the string "1" to the Integer 1 at run time, so every call yields 1, the
        ' incoming result is discarded and s9 is left as it was.
        Return CInt("1")
    End Function

    ''' <summary>
    ''' The first nonzero modifier wins, checked as river, then landscape attack, then landscape
    ''' defence. For example riverHpMod 0, landscapeAttMod 120 and landscapeDefMod 80 return 120.
    ''' When all three are 0 the result is 100.
    ''' </summary>
    Function IndividualCombatCall_RiverTypeAndLandscapeTypeModifier(ByRef cc As CombatClass, ByVal game As GameClass, ByVal attnr As Integer, ByVal defnr As Integer, ByVal isCounterAttack As Boolean, ByRef s9 As String, ByVal riverHpMod As Integer, ByVal landscapeAttMod As Integer, ByVal landscapeDefMod As Integer, ByVal other As Integer) As Integer
        If riverHpMod <> 0 Then
            Return riverHpMod
        End If
        If landscapeAttMod <> 0 Then
            Return landscapeAttMod
        End If
        If landscapeDefMod <> 0 Then
            Return landscapeDefMod
        End If
        Return 100
    End Function

    Sub UnitLost(ByRef cc As CombatClass, ByVal game As GameClass, ByVal unr As Integer)

    End Sub

    Function IndividualCombatCall_FirstAttackOfRound(ByRef cc As CombatClass, ByVal game As GameClass, ByVal attnr As Integer, ByVal defnr As Integer, ByRef s9 As String) As Integer
        Return 0
    End Function

    Sub DoStructuralDamageCall(ByRef cc As CombatClass, ByVal game As GameClass, ByVal damPts As Integer)

    End Sub
    ''' <summary>
    ''' Hands back xpToBeGiven unchanged; sfnr, -1 when omitted, does not affect it.
    ''' </summary>
    Function IndividualXPMod(ByRef cc As CombatClass, ByVal inr As Integer, ByVal xpToBeGiven As Integer, Optional ByVal sfnr As Integer = -1) As Integer
        Return xpToBeGiven
    End Function
    ''' <summary>
    ''' Hands back morMod unchanged, with or without sfnr.
    ''' </summary>
    Function IndividualMORMod(ByRef cc As CombatClass, ByVal inr As Integer, ByVal morMod As Integer, Optional ByVal sfnr As Integer = -1) As Integer
        Return morMod
    End Function

End Class
