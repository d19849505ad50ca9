''' <summary>
''' The game: the scenario data, the editor/interface state and the engine objects the windows call.
''' </summary>
Partial Public Class GameClass
    Public AppPath As String
    Public ScreenWidth As Integer
    Public ScreenHeight As Integer
    Public FormRef As Form1
    Public Data As DataClass
    Public EditObj As EditClass
    Public HandyFunctionsObj As HandyFunctionsClass
    Public ProcessingObj As ProcessingClass
    Public EventRelatedObj As EventRelatedClass
    Public CustomBitmapObj As CustomBitmapClass
    Public TempCombat As CombatClass
    Public NewAIObj As NewAIClass
    ' The selected hex (-1 = none) and the map's top-left hex on screen.
    Public SelectX As Integer = -1
    Public SelectY As Integer = -1
    Public CornerX As Integer
    Public CornerY As Integer
    ' True while the AI plays a turn (AIThreadRunning: on its own thread).
    Public AIRunning As Boolean
    Public AIThreadRunning As Boolean
End Class
