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

    ''' <summary>Clicks (x, y) of win with button b; the screen carries out the return, which is given back.</summary>
    Public Function Click(ByVal game As GameClass, ByVal win As WindowClass, ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As WindowReturnClass
        Dim ret As WindowReturnClass = win.HandleMouseClick(x, y, b)
        game.FormRef.Screeny.DoCommands(win, ret)
        Return ret
    End Function

    ''' <summary>Clicks the middle of win's sub-part i (see Click).</summary>
    Public Function ClickSubPart(ByVal game As GameClass, ByVal win As WindowClass, ByVal i As Integer) As WindowReturnClass
        Return Click(game, win, win.SubPartX(i) + win.SubPartW(i) \ 2, win.SubPartY(i) + win.SubPartH(i) \ 2)
    End Function

    ''' <summary>
    ''' Index of win's first sub-part whose Descript is tip (with partly: contains it), among the
    ''' clickable ones (SubPartOverlay > 0) unless clickable is False; -1 when there is none.
    ''' </summary>
    Public Function FindPart(ByVal win As WindowClass, ByVal tip As String, Optional ByVal partly As Boolean = False, Optional ByVal clickable As Boolean = True) As Integer
        For i As Integer = 0 To win.SubPartCounter
            Dim d As String = win.SubPartList(i).Descript
            If (d = tip Or (partly AndAlso d.Contains(tip))) And (win.SubPartOverlay(i) > 0 Or Not clickable) Then Return i
        Next
        Return -1
    End Function

    ''' <summary>Clicks the middle of the sub-part FindPart gives (see Click); fails when there is none.</summary>
    Public Function ClickPart(ByVal game As GameClass, ByVal win As WindowClass, ByVal tip As String, Optional ByVal partly As Boolean = False, Optional ByVal clickable As Boolean = True) As WindowReturnClass
        Dim i As Integer = FindPart(win, tip, partly, clickable)
        If i = -1 Then Throw New Xunit.Sdk.XunitException("no sub-part with tip " & tip)
        Return ClickSubPart(game, win, i)
    End Function

    ''' <summary>Index of win's first mouse area with click code data (MouseData), -1 when there is none.</summary>
    Public Function FindArea(ByVal win As WindowClass, ByVal data As Integer) As Integer
        For i As Integer = 0 To win.MouseCounter
            If win.MouseData(i) = data Then Return i
        Next
        Return -1
    End Function

    ''' <summary>Clicks the middle of win's first mouse area with click code data (see Click); fails when there is none.</summary>
    Public Function ClickArea(ByVal game As GameClass, ByVal win As WindowClass, ByVal data As Integer) As WindowReturnClass
        Dim i As Integer = FindArea(win, data)
        If i = -1 Then Throw New Xunit.Sdk.XunitException("no mouse area with code " & data)
        Dim r As Rectangle = win.MouseRect(i)
        Return Click(game, win, r.X + r.Width \ 2, r.Y + r.Height \ 2)
    End Function
End Module
