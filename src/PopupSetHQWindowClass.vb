''' <summary>
''' Popup 31: choose the HQ of EditObj.UnitSelected among its regime's HQs (not the unit itself nor
''' an HQ under its own command). SET HQ pays HandyFunctionsObj.ExtraHQSwitchPPCost(unit), taken
''' before the switch, from the regime's ResPts; it is refused when the regime has too few PP, except
''' in tutorial mode (as the right side bar's HQ button) where it pays what it has.
''' </summary>
Public Class PopupSetHQWindowClass
    Inherits PopupWindowClass

    Const W As Integer = 480
    Const H As Integer = 440
    Const RowH As Integer = 22

    ' The HQ clicked in the list (-1 = none).
    Public SelHQ As Integer = -1
    Dim setId As Integer

    Public Sub New(ByRef tGame As GameClass, ByRef tLowerWindow As WindowClass, ByRef tLowerRect As Rectangle)
        MyBase.New(tGame, W, H, tLowerWindow, tLowerRect)
        dostuff()
    End Sub

    ''' <summary>The HQs the unit may be put under.</summary>
    Public Function PossibleHQs(ByVal unr As Integer, ByRef PossibleHQCounter As Integer) As Integer()
        Dim PossibleHQ As Integer() = New Integer() {}
        PossibleHQCounter = -1
        For h As Integer = 0 To game.Data.UnitCounter
            Dim o As UnitClass = game.Data.UnitObj(h)
            If h <> unr And o.IsHQ And o.PreDef = -1 Then
                If o.Regime = game.Data.UnitObj(unr).Regime Then
                    If Not game.HandyFunctionsObj.IsUnitInHQChain(h, unr) Then
                        PossibleHQCounter += 1
                        ReDim Preserve PossibleHQ(PossibleHQCounter)
                        PossibleHQ(PossibleHQCounter) = h
                    End If
                End If
            End If
        Next
        Return PossibleHQ
    End Function

    ' True when hq is one of PossibleHQs(unr).
    Private Function IsPossibleHQ(ByVal unr As Integer, ByVal hq As Integer) As Boolean
        Dim PossibleHQCounter As Integer
        Dim PossibleHQ As Integer() = PossibleHQs(unr, PossibleHQCounter)
        For i As Integer = 0 To PossibleHQCounter
            If PossibleHQ(i) = hq Then Return True
        Next
        Return False
    End Function

    ''' <summary>"" when the unit may be put under hq now, else why not.</summary>
    Public Function CanSwitch(ByVal unr As Integer, ByVal hq As Integer) As String
        If hq < 0 Then Return "Select an HQ."
        If game.Data.UnitObj(unr).HQ = hq Then Return "This is the unit's HQ already."
        If Not IsPossibleHQ(unr, hq) Then Return "The unit cannot be put under this HQ."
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

    Public Overrides Sub dostuff()
        ClearPopup()
        setId = 0 : closeId = 0
        Dim unr As Integer = SelectedUnit()
        Dim why As String = "No unit selected."
        Using g As Graphics = Graphics.FromImage(OwnBitmap)
            DrawFrame(g, "SET HQ")
            If unr > -1 Then
                Dim u As UnitClass = game.Data.UnitObj(unr)
                Dim cur As String = "none"
                If u.HQ > -1 Then cur = game.Data.UnitObj(u.HQ).Name
                DrawMod.DrawTextColouredBradatroCenter(g, u.Name & " - HQ now: " & cur, game.BradatroFont5, W \ 2, 38, Color.LightGray)
                DrawMod.DrawTextColouredBradatroCenter(g, "Switch cost: " & game.HandyFunctionsObj.ExtraHQSwitchPPCost(unr).ToString & " PP (you have " & game.Data.RegimeObj(game.Data.Turn).ResPts.ToString & " PP)", game.BradatroFont5, W \ 2, 58, Color.LightGray)
                Dim y As Integer = 86
                Dim PossibleHQCounter As Integer
                Dim PossibleHQ As Integer() = PossibleHQs(unr, PossibleHQCounter)
                ' (hq, not h: Visual Basic would take h for the constant H below.)
                For i As Integer = 0 To PossibleHQCounter
                    Dim hq As Integer = PossibleHQ(i)
                    Dim s As String = game.Data.UnitObj(hq).Name
                    If hq = u.HQ Then s &= " (current)"
                    DrawListRow(g, 20, y, W - 40, RowH, Left(s, 50), hq = SelHQ)
                    AddMouse(New Rectangle(20, y, W - 40, RowH), "", "Click to select this HQ", 1000 + hq)
                    y += RowH
                    If y > H - 90 Then Exit For
                Next
                why = CanSwitch(unr, SelHQ)
            End If
        End Using
        BackBitmap = CType(OwnBitmap.Clone(), Bitmap)
        setId = AddTextButton("SET HQ", 120, "Put the unit under the selected HQ", W \ 2 - 130, why)
        closeId = AddTextButton("CLOSE", 120, "Close", W \ 2 + 10)
    End Sub

    Protected Overrides Function PartClicked(ByVal id As Integer, ByVal x As Integer, ByVal y As Integer, ByVal b As Integer, ByVal ret As WindowReturnClass) As WindowReturnClass
        If setId > 0 And id = setId Then
            Dim unr As Integer = game.EditObj.UnitSelected
            If CanSwitch(unr, SelHQ) = "" Then SwitchHQ(unr, SelHQ)
            Return CloseReturn(ret)
        End If
        Return ret
    End Function

    Protected Overrides Function RowClicked(ByVal row As Integer, ByVal ret As WindowReturnClass) As WindowReturnClass
        SelHQ = row - 1000
        Return RedrawReturn(ret, False)
    End Function
End Class
