''' <summary>
''' Popup 31: choose the HQ of EditObj.UnitSelected among its regime's HQs (not the unit itself nor
''' an HQ under its own command). SET HQ pays HandyFunctionsObj.ExtraHQSwitchPPCost(unit), taken
''' before the switch, from the regime's ResPts; it is refused when the regime has too few PP, except
''' in tutorial mode (as the right side bar's HQ button) where it pays what it has.
''' </summary>
Public Class PopupSetHQWindowClass
    Inherits WindowClass

    Const W As Integer = 480
    Const H As Integer = 440
    Const RowH As Integer = 22

    ' The HQ clicked in the list (-1 = none).
    Public SelHQ As Integer = -1
    Dim setId, closeId As Integer

    Public Sub New(ByRef tGame As GameClass, ByRef tLowerWindow As WindowClass, ByRef tLowerRect As Rectangle)
        MyBase.New(tGame, W, H, 8, -1, False, 0, True, "", False, Nothing, Math.Max(0, (tGame.ScreenWidth - W) \ 2), Math.Max(0, (tGame.ScreenHeight - H) \ 2), True)
        LowerWindow = tLowerWindow
        LowerRect = tLowerRect
        dostuff()
    End Sub

    Public Overrides Sub DoRefresh()
        dostuff()
    End Sub

    ''' <summary>The HQs the unit may be put under.</summary>
    Public Function PossibleHQs(ByVal unr As Integer) As List(Of Integer)
        Dim l As New List(Of Integer)
        For h As Integer = 0 To game.Data.UnitCounter
            Dim o As UnitClass = game.Data.UnitObj(h)
            If h = unr Or Not o.IsHQ Or o.PreDef <> -1 Then Continue For
            If o.Regime <> game.Data.UnitObj(unr).Regime Then Continue For
            If game.HandyFunctionsObj.IsUnitInHQChain(h, unr) Then Continue For
            l.Add(h)
        Next
        Return l
    End Function

    ''' <summary>"" when the unit may be put under hq now, else why not.</summary>
    Public Function CanSwitch(ByVal unr As Integer, ByVal hq As Integer) As String
        If hq < 0 Then Return "Select an HQ."
        If game.Data.UnitObj(unr).HQ = hq Then Return "This is the unit's HQ already."
        If Not PossibleHQs(unr).Contains(hq) Then Return "The unit cannot be put under this HQ."
        Dim cost As Integer = game.HandyFunctionsObj.ExtraHQSwitchPPCost(unr)
        If cost > game.Data.RegimeObj(game.Data.Turn).ResPts And Not game.EditObj.TutMode Then
            Return "You dont have the required " & cost.ToString & " PP to switch the HQ of this unit."
        End If
        Return ""
    End Function

    ''' <summary>Puts the unit under hq and pays the PP cost.</summary>
    Public Sub SwitchHQ(ByVal unr As Integer, ByVal hq As Integer)
        Dim cost As Integer = game.HandyFunctionsObj.ExtraHQSwitchPPCost(unr)
        Dim reg As RegimeClass = game.Data.RegimeObj(game.Data.Turn)
        reg.ResPts = Math.Max(0, reg.ResPts - cost)
        game.Data.UnitObj(unr).HQ = hq
    End Sub

    Public Sub dostuff()
        NewBackGroundAndClearAll(W, H, -1)
        ClearMouse()
        setId = 0 : closeId = 0
        Dim unr As Integer = game.EditObj.UnitSelected
        If unr > game.Data.UnitCounter Then unr = -1
        Dim why As String = "No unit selected."
        Using g As Graphics = Graphics.FromImage(OwnBitmap)
            DrawMod.DrawBlock(g, 0, 0, W, H, 25, 25, 25, 245)
            DrawMod.DrawRectangle(g, 0, 0, W, H, 160, 150, 120, 255, 2)
            DrawMod.DrawTextColouredBradatroCenter(g, "SET HQ", game.BradatroFont3, W \ 2, 12, Color.White)
            If unr > -1 Then
                Dim u As UnitClass = game.Data.UnitObj(unr)
                Dim cur As String = "none"
                If u.HQ > -1 Then cur = game.Data.UnitObj(u.HQ).Name
                DrawMod.DrawTextColouredBradatroCenter(g, u.Name & " - HQ now: " & cur, game.BradatroFont5, W \ 2, 38, Color.LightGray)
                DrawMod.DrawTextColouredBradatroCenter(g, "Switch cost: " & game.HandyFunctionsObj.ExtraHQSwitchPPCost(unr).ToString & " PP (you have " & game.Data.RegimeObj(game.Data.Turn).ResPts.ToString & " PP)", game.BradatroFont5, W \ 2, 58, Color.LightGray)
                Dim y As Integer = 86
                ' (hq, not h: Visual Basic would take h for the constant H below.)
                For Each hq As Integer In PossibleHQs(unr)
                    Dim s As String = game.Data.UnitObj(hq).Name
                    If hq = u.HQ Then s &= " (current)"
                    If hq = SelHQ Then DrawMod.DrawBlock(g, 20, y, W - 40, RowH - 2, 90, 80, 50, 255) Else DrawMod.DrawBlock(g, 20, y, W - 40, RowH - 2, 45, 45, 45, 255)
                    DrawMod.DrawTextColouredBradatro(g, Left(s, 50), game.BradatroFont5, 24, y + 2, Color.White)
                    AddMouse(New Rectangle(20, y, W - 40, RowH), "", "Click to select this HQ", 1000 + hq)
                    y += RowH
                    If y > H - 90 Then Exit For
                Next
                why = CanSwitch(unr, SelHQ)
            End If
        End Using
        BackBitmap = CType(OwnBitmap.Clone(), Bitmap)
        If why = "" Then
            setId = AddSubPart(New TextButtonPartClass("SET HQ", 120, "Put the unit under the selected HQ", OwnBitmap, W \ 2 - 130, H - 45, False, False, 30, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0), W \ 2 - 130, H - 45, 120, 30, 1)
        Else
            AddSubPart(New TextButtonPartClass("SET HQ", 120, why, OwnBitmap, W \ 2 - 130, H - 45, True, False, 30, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0), W \ 2 - 130, H - 45, 120, 30, 0)
        End If
        closeId = AddSubPart(New TextButtonPartClass("CLOSE", 120, "Close", OwnBitmap, W \ 2 + 10, H - 45, False, False, 30, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0), W \ 2 + 10, H - 45, 120, 30, 1)
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim ret As New WindowReturnClass
        ret.NoMouseClickBelow = True
        Dim unr As Integer = game.EditObj.UnitSelected
        For i As Integer = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                If SubPartID(i) = closeId Then
                    ret.AddCommand(6, 0)
                    ret.SetFlag(True)
                    Return ret
                End If
                If setId > 0 And SubPartID(i) = setId Then
                    If CanSwitch(unr, SelHQ) = "" Then SwitchHQ(unr, SelHQ)
                    ret.AddCommand(6, 0)
                    ret.SetFlag(True)
                    Return ret
                End If
            End If
        Next
        For i As Integer = 0 To MouseCounter
            If MouseRect(i).Contains(x, y) And MouseData(i) >= 1000 Then
                SelHQ = MouseData(i) - 1000
                dostuff()
                ret.SetFlag(True)
                Return ret
            End If
        Next
        Return ret
    End Function
End Class
