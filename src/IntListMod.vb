''' <summary>
''' The integer lists of the data (a hex's units, a unit's subformations or the units it carries):
''' an array with a counter that holds its last index (-1 = empty).
''' </summary>
Public Module IntListMod
    ''' <summary>Adds value at the end of list, whose last index is counter.</summary>
    Public Sub AddToList(ByRef list() As Integer, ByRef counter As Integer, ByVal value As Integer)
        counter += 1
        ReDim Preserve list(counter)
        list(counter) = value
    End Sub

    ''' <summary>Removes every value from list, whose last index is counter, keeping the order of the others.</summary>
    Public Sub RemoveFromList(ByRef list() As Integer, ByRef counter As Integer, ByVal value As Integer)
        Dim n As Integer = -1
        For i As Integer = 0 To counter
            If list(i) <> value Then
                n += 1
                list(n) = list(i)
            End If
        Next
        counter = n
        If n = -1 Then list = New Integer() {} Else ReDim Preserve list(n)
    End Sub
End Module
