''' <summary>
''' Popup 35: the auto-move destination of EditObj.UnitSelected (UnitObj.autoMoveX/autoMoveY, -1 =
''' none; the counter shows "AU" while one is set) and CANCEL AUTO-MOVE, which clears it. Nothing in
''' the program's code says how a destination is chosen or moves a unit towards it, so this popup
''' neither sets one nor moves the unit.
''' </summary>
Public Class PopupAutoMoveWindowClass
    Inherits PopupWindowClass

    Const W As Integer = 440
    Const H As Integer = 220

    Dim cancelId As Integer

    Public Sub New(ByRef tGame As GameClass, ByRef tLowerWindow As WindowClass, ByRef tLowerRect As Rectangle)
        MyBase.New(tGame, W, H, tLowerWindow, tLowerRect)
        dostuff()
    End Sub

    Public Overrides Sub dostuff()
        ClearPopup()
        cancelId = 0 : closeId = 0
        Dim unr As Integer = SelectedUnit()
        Dim hasDest As Boolean = False
        Using g As Graphics = Graphics.FromImage(OwnBitmap)
            DrawFrame(g, "AUTO-MOVE")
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
            cancelId = AddTextButton("CANCEL AUTO-MOVE", 190, "Clear the unit's auto-move destination", 20)
        End If
        closeId = AddTextButton("CLOSE", 120, "Close", W - 140)
    End Sub

    Protected Overrides Function PartClicked(ByVal id As Integer, ByVal x As Integer, ByVal y As Integer, ByVal b As Integer, ByVal ret As WindowReturnClass) As WindowReturnClass
        If cancelId > 0 And id = cancelId Then
            game.Data.UnitObj(game.EditObj.UnitSelected).autoMoveX = -1
            game.Data.UnitObj(game.EditObj.UnitSelected).autoMoveY = -1
            Return RedrawReturn(ret, True)
        End If
        Return ret
    End Function
End Class
