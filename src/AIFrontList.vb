''' <summary>
''' The fronts of the AI stand-in (DC2AIClass). Counter is the last index of Front() (-1 = none).
''' </summary>
Public Class AIFrontList
    Public Counter As Integer = -1
    Public Front() As AIFront = New AIFront() {}

    Public Sub Add(ByVal tfront As AIFront)
        Counter += 1
        ReDim Preserve Front(Counter)
        Front(Counter) = tfront
        tfront.FrontID = Counter
    End Sub

    ''' <summary>Index of the front facing the enemy regime, -1 when there is none.</summary>
    Public Function FindEnemy(ByVal enemyRegime As Integer) As Integer
        For i As Integer = 0 To Counter
            If Front(i).EnemyRegime = enemyRegime Then Return i
        Next
        Return -1
    End Function
End Class
