''' <summary>
''' Popup 10: the question in EditObj.QuestionText with the answers AnswerText(1..AnswerCount)
''' (AnswerTextMouseOver as their tooltips). A click on an answer puts its number in
''' EditObj.AnswerChosen and closes the popup (6,0); the screen then calls EditObj.MyDelegate.
''' </summary>
Public Class PopupQuestionWindowClass
    Inherits WindowClass

    Const W As Integer = 520
    Const H As Integer = 300

    ' AnswerId(a) = the sub-part id of answer a's button.
    Dim AnswerId(9) As Integer

    Public Sub New(ByRef tGame As GameClass, ByRef tLowerWindow As WindowClass, ByRef tLowerRect As Rectangle)
        MyBase.New(tGame, W, H, 8, -1, False, 0, True, "", False, Nothing, Math.Max(0, (tGame.ScreenWidth - W) \ 2), Math.Max(0, (tGame.ScreenHeight - H) \ 2), True)
        LowerWindow = tLowerWindow
        LowerRect = tLowerRect
        dostuff()
    End Sub

    Public Overrides Sub DoRefresh()
        dostuff()
    End Sub

    Public Sub dostuff()
        NewBackGroundAndClearAll(W, H, -1)
        ClearMouse()
        Using g As Graphics = Graphics.FromImage(OwnBitmap)
            DrawMod.DrawBlock(g, 0, 0, W, H, 25, 25, 25, 245)
            DrawMod.DrawRectangle(g, 0, 0, W, H, 160, 150, 120, 255, 2)
            DrawMod.DrawTextColouredBradatroCenter(g, "QUESTION", game.BradatroFont3, W \ 2, 12, Color.White)
            DrawMod.DrawTextColouredConsoleMultiline(g, game.EditObj.QuestionText, game.BradatroFont5, 20, 50, Color.LightGray, W - 40, H - 110)
        End Using
        BackBitmap = CType(OwnBitmap.Clone(), Bitmap)
        Dim n As Integer = Math.Max(1, Math.Min(9, game.EditObj.AnswerCount))
        Dim bw As Integer = Math.Min(150, (W - 40 - (n - 1) * 10) \ n)
        Dim bx As Integer = (W - (n * bw + (n - 1) * 10)) \ 2
        For a As Integer = 1 To 9
            AnswerId(a) = 0
        Next
        For a As Integer = 1 To n
            Dim txt As String = game.EditObj.AnswerText(a)
            If IsNothing(txt) Or txt = "" Then txt = a.ToString
            Dim tip As String = game.EditObj.AnswerTextMouseOver(a)
            If IsNothing(tip) Then tip = ""
            AnswerId(a) = AddSubPart(New TextButtonPartClass(txt, bw, tip, OwnBitmap, bx, H - 50, False, False, 32, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0), bx, H - 50, bw, 32, 1)
            bx += bw + 10
        Next
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim ret As New WindowReturnClass
        ret.NoMouseClickBelow = True
        For i As Integer = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                For a As Integer = 1 To 9
                    If AnswerId(a) > 0 And SubPartID(i) = AnswerId(a) Then
                        game.EditObj.AnswerChosen = a
                        ret.AddCommand(6, 0)
                        ret.SetFlag(True)
                        Return ret
                    End If
                Next
            End If
        Next
        Return ret
    End Function
End Class
