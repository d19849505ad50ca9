''' <summary>
''' Popup 10: the question in EditObj.QuestionText with the answers AnswerText(1..AnswerCount)
''' (AnswerTextMouseOver as their tooltips). A click on an answer puts its number in
''' EditObj.AnswerChosen and closes the popup (6,0); the screen then calls EditObj.MyDelegate.
''' </summary>
Public Class PopupQuestionWindowClass
    Inherits PopupWindowClass

    ''' <summary>
    ''' The answer button width and positions below are derived from W.
    ''' </summary>
    Const W As Integer = 520
    Const H As Integer = 300

    ' AnswerId(a) = the sub-part id of answer a's button.
    Dim AnswerId(9) As Integer

    Public Sub New(ByRef tGame As GameClass, ByRef tLowerWindow As WindowClass, ByRef tLowerRect As Rectangle)
        MyBase.New(tGame, W, H, tLowerWindow, tLowerRect)
        dostuff()
    End Sub

    Public Overrides Sub dostuff()
        ClearPopup()
        Using g As Graphics = Graphics.FromImage(OwnBitmap)
            DrawFrame(g, "QUESTION")
            DrawMod.DrawTextColouredConsoleMultiline(g, game.EditObj.QuestionText, game.BradatroFont5, 20, 50, Color.LightGray, W - 40, H - 110)
        End Using
        BackBitmap = CType(OwnBitmap.Clone(), Bitmap)
        ' The answer count is held between 1 and 9, so an AnswerCount of 0 still shows one button,
        ' labelled "1".
        Dim n As Integer = Math.Max(1, Math.Min(9, game.EditObj.AnswerCount))
        ' Each button is at most 150 wide with 10-pixel gaps, and the row is centred. With 3
        ' answers, (480 - 20) \ 3 = 153 is cut to 150 and the row starts at (520 - 470) \ 2 = 25.
        ' With 9 answers, each is 44 wide and the row starts at 22.
        Dim bw As Integer = Math.Min(150, (W - 40 - (n - 1) * 10) \ n)
        Dim bx As Integer = (W - (n * bw + (n - 1) * 10)) \ 2
        ' All nine slots are cleared, so an id left from an earlier build with more answers can no
        ' longer match.
        For a As Integer = 1 To 9
            AnswerId(a) = 0
        Next
        For a As Integer = 1 To n
            Dim txt As String = game.EditObj.AnswerText(a)
            ' In Visual Basic, Nothing = "" is True, so a missing answer text also falls back to
            ' the answer's number.
            If IsNothing(txt) Or txt = "" Then txt = a.ToString
            Dim tip As String = game.EditObj.AnswerTextMouseOver(a)
            If IsNothing(tip) Then tip = ""
            AnswerId(a) = AddSubPart(New TextButtonPartClass(txt, bw, tip, OwnBitmap, bx, H - 50, False, False, 32, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0), bx, H - 50, bw, 32, 1)
            bx += bw + 10
        Next
    End Sub

    Protected Overrides Function PartClicked(ByVal id As Integer, ByVal x As Integer, ByVal y As Integer, ByVal b As Integer, ByVal ret As WindowReturnClass) As WindowReturnClass
        For a As Integer = 1 To 9
            If AnswerId(a) > 0 And id = AnswerId(a) Then
                ' Answer numbers start at 1, the same as AnswerText's indexes.
                game.EditObj.AnswerChosen = a
                Return CloseReturn(ret)
            End If
        Next
        Return ret
    End Function
End Class
