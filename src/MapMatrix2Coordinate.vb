''' <summary>
''' A Coordinate per hex of a map: Value(0..width, 0..height) (the sizes are last indexes).
''' </summary>
Public Class MapMatrix2Coordinate
    Public Value(,) As Coordinate

    Public Sub New()
        ReDim Value(-1, -1)
    End Sub

    Public Sub New(ByVal width As Integer, ByVal height As Integer)
        ReDim Value(width, height)
    End Sub

    ''' <summary>A deep copy (Coordinate is a Structure, so copying the array copies the values).</summary>
    Public Function Clone() As MapMatrix2Coordinate
        Dim c As New MapMatrix2Coordinate()
        c.Value = CType(Value.Clone(), Coordinate(,))
        Return c
    End Function
End Class
