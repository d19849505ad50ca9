''' <summary>
''' The AI's state kept across turns (game.NewAIObj): LastRegime is the regime whose AI turn ran last
''' (-1 = none yet; the game resets it when a new world starts). ProcessingObj.EndTurn sets it.
''' </summary>
Public Class NewAIClass
    Public game As GameClass
    Public LastRegime As Integer = -1

    Public Sub New(ByVal tGame As GameClass)
        game = tGame
    End Sub
End Class
