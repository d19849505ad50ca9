''' <summary>
''' A list of hex coordinates (the hexes a move or order highlights); DeActivate empties it.
''' </summary>
Public Class CoordList
    Public counter As Integer = -1
    Public coord() As Coordinate

    Public Sub New()
        ReDim coord(0)
    End Sub

    Public Sub AddCoord(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer)
        counter += 1
        ReDim Preserve coord(counter)
        coord(counter).x = x
        coord(counter).y = y
        coord(counter).map = map
        coord(counter).onmap = True
    End Sub

    Public Sub DeActivate()
        counter = -1
        ReDim coord(0)
    End Sub
End Class
