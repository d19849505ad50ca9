Namespace My
    ''' <summary>
    ''' The start: My.Application opens Form1, which creates the game and the screen.
    ''' </summary>
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = New Global.WindowsApplication1.Form1
        End Sub
    End Class
End Namespace
