' On each tick, hands any pending popup text to the active popup, or, when a map refresh is
' requested and a unit is selected, re-clicks that unit on the map window; a pending popup wins,
' so one tick never does both.
Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass

    Public Overrides Function handleTimer() As WindowReturnClass
        Dim rv As New WindowReturnClass
        ' Text counts as pending only if longer than one character; clearing it afterwards raises
        ' the popup once.
        If Not IsNothing(game.EditObj.UDSpushedPopupText) AndAlso game.EditObj.UDSpushedPopupText.Length > 1 Then
            game.EditObj.UDSpopupText = game.EditObj.UDSpushedPopupText
            game.EditObj.UDSpushedPopupText = ""
            game.EditObj.PopupValue = 21
            rv.AddCommand(5, 14)
            game.EditObj.MyDelegate = AddressOf PopUpRefresh
            rv.SetFlag(True)
            Return rv
        End If



        If timerRefreshMap Then
            ' The request is cleared before the selection check, so with no unit selected it is
            ' dropped, not retried.
            timerRefreshMap = False
            If game.EditObj.UnitSelected > -1 Then
                Dim temp As Integer = game.EditObj.UnitSelected

                With CType(formref.Screeny.GetWindow(GetType(MapWindowClass2)), MapWindowClass2)
                    rv = .UdsClickUnit(game.Data.UnitObj(temp).X, game.Data.UnitObj(temp).Y, game.Data.UnitObj(temp).Map, True)
                    rv.AddCommand(4, 12)
                    rv.AddCommand(4, 67)
                    rv.AddCommand(4, 68)
                End With
                rv.AddCommand(4, 9)
                dostuff()
                rv.SetFlag(True)
                Return rv
            End If
        End If
        ' Reached with rv holding no commands and no flag set.
        Return rv
    End Function
End Class
