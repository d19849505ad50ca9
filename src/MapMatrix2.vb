''' <summary>
''' A value per hex of a map: Value(0..width, 0..height) (the sizes are last indexes, like
''' MapClass.MapWidth/MapHeight).
''' </summary>
Public Class MapMatrix2
    Public Value(,) As Integer

    Public Sub New()
        ReDim Value(-1, -1)
    End Sub

    Public Sub New(ByVal width As Integer, ByVal height As Integer)
        ReDim Value(width, height)
    End Sub

    ''' <summary>A deep copy.</summary>
    Public Function Clone() As MapMatrix2
        Dim c As New MapMatrix2()
        c.Value = CType(Value.Clone(), Integer(,))
        Return c
    End Function
End Class
