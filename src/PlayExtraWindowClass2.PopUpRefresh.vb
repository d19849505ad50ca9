' Handles the aftermath of a popup answer in this window, keeps tooltips in step with the pointer,
' and tracks which card the pointer is over. PopUpRefresh consumes the one-shot goToCombatMove and
' goToMarchMove flags, so each pending move change is applied once. It applies the change to the
' selected unit, its transported units and, for answer 3, to matching units of the current regime,
' then raises timerRefreshMap and calls DoRefresh. HandleMouseMove and PopUpRefresh share cardsel
' and cardhover, which hold card codes: 5000 to 6999 for hand cards, 7000 to 8999 for activity
' cards, and -1 for none.
Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass
    Dim cardsel, cardhover As Integer
    Dim goToMarchMove, goToCombatMove, timerRefreshMap As Boolean
    Public Sub PopUpRefresh()
        game.EditObj.HandCard = -1
        If game.EditObj.UnitSelected > -1 Then
            ' A selected hand card is dropped if its index (code minus 5000) is above the
            ' historical's HandCardCounter. For example, with HandCardCounter 2, cardsel 5003
            ' gives 3 and is cleared, while 5002 is kept.
            If cardsel >= 5000 And cardsel < 7000 Then
                If game.Data.HistoricalUnitObj(game.Data.UnitObj(game.EditObj.UnitSelected).Historical).HandCardCounter < cardsel - 5000 Then
                    cardsel = -1
                End If
            End If
        End If
        Dim a, u, h As Integer
        If goToCombatMove = True Then
            goToCombatMove = False
            ' Answers 1 and 3 both change the selected unit. Only answer 3 goes on to spread the
            ' change to the wider group below.
            If game.EditObj.AnswerChosen = 1 Or game.EditObj.AnswerChosen = 3 Then 'Yes = 1, Yes Historical  = 3
                ' This branch sets moveMode 0, and the march branch sets 1. Transported units are
                ' given the same value so they stay in step with the unit carrying them.
                game.Data.UnitObj(game.EditObj.UnitSelected).moveMode = 0
                ' The loop runs from 0 up to TransportCounter inclusive, so a counter of -1 leaves
                ' the transport list untouched.
                For u = 0 To game.Data.UnitObj(game.EditObj.UnitSelected).TransportCounter 'transport list supported
                    h = game.Data.UnitObj(game.EditObj.UnitSelected).TransportList(u)
                    game.Data.UnitObj(h).moveMode = 0
                Next
                If game.EditObj.AnswerChosen = 3 Then
                    For a = 0 To game.Data.UnitCounter
                        ' If the selected unit is an HQ, the group is the units whose HQ field
                        ' points to it. Otherwise the group is the other units that share its
                        ' historical.
                        If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = True Then
                            If game.Data.UnitObj(a).HQ = game.EditObj.UnitSelected And a <> game.EditObj.UnitSelected Then 'NOTE: true for hq.hq = -1 
                                ' Only units with PreDef -1 that belong to the regime whose turn
                                ' it is are changed. All other units keep their mode.
                                If game.Data.UnitObj(a).PreDef = -1 And game.Data.UnitObj(a).Regime = game.Data.Turn Then
                                    game.Data.UnitObj(a).moveMode = 0
                                    For u = 0 To game.Data.UnitObj(a).TransportCounter 'transport list supported
                                        h = game.Data.UnitObj(a).TransportList(u)
                                        game.Data.UnitObj(h).moveMode = 0
                                    Next
                                End If
                            End If
                        Else
                            ' Spreading by historical needs that historical to have more than one
                            ' subunit, and the candidate unit must have a historical of its own
                            ' (above -1).
                            If game.HandyFunctionsObj.GetHistoricalsSubUnitCount(game.Data.UnitObj(game.EditObj.UnitSelected).Historical) > 1 And game.Data.UnitObj(a).Historical > -1 Then
                                If game.Data.UnitObj(a).Historical = game.Data.UnitObj(game.EditObj.UnitSelected).Historical And a <> game.EditObj.UnitSelected Then
                                    If game.Data.UnitObj(a).PreDef = -1 And game.Data.UnitObj(a).Regime = game.Data.Turn Then
                                        game.Data.UnitObj(a).moveMode = 0
                                        For u = 0 To game.Data.UnitObj(a).TransportCounter 'transport list supported
                                            h = game.Data.UnitObj(a).TransportList(u)
                                            game.Data.UnitObj(h).moveMode = 0
                                        Next
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
                ' Set only when the answer was accepted, so a declined popup does not raise the
                ' map-refresh flag.
                timerRefreshMap = True
            End If
        End If
        If goToMarchMove = True Then
            goToMarchMove = False
            If game.EditObj.AnswerChosen = 1 Or game.EditObj.AnswerChosen = 3 Then
                ' The selected unit changes through GoToMarchMode. Its transported units are
                ' instead set to moveMode 1 directly.
                game.ProcessingObj.GoToMarchMode(game.EditObj.UnitSelected)
                For u = 0 To game.Data.UnitObj(game.EditObj.UnitSelected).TransportCounter 'transport list supported
                    h = game.Data.UnitObj(game.EditObj.UnitSelected).TransportList(u)
                    game.Data.UnitObj(h).moveMode = 1
                Next
                If game.EditObj.AnswerChosen = 3 Then
                    For a = 0 To game.Data.UnitCounter
                        If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = True Then
                            ' Unlike the combat branch, the HQ case here only picks subordinates
                            ' still in moveMode 0, so units already marching are skipped.
                            If game.Data.UnitObj(a).HQ = game.EditObj.UnitSelected And game.Data.UnitObj(a).moveMode = 0 Then 'MOVEMODE
                                If game.Data.UnitObj(a).PreDef = -1 And game.Data.UnitObj(a).Regime = game.Data.Turn And a <> game.EditObj.UnitSelected Then
                                    ' Units whose GetLowestAp result is below 25 are left in their
                                    ' current mode, both here and in the historical case.
                                    If game.HandyFunctionsObj.GetLowestAp(a, False) >= 25 Then
                                        game.ProcessingObj.GoToMarchMode(a)
                                        For u = 0 To game.Data.UnitObj(a).TransportCounter 'transport list supported
                                            h = game.Data.UnitObj(a).TransportList(u)
                                            game.Data.UnitObj(h).moveMode = 1
                                        Next
                                    End If
                                End If
                            End If
                        Else
                            If game.HandyFunctionsObj.GetHistoricalsSubUnitCount(game.Data.UnitObj(game.EditObj.UnitSelected).Historical) > 1 And game.Data.UnitObj(a).Historical > -1 Then
                                If game.Data.UnitObj(a).Historical = game.Data.UnitObj(game.EditObj.UnitSelected).Historical And a <> game.EditObj.UnitSelected Then
                                    If game.Data.UnitObj(a).PreDef = -1 And game.Data.UnitObj(a).Regime = game.Data.Turn Then
                                        If game.HandyFunctionsObj.GetLowestAp(a, False) >= 25 Then
                                            game.ProcessingObj.GoToMarchMode(a)
                                            For u = 0 To game.Data.UnitObj(a).TransportCounter 'transport list supported
                                                h = game.Data.UnitObj(a).TransportList(u)
                                                game.Data.UnitObj(h).moveMode = 1
                                            Next
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
                timerRefreshMap = True
            End If
        End If
        ' Runs whether or not either flag was set, so the window redraws after every popup.
        DoRefresh()
    End Sub
    Public Overrides Sub HandleToolTip(x As Integer, y As Integer)
        ' Subparts are checked before the window's own mouse regions, and the pointer position is
        ' converted to the subpart's local coordinates.
        If SubPartCounter > -1 Then 'subparts: if overrides, prioritize (say, pont icons for combat power)
            Dim u As Integer
            For u = 0 To SubPartCounter
                If x > SubPartX(u) And x < SubPartX(u) + SubPartW(u) Then
                    If y > SubPartY(u) And y < SubPartY(u) + SubPartH(u) Then
                        ' TipButton is cleared first so the code can tell whether the subpart
                        ' produced a tip itself.
                        game.EditObj.TipButton = False
                        SubPartList(u).HandleToolTip(x - SubPartX(u), y - SubPartY(u))
                        If game.EditObj.TipButton = True Then
                            Exit Sub
                        ElseIf game.EditObj.TipButton = False And SubPartList(u).Descript > "" Then
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = ""
                            game.EditObj.TipText = SubPartList(u).Descript
                            Exit Sub
                        End If
                    End If
                End If
            Next
        End If
        Dim u1 As Integer
        ' Bounds are strict, so a pointer exactly on a region's edge does not match. The first
        ' matching region sets the title and text. TipButton is set only when that region's
        ' MouseData is positive.
        For u1 = 0 To MouseCounter
            If x > MouseRect(u1).X And x < MouseRect(u1).X + MouseRect(u1).Width Then
                If y > MouseRect(u1).Y And y < MouseRect(u1).Y + MouseRect(u1).Height Then
                    If Me.MouseData(u1) > 0 Then
                        game.EditObj.TipButton = True
                    End If
                    game.EditObj.TipTitle = Me.MouseTitle(u1)
                    game.EditObj.TipText = Me.MouseText(u1)
                    Exit For
                End If
            End If
        Next
    End Sub
    Public Overrides Function HandleMouseMove(x As Integer, y As Integer) As WindowReturnClass
        Dim returnob As New WindowReturnClass
        ' The base class result is kept, and only its flag is raised when the card hover changes.
        returnob = MyBase.HandleMouseMove(x, y)
        Dim n As Integer
        Dim oldcardact As Boolean = False
        For n = MouseCounter To 0 Step -1
            ' Only regions with positive MouseData can be cards. A card counts only if its code
            ' falls in one of the two card ranges.
            If MouseData(n) > 0 Then
                If x > MouseRect(n).X And x < MouseRect(n).X + MouseRect(n).Width Then
                    If y > MouseRect(n).Y And y < MouseRect(n).Y + MouseRect(n).Height Then
                        If MouseData(n) >= 7000 And MouseData(n) < 9000 Then 'setting for activities card
                            ' If the hovered card is the same as before, nothing is redrawn.
                            ' dostuff runs only when the hover actually changes.
                            If cardhover = MouseData(n) Then
                                oldcardact = True
                            Else
                                cardhover = MouseData(n)
                                dostuff()
                                returnob.SetFlag(True)
                                oldcardact = True
                            End If
                        ElseIf MouseData(n) >= 5000 And MouseData(n) < 7000 Then 'setting for hand card
                            If cardhover = MouseData(n) Then
                                oldcardact = True
                            Else
                                cardhover = MouseData(n)
                                dostuff()
                                returnob.SetFlag(True)
                                oldcardact = True
                            End If
                        End If
                    End If
                End If
            End If
        Next
        ' Leaving every card region resets cardhover to -1 and redraws once. Later moves that stay
        ' off cards do nothing, because cardhover is already -1.
        If oldcardact = False Then
            If cardhover > -1 Then
                cardhover = -1
                dostuff()
                returnob.SetFlag(True)
            End If
        End If
        Return returnob
    End Function
   
End Class
