''' <summary>
''' A list of string ids, each with a weight and five data values, in parallel arrays
''' (Counter = last index, -1 when empty). Entries can be merged by id, sorted by weight and cloned.
''' </summary>
Public Class SimpleStringList
    Inherits SimpleListBase(Of String)

    Public Function Clone() As SimpleStringList
        Dim c As New SimpleStringList
        c.Counter = Counter
        c.Id = CType(Id.Clone(), String())
        c.Weight = CType(Weight.Clone(), Integer())
        c.Data1 = CType(Data1.Clone(), Integer())
        c.Data2 = CType(Data2.Clone(), Integer())
        c.Data3 = CType(Data3.Clone(), Integer())
        c.Data4 = CType(Data4.Clone(), Integer())
        c.Data5 = CType(Data5.Clone(), Integer())
        Return c
    End Function
End Class
