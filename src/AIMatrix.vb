''' <summary>
''' A value per hex of map 0 for the AI stand-in (DC2AIClass): the front lines (front number + 1 on
''' each own hex that borders an enemy, 0 elsewhere), the theater values and the garrison hexes.
''' </summary>
Public Class AIMatrix
    Public Width As Integer
    Public Height As Integer
    Public Value(,) As Integer

    ''' <summary>A matrix of 0s over hexes 0..width, 0..height (last indexes, like MapClass.MapWidth).</summary>
    Public Sub New(ByVal twidth As Integer, ByVal theight As Integer)
        Width = twidth
        Height = theight
        ReDim Value(Math.Max(twidth, 0), Math.Max(theight, 0))
    End Sub
End Class
