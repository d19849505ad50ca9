''' <summary>
''' The plain message popups, by EditObj.PopupValue at opening: 0 the regime's new messages
''' (RegimeObj(Turn).MessString from EditObj.FromMessage on, one at a time with NEXT), 21 the
''' scenario text in EditObj.UDSpopupText, 5 the outcome of a bridge order that the calling
''' window's form3_data1 (35 blow, 36 build) and form3_orderResult hold. OK closes it (6,0).
''' </summary>
Public Class PopupMessageWindowClass
    Inherits WindowClass

    Const W As Integer = 520
    Const H As Integer = 360

    ' 0, 5 or 21: what the popup shows.
    Public Mode As Integer
    ' Mode 0: the message shown and the last one.
    Public MessageNr As Integer
    Public LastMessage As Integer
    Dim okId, nextId, textId As Integer

    Public Sub New(ByRef tGame As GameClass, ByRef tLowerWindow As WindowClass, ByRef tLowerRect As Rectangle)
        MyBase.New(tGame, W, H, 8, -1, False, 0, True, "", False, Nothing, Math.Max(0, (tGame.ScreenWidth - W) \ 2), Math.Max(0, (tGame.ScreenHeight - H) \ 2), True)
        LowerWindow = tLowerWindow
        LowerRect = tLowerRect
        Mode = game.EditObj.PopupValue
        If Mode = 0 Then
            LastMessage = -1
            If game.Data.Turn > -1 And game.Data.Turn <= game.Data.RegimeCounter Then LastMessage = game.Data.RegimeObj(game.Data.Turn).MessCounter
            MessageNr = Math.Max(0, game.EditObj.FromMessage)
        End If
        dostuff()
    End Sub

    Public Overrides Sub DoRefresh()
        dostuff()
    End Sub

    ''' <summary>The title and the text this popup shows now.</summary>
    Public Sub GetContent(ByRef title As String, ByRef text As String)
        title = "MESSAGE"
        text = ""
        Select Case Mode
            Case 0
                If MessageNr <= LastMessage Then
                    title = "MESSAGE " & (MessageNr + 1).ToString & " OF " & (LastMessage + 1).ToString
                    text = game.Data.RegimeObj(game.Data.Turn).MessString(MessageNr)
                Else
                    text = "No new messages."
                End If
            Case 21
                title = ""
                text = game.EditObj.UDSpopupText
            Case 5
                title = "BRIDGE"
                Dim wc As WindowClass = CallingWindow()
                If IsNothing(wc) OrElse IsNothing(wc.form3_orderResult) Then
                    text = "No order result."
                ElseIf wc.form3_data1 = 35 Then
                    title = "BLOW BRIDGE"
                    If wc.form3_orderResult.OK Then
                        text = "The bridge has been blown (chance of success was " & wc.form3_orderResult.Data.ToString & "%)."
                    Else
                        text = "The attempt to blow the bridge failed (chance of success was " & wc.form3_orderResult.Data.ToString & "%)."
                    End If
                ElseIf wc.form3_data1 = 36 Then
                    title = "BUILD BRIDGE"
                    If wc.form3_orderResult.OK Then
                        text = "The bridge has been built for " & wc.form3_orderResult.Data.ToString & " EP."
                    Else
                        text = "The bridge could not be built."
                    End If
                End If
        End Select
        If IsNothing(text) Then text = ""
    End Sub

    ' The window that opened the bridge popup (EditObj.form3windowClass), else the window below.
    Private Function CallingWindow() As WindowClass
        If Not IsNothing(game.EditObj.form3windowClass) Then Return game.EditObj.form3windowClass
        Return LowerWindow
    End Function

    Public Sub dostuff()
        NewBackGroundAndClearAll(W, H, -1)
        ClearMouse()
        okId = 0 : nextId = 0 : textId = 0
        Dim title As String = ""
        Dim text As String = ""
        GetContent(title, text)
        Using g As Graphics = Graphics.FromImage(OwnBitmap)
            DrawMod.DrawBlock(g, 0, 0, W, H, 25, 25, 25, 245)
            DrawMod.DrawRectangle(g, 0, 0, W, H, 160, 150, 120, 255, 2)
            If title <> "" Then DrawMod.DrawTextColouredBradatroCenter(g, title, game.BradatroFont3, W \ 2, 12, Color.White)
            If Mode <> 21 Then DrawMod.DrawTextColouredConsoleMultiline(g, text, game.BradatroFont5, 20, 50, Color.LightGray, W - 40, H - 110)
        End Using
        BackBitmap = CType(OwnBitmap.Clone(), Bitmap)
        If Mode = 21 Then
            ' Scenario text may hold UDS markup, which UDSPartClass renders.
            textId = AddSubPart(New UDSPartClass(game, W - 40, H - 90, text, OwnBitmap, 20, 20, True, False, False, False, False, False), 20, 20, W - 40, H - 90, 1)
        End If
        If Mode = 0 And MessageNr < LastMessage Then
            nextId = AddSubPart(New TextButtonPartClass("NEXT", 120, "Show the next message", OwnBitmap, W \ 2 - 130, H - 45, False, False, 30, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0), W \ 2 - 130, H - 45, 120, 30, 1)
            okId = AddSubPart(New TextButtonPartClass("OK", 120, "Close", OwnBitmap, W \ 2 + 10, H - 45, False, False, 30, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0), W \ 2 + 10, H - 45, 120, 30, 1)
        Else
            okId = AddSubPart(New TextButtonPartClass("OK", 120, "Close", OwnBitmap, W \ 2 - 60, H - 45, False, False, 30, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0), W \ 2 - 60, H - 45, 120, 30, 1)
        End If
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim ret As New WindowReturnClass
        ret.NoMouseClickBelow = True
        For i As Integer = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                Select Case SubPartID(i)
                    Case okId
                        ret.AddCommand(6, 0)
                        ret.SetFlag(True)
                        Return ret
                    Case nextId
                        MessageNr += 1
                        dostuff()
                        ret.SetFlag(True)
                        Return ret
                    Case textId
                        SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        SubPartFlag(i) = True
                        ret.SetFlag(True)
                        Return ret
                End Select
            End If
        Next
        Return ret
    End Function
End Class
