''' <summary>
''' Popup 35: the auto-move destination of EditObj.UnitSelected (UnitObj.autoMoveX/autoMoveY, -1 =
''' none; the counter shows "AU" while one is set) and CANCEL AUTO-MOVE, which clears it. Nothing in
''' the program's code says how a destination is chosen or moves a unit towards it, so this popup
''' neither sets one nor moves the unit.
''' </summary>
Public Class PopupAutoMoveWindowClass
    Inherits WindowClass

    Const W As Integer = 440
    Const H As Integer = 220

    Dim cancelId, closeId As Integer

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
        cancelId = 0 : closeId = 0
        Dim unr As Integer = game.EditObj.UnitSelected
        If unr > game.Data.UnitCounter Then unr = -1
        Dim hasDest As Boolean = False
        Using g As Graphics = Graphics.FromImage(OwnBitmap)
            DrawMod.DrawBlock(g, 0, 0, W, H, 25, 25, 25, 245)
            DrawMod.DrawRectangle(g, 0, 0, W, H, 160, 150, 120, 255, 2)
            DrawMod.DrawTextColouredBradatroCenter(g, "AUTO-MOVE", game.BradatroFont3, W \ 2, 12, Color.White)
            Dim s As String = "No unit selected."
            If unr > -1 Then
                Dim u As UnitClass = game.Data.UnitObj(unr)
                hasDest = u.autoMoveX > -1
                If hasDest Then
                    s = u.Name & vbNewLine & "Auto-move destination: " & u.autoMoveX.ToString & "," & u.autoMoveY.ToString & "."
                Else
                    s = u.Name & vbNewLine & "The unit has no auto-move destination."
                End If
            End If
            DrawMod.DrawTextColouredConsoleMultiline(g, s, game.BradatroFont5, 20, 50, Color.LightGray, W - 40, H - 110)
        End Using
        BackBitmap = CType(OwnBitmap.Clone(), Bitmap)
        If hasDest And unr > -1 AndAlso game.Data.UnitObj(unr).Regime = game.Data.Turn Then
            cancelId = AddSubPart(New TextButtonPartClass("CANCEL AUTO-MOVE", 190, "Clear the unit's auto-move destination", OwnBitmap, 20, H - 45, False, False, 30, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0), 20, H - 45, 190, 30, 1)
        End If
        closeId = AddSubPart(New TextButtonPartClass("CLOSE", 120, "Close", OwnBitmap, W - 140, H - 45, False, False, 30, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0), W - 140, H - 45, 120, 30, 1)
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim ret As New WindowReturnClass
        ret.NoMouseClickBelow = True
        For i As Integer = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                If SubPartID(i) = closeId Then
                    ret.AddCommand(6, 0)
                    ret.SetFlag(True)
                    Return ret
                End If
                If cancelId > 0 And SubPartID(i) = cancelId Then
                    game.Data.UnitObj(game.EditObj.UnitSelected).autoMoveX = -1
                    game.Data.UnitObj(game.EditObj.UnitSelected).autoMoveY = -1
                    dostuff()
                    ret.AddCommand(4, ScreenClass.MapWindowID)
                    ret.SetFlag(True)
                    Return ret
                End If
            End If
        Next
        Return ret
    End Function
End Class
