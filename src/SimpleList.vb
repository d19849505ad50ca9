''' <summary>
''' A list of integer ids, each with a weight and five data values, in parallel arrays
''' (Counter = last index, -1 when empty). Entries can be merged by id and sorted by weight.
''' </summary>
Public Class SimpleList
    Inherits SimpleListBase(Of Integer)

    ''' <summary>As Add; matchData2 also requires the same Data2 for a merge.</summary>
    Public Sub AddWeight(ByVal tid As Integer, ByVal tweight As Integer, ByVal d1 As Integer, ByVal d2 As Integer, ByVal d3 As Integer, ByVal d4 As Integer, ByVal d5 As Integer, Optional ByVal checkExisting As Boolean = True, Optional ByVal matchData1 As Boolean = False, Optional ByVal matchData2 As Boolean = False)
        If checkExisting Then
            Dim m1 As Integer
            If matchData1 Then
                m1 = d1
            Else
                m1 = -1
            End If
            Dim m2 As Integer
            If matchData2 Then
                m2 = d2
            Else
                m2 = -1
            End If
            Dim i As Integer = FindNr(tid, m1, m2, -1, -1, -1)
            If i > -1 Then
                Weight(i) += tweight
                Exit Sub
            End If
        End If
        Add(tid, tweight, d1, d2, d3, d4, d5, False, False)
    End Sub

    ''' <summary>Weight of the entry FindNr finds, 0 when there is none.</summary>
    Public Function FindWeight(ByVal tid As Integer, Optional ByVal d1 As Integer = -1, Optional ByVal d2 As Integer = -1, Optional ByVal d3 As Integer = -1, Optional ByVal d4 As Integer = -1, Optional ByVal d5 As Integer = -1) As Integer
        Dim i As Integer = FindNr(tid, d1, d2, d3, d4, d5)
        If i = -1 Then Return 0
        Return Weight(i)
    End Function

    ''' <summary>Ascending by weight (stable).</summary>
    Public Sub Sort()
        SortByWeight(False)
    End Sub

    ''' <summary>Descending by weight (stable).</summary>
    Public Sub ReverseSort()
        SortByWeight(True)
    End Sub
End Class
