<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Builds the game the way the start does: a Form1 (not shown) of 1280 x 800 with the sample
''' scenario loaded and the play screen built.
''' </summary>
Public Module TestGame
    Public Function Start() As GameClass
        Dim f As New Form1
        f.ClientSize = New Size(1280, 800)
        Return f.StartGame("")
    End Function

    ''' <summary>The open window of type T on the screen.</summary>
    Public Function Win(Of T As WindowClass)(ByVal game As GameClass) As T
        Return CType(game.FormRef.Screeny.GetWindow(GetType(T)), T)
    End Function
End Module
