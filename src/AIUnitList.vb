''' <summary>
''' A list of units for the AI stand-in (DC2AIClass): unit numbers with a weight each (the HQ list,
''' the strategic reserve, the HQs and reserves of a front). Counter is the last index (-1 = empty).
''' </summary>
Public Class AIUnitList
    Public Counter As Integer = -1
    Public Unr() As Integer = New Integer() {}
    Public Weight() As Single = New Single() {}

    Public Sub Add(ByVal tunr As Integer, Optional ByVal tweight As Single = 1)
        Counter += 1
        ReDim Preserve Unr(Counter)
        ReDim Preserve Weight(Counter)
        Unr(Counter) = tunr
        Weight(Counter) = tweight
    End Sub

    ''' <summary>True when the unit is in the list.</summary>
    Public Function Contains(ByVal tunr As Integer) As Boolean
        For i As Integer = 0 To Counter
            If Unr(i) = tunr Then Return True
        Next
        Return False
    End Function
End Class
