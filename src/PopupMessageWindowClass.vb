''' <summary>
''' The plain message popups, by EditObj.PopupValue at opening: 0 the regime's new messages
''' (RegimeObj(Turn).MessString from EditObj.FromMessage on, one at a time with NEXT), 21 the
''' scenario text in EditObj.UDSpopupText, 5 the outcome of a bridge order that the calling
''' window's form3_data1 (35 blow, 36 build) and form3_orderResult hold. OK closes it (6,0).
''' </summary>
Public Class PopupMessageWindowClass
    Inherits PopupWindowClass

    ''' <summary>
    ''' The popup is 520 by 360 pixels, and the text box and button positions below are worked out
    ''' from these sizes. For example, the text box is W - 40 = 480 wide, and a lone OK button at W
    ''' \ 2 - 60 = 200 spans 200 to 320, centred on 260.
    ''' </summary>
    Const W As Integer = 520
    Const H As Integer = 360

    ' 0, 5 or 21: what the popup shows.
    Public Mode As Integer
    ' Mode 0: the message shown and the last one.
    Public MessageNr As Integer
    Public LastMessage As Integer
    ''' <summary>
    ''' Both are sub-part ids, and 0 means that part was not added in this build, so PartClicked
    ''' checks for a value above 0 before it compares ids.
    ''' </summary>
    Dim nextId, textId As Integer

    Public Sub New(ByRef tGame As GameClass, ByRef tLowerWindow As WindowClass, ByRef tLowerRect As Rectangle)
        MyBase.New(tGame, W, H, tLowerWindow, tLowerRect)
        ' The mode is read only once, when the popup is built, so later changes to PopupValue do
        ' not change what this popup shows.
        Mode = game.EditObj.PopupValue
        If Mode = 0 Then
            LastMessage = -1
            ' MessCounter is the last message index. LastMessage stays -1 when Turn is not a valid
            ' regime, and then GetContent shows "No new messages." and no NEXT button is added.
            If game.Data.Turn > -1 And game.Data.Turn <= game.Data.RegimeCounter Then LastMessage = game.Data.RegimeObj(game.Data.Turn).MessCounter
            ' A negative FromMessage counts as 0. For example, FromMessage 2 with MessCounter 4
            ' gives the title "MESSAGE 3 OF 5".
            MessageNr = Math.Max(0, game.EditObj.FromMessage)
        End If
        dostuff()
    End Sub

    ''' <summary>The title and the text this popup shows now.</summary>
    Public Sub GetContent(ByRef title As String, ByRef text As String)
        title = "MESSAGE"
        text = ""
        Select Case Mode
            Case 0
                ' A start index past the last message falls through to the no-messages text
                ' instead of reading MessString.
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
                ' When form3_data1 is neither 35 nor 36, the title stays "BRIDGE" and the text
                ' stays empty.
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
        ' MessString or UDSpopupText can be Nothing, so it is turned into "" before the text is
        ' drawn or parsed.
        If IsNothing(text) Then text = ""
    End Sub

    Public Overrides Sub dostuff()
        ClearPopup()
        ' dostuff builds the whole popup again each time it runs, so the old ids are cleared
        ' first; otherwise a button from the last build could still match in PartClicked.
        closeId = 0 : nextId = 0 : textId = 0
        Dim title As String = ""
        Dim text As String = ""
        GetContent(title, text)
        Using g As Graphics = Graphics.FromImage(OwnBitmap)
            DrawFrame(g, title)
            ' In mode 21 the text is not drawn here, because the UDS sub-part added below draws
            ' it.
            If Mode <> 21 Then DrawMod.DrawTextColouredConsoleMultiline(g, text, game.BradatroFont5, 20, 50, Color.LightGray, W - 40, H - 110)
        End Using
        ' This snapshot holds only the frame and the plain text, taken before any sub-part or
        ' button is added.
        BackBitmap = CType(OwnBitmap.Clone(), Bitmap)
        If Mode = 21 Then
            ' Scenario text may hold UDS markup, which UDSPartClass renders.
            textId = AddSubPart(New UDSPartClass(game, W - 40, H - 90, text, OwnBitmap, 20, 20, True, False, False, False, False, False), 20, 20, W - 40, H - 90, 1)
        End If
        ' NEXT is added only while a later message exists, so it goes away on the last message.
        ' The two 120-wide buttons at 130 and 270 leave a 20-pixel gap centred on 260.
        If Mode = 0 And MessageNr < LastMessage Then
            nextId = AddTextButton("NEXT", 120, "Show the next message", W \ 2 - 130)
            closeId = AddTextButton("OK", 120, "Close", W \ 2 + 10)
        Else
            closeId = AddTextButton("OK", 120, "Close", W \ 2 - 60)
        End If
    End Sub

    Protected Overrides Function PartClicked(ByVal id As Integer, ByVal x As Integer, ByVal y As Integer, ByVal b As Integer, ByVal ret As WindowReturnClass) As WindowReturnClass
        If nextId > 0 And id = nextId Then
            MessageNr += 1
            Return RedrawReturn(ret, False)
        End If
        ' Clicks on the UDS text are passed on in the part's own coordinates by taking away its
        ' offset, and the part is flagged so it is drawn again.
        If textId > 0 And id = textId Then
            Dim i As Integer = SubpartNr(id)
            SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
            SubPartFlag(i) = True
            ret.SetFlag(True)
        End If
        Return ret
    End Function
End Class
