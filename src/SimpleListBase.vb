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
            Dim i As Integer = FindNr(tid, If(matchData1, d1, -1), -1, -1, -1, -1)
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
        Dim order As Integer() = Enumerable.Range(0, Counter + 1).ToArray()
        Dim w As Integer() = CType(Weight.Clone(), Integer())
        If descending Then
            order = order.OrderByDescending(Function(k) w(k)).ToArray()
        Else
            order = order.OrderBy(Function(k) w(k)).ToArray()
        End If
        Id = order.Select(Function(k) Id(k)).ToArray()
        Weight = order.Select(Function(k) w(k)).ToArray()
        Data1 = order.Select(Function(k) Data1(k)).ToArray()
        Data2 = order.Select(Function(k) Data2(k)).ToArray()
        Data3 = order.Select(Function(k) Data3(k)).ToArray()
        Data4 = order.Select(Function(k) Data4(k)).ToArray()
        Data5 = order.Select(Function(k) Data5(k)).ToArray()
    End Sub
End Class
