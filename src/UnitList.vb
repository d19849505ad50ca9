''' <summary>
''' A list of unit numbers (unr) each with a data value (data): chosen attackers and the like.
''' </summary>
Public Class UnitList
    Public counter As Integer = -1
    Public unr() As Integer
    Public data() As Integer
    Public data2() As Integer
    Public data3() As Integer

    Public Sub New()
        ReDim unr(0)
        ReDim data(0)
        ReDim data2(0)
        ReDim data3(0)
    End Sub

    ''' <summary>Adds the unit unless it is already present (then only its data are updated).</summary>
    Public Sub add(ByVal tunr As Integer, Optional ByVal tdata As Integer = 0, Optional ByVal tdata2 As Integer = -1, Optional ByVal tdata3 As Integer = -1)
        Dim i As Integer = FindNr(tunr)
        If i = -1 Then
            counter += 1
            ReDim Preserve unr(counter)
            ReDim Preserve data(counter)
            ReDim Preserve data2(counter)
            ReDim Preserve data3(counter)
            i = counter
        End If
        unr(i) = tunr
        data(i) = tdata
        data2(i) = tdata2
        data3(i) = tdata3
    End Sub

    Public Sub remove(ByVal tunr As Integer)
        Dim i As Integer = FindNr(tunr)
        If i = -1 Then Exit Sub
        For j As Integer = i To counter - 1
            unr(j) = unr(j + 1)
            data(j) = data(j + 1)
            data2(j) = data2(j + 1)
            data3(j) = data3(j + 1)
        Next
        counter -= 1
    End Sub

    Public Function CheckIfPresent(ByVal tunr As Integer) As Boolean
        Return FindNr(tunr) > -1
    End Function

    Private Function FindNr(ByVal tunr As Integer) As Integer
        For i As Integer = 0 To counter
            If unr(i) = tunr Then Return i
        Next
        Return -1
    End Function
End Class
