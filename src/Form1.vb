''' <summary>
''' The main form: holds the screen (Screeny) and hands it paint, mouse (button 1 left, 2 right),
''' keys (the key code) and a 100 ms timer tick.
''' </summary>
Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Screeny stays Nothing until StartGame runs from OnLoad, so every paint, mouse, key and timer
    ''' handler below checks it first. Events that arrive before the screen exists are dropped.
    ''' </summary>
    Public Screeny As ScreenClass
    ''' <summary>
    ''' WithEvents is what lets TickTimer_Tick bind to this timer through its Handles clause.
    ''' </summary>
    Private WithEvents TickTimer As Timer

    Public Sub New()
        DoubleBuffered = True
        ' KeyPreview lets the form receive key events before a focused child control does, so the
        ' screen sees every key.
        KeyPreview = True
        BackColor = Color.Black
        TickTimer = New Timer()
        TickTimer.Interval = 100
        ' The timer starts in the constructor, before any game exists. Its early ticks fall
        ' through the Screeny check in TickTimer_Tick.
        TickTimer.Enabled = True
    End Sub

    ''' <summary>
    ''' Creates the game on this form: its size, the graphics, the settings, the scenario (the file
    ''' named on the command line, else the sample), the engine objects and the play screen.
    ''' </summary>
    Public Function StartGame(ByVal scenarioFile As String) As GameClass
        Dim game As New GameClass
        game.AppPath = AppDomain.CurrentDomain.BaseDirectory
        ' The separator is appended only when the base directory ends in neither kind of slash.
        ' Later paths such as "editobj.txt" and "data/sample.json" are simply concatenated onto
        ' AppPath, so they depend on it.
        If Not game.AppPath.EndsWith("/") And Not game.AppPath.EndsWith("\") Then game.AppPath &= "/"
        game.FormRef = Me
        ' Never below 1280 x 768, even when the client area is smaller.
        game.ScreenWidth = Math.Max(1280, ClientSize.Width)
        game.ScreenHeight = Math.Max(768, ClientSize.Height)
        DrawMod.TGame = game
        game.InitGraphics()
        game.EditObj = New EditClass(game.AppPath & "editobj.txt")
        If scenarioFile = "" Then scenarioFile = game.AppPath & "data/sample.json"
        ' Data is loaded before the engine objects are constructed with the game. ScreenClass
        ' comes last, so it receives a game whose objects are all set.
        game.Data = DataClass.LoadFromFile(scenarioFile)
        game.HandyFunctionsObj = New HandyFunctionsClass(game)
        game.ProcessingObj = New ProcessingClass(game)
        game.EventRelatedObj = New EventRelatedClass(game)
        game.CustomBitmapObj = New CustomBitmapClass(game)
        Screeny = New ScreenClass(game, Me)
        Screeny.BuildPlayScreen()
        Return game
    End Function

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.Manual
        Location = New Point(0, 0)
        ' ClientSize is set before StartGame, so StartGame's Math.Max reads the working area. A
        ' 1920 x 1040 area stays 1920 x 1040; a 1024 x 700 area becomes 1280 x 768.
        ClientSize = New Size(Math.Max(1280, Screen.PrimaryScreen.WorkingArea.Width), Math.Max(768, Screen.PrimaryScreen.WorkingArea.Height))
        Dim args() As String = Environment.GetCommandLineArgs()
        ' Element 0 of GetCommandLineArgs is the program itself, so args(1) is the first real
        ' argument. An empty name makes StartGame use the sample scenario.
        If args.Length > 1 Then
            StartGame(args(1))
        Else
            StartGame("")
        End If
        ' Requests the first paint now that Screeny has been built.
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        If Screeny IsNot Nothing Then Screeny.Paint(e.Graphics)
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If Screeny IsNot Nothing Then Screeny.HandleMouseMove(e.X, e.Y)
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If Screeny Is Nothing Then Exit Sub
        ' Only the left and right buttons are passed on, as 1 and 2; any other button is ignored.
        If e.Button = MouseButtons.Left Then
            Screeny.HandleMouseClick(e.X, e.Y, 1)
        ElseIf e.Button = MouseButtons.Right Then
            Screeny.HandleMouseClick(e.X, e.Y, 2)
        End If
    End Sub

    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        ' KeyCode holds the key without modifier flags, so Shift+A and A give the same integer.
        If Screeny IsNot Nothing Then Screeny.HandleKeyPress(CInt(e.KeyCode))
    End Sub

    Protected Overrides Sub OnKeyUp(ByVal e As KeyEventArgs)
        MyBase.OnKeyUp(e)
        If Screeny IsNot Nothing Then Screeny.HandleKeyUp(CInt(e.KeyCode))
    End Sub

    Private Sub TickTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles TickTimer.Tick
        If Screeny IsNot Nothing Then Screeny.HandleTimer()
    End Sub
End Class
