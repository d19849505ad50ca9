''' <summary>
''' What SimpleList (integer ids) and SimpleStringList (string ids) share: ids, each with a weight and
''' five data values, in parallel arrays (Counter = last index, -1 when empty), merged by id and
''' sorted by weight.
''' </summary>
Public Class SimpleListBase(Of T)
    Public Counter As Integer = -1
    Public Id() As T
    Public Weight() As Integer
    Public Data1() As Integer
    Public Data2() As Integer
    Public Data3() As Integer
    Public Data4() As Integer
    Public Data5() As Integer

    Public Sub New()
        ReDim Id(0)
        ReDim Weight(0)
        ReDim Data1(0)
        ReDim Data2(0)
        ReDim Data3(0)
        ReDim Data4(0)
        ReDim Data5(0)
    End Sub

    ''' <summary>
    ''' Appends an entry. With checkExisting an entry with the same id (and the same Data1 when
    ''' matchData1) gets the weight added instead.
    ''' </summary>
    Public Sub Add(ByVal tid As T, ByVal tweight As Integer, Optional ByVal d1 As Integer = 0, Optional ByVal d2 As Integer = 0, Optional ByVal d3 As Integer = 0, Optional ByVal d4 As Integer = 0, Optional ByVal d5 As Integer = 0, Optional ByVal checkExisting As Boolean = True, Optional ByVal matchData1 As Boolean = False)
        If checkExisting Then
            Dim m1 As Integer
            If matchData1 Then
                m1 = d1
            Else
                m1 = -1
            End If
            Dim i As Integer = FindNr(tid, m1, -1, -1, -1, -1)
            If i > -1 Then
                Weight(i) += tweight
                Exit Sub
            End If
        End If
        Counter += 1
        ReDim Preserve Id(Counter)
        ReDim Preserve Weight(Counter)
        ReDim Preserve Data1(Counter)
        ReDim Preserve Data2(Counter)
        ReDim Preserve Data3(Counter)
        ReDim Preserve Data4(Counter)
        ReDim Preserve Data5(Counter)
        Id(Counter) = tid
        Weight(Counter) = tweight
        Data1(Counter) = d1
        Data2(Counter) = d2
        Data3(Counter) = d3
        Data4(Counter) = d4
        Data5(Counter) = d5
    End Sub

    ''' <summary>Index of the first entry with this id and these data (-1 = any), or -1.</summary>
    Public Function FindNr(ByVal tid As T, Optional ByVal d1 As Integer = -1, Optional ByVal d2 As Integer = -1, Optional ByVal d3 As Integer = -1, Optional ByVal d4 As Integer = -1, Optional ByVal d5 As Integer = -1) As Integer
        For i As Integer = 0 To Counter
            If CObj(Id(i)) = CObj(tid) AndAlso (d1 = -1 Or Data1(i) = d1) AndAlso (d2 = -1 Or Data2(i) = d2) AndAlso (d3 = -1 Or Data3(i) = d3) AndAlso (d4 = -1 Or Data4(i) = d4) AndAlso (d5 = -1 Or Data5(i) = d5) Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>Descending by weight (stable); the flag is not used.</summary>
    Public Sub ReverseSortHighSpeed(Optional ByVal flag As Boolean = False)
        SortByWeight(True)
    End Sub

    Protected Sub SortByWeight(ByVal descending As Boolean)
        If Counter < 1 Then Exit Sub
        Dim order(Counter) As Integer
        For i As Integer = 0 To Counter
            order(i) = i
        Next
        Dim w As Integer() = CType(Weight.Clone(), Integer())
        ' Insertion sort: an entry only moves past entries it must go before, so equal weights keep their order.
        For i As Integer = 1 To Counter
            Dim k As Integer = order(i)
            Dim j As Integer = i - 1
            If descending Then
                Do While j >= 0 AndAlso w(order(j)) < w(k)
                    order(j + 1) = order(j)
                    j -= 1
                Loop
            Else
                Do While j >= 0 AndAlso w(order(j)) > w(k)
                    order(j + 1) = order(j)
                    j -= 1
                Loop
            End If
            order(j + 1) = k
        Next
        Dim newId(Counter) As T
        Dim newWeight(Counter), newData1(Counter), newData2(Counter), newData3(Counter), newData4(Counter), newData5(Counter) As Integer
        For i As Integer = 0 To Counter
            newId(i) = Id(order(i))
            newWeight(i) = w(order(i))
            newData1(i) = Data1(order(i))
            newData2(i) = Data2(order(i))
            newData3(i) = Data3(order(i))
            newData4(i) = Data4(order(i))
            newData5(i) = Data5(order(i))
        Next
        Id = newId
        Weight = newWeight
        Data1 = newData1
        Data2 = newData2
        Data3 = newData3
        Data4 = newData4
        Data5 = newData5
    End Sub
End Class
