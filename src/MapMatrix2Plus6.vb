''' <summary>
''' A value per hex of a map and per direction: Value(0..width, 0..height, 0..6), where 0 is the
''' hex itself and 1..6 the directions (1 up, 2 right-up, ... 6 left-up).
''' </summary>
Public Class MapMatrix2Plus6
    Public Value(,,) As Integer

    Public Sub New()
        ReDim Value(-1, -1, 6)
    End Sub

    Public Sub New(ByVal width As Integer, ByVal height As Integer)
        ReDim Value(width, height, 6)
    End Sub

    ''' <summary>A deep copy.</summary>
    Public Function Clone() As MapMatrix2Plus6
        Dim c As New MapMatrix2Plus6()
        c.Value = CType(Value.Clone(), Integer(,,))
        Return c
    End Function
End Class
