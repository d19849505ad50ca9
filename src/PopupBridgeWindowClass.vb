''' <summary>
''' Popups 32 and 33: blow a bridge at the selected unit's hex (32), or build or repair one over a
''' river side of it (33). The sides are listed; the chosen one is acted on (both banks: the hex's
''' side and the neighbour's opposite side).
''' Blow: needs GetBlowBridgePts > 0 and at least 50 AP (GetLowestAp); costs 50 AP from every
''' subformation and succeeds with a chance of min(100, GetBlowBridgePts) %.
''' Build: needs AP > 0, the far bank not hostile, and EP (GetUnitEP) for the cost
''' CInt(RiverTypeObj.BridgeCostModifier x BridgeObj(0).EPCost) (never for a cost of 9999 or more,
''' nor below 1); the EP are taken from the subformations' EP.
''' The result goes to the calling window (EditObj.form3windowClass, else LowerWindow):
''' form3_orderResult (OK; Data = the chance % for a blow, the EP spent for a build), form3_data1
''' (35 blow, 36 build) and form3_returnInstruction = True, which its timer reads.
''' </summary>
Public Class PopupBridgeWindowClass
    Inherits PopupWindowClass

    Const W As Integer = 480
    Const H As Integer = 380
    Const RowH As Integer = 24
    Public Shared ReadOnly SideName() As String = {"N", "NE", "SE", "S", "SW", "NW"}

    ' True for popup 32 (blow), False for 33 (build/repair).
    Public BlowMode As Boolean
    ' The hex side (0..5) chosen, -1 = none.
    Public SelSide As Integer = -1
    Dim okId As Integer

    Public Sub New(ByRef tGame As GameClass, ByRef tLowerWindow As WindowClass, ByRef tLowerRect As Rectangle)
        MyBase.New(tGame, W, H, tLowerWindow, tLowerRect)
        BlowMode = (game.EditObj.PopupValue = 32)
        dostuff()
    End Sub

    Private Function UnitHex(ByVal unr As Integer) As HexClass
        Dim u As UnitClass = game.Data.UnitObj(unr)
        Return game.Data.MapObj(Math.Max(0, u.Map)).HexObj(u.X, u.Y)
    End Function

    ''' <summary>EP a bridge over side d of the unit's hex costs; 0 when that side has no river.</summary>
    Public Function BuildCost(ByVal unr As Integer, ByVal d As Integer) As Integer
        Dim rt As Integer = UnitHex(unr).RiverType(d)
        If rt < 0 Or rt > game.Data.RiverTypeCounter Or game.Data.BridgeCounter < 0 Then Return 0
        Return CInt(game.Data.RiverTypeObj(rt).BridgeCostModifier * game.Data.BridgeObj(0).EPCost)
    End Function

    ''' <summary>Success chance % of a blow attempt by the unit.</summary>
    Public Function BlowChance(ByVal unr As Integer) As Integer
        Return Math.Min(100, game.HandyFunctionsObj.GetBlowBridgePts(unr))
    End Function

    ''' <summary>The sides the popup lists: bridged sides (blow) or river sides without a bridge (build).</summary>
    Public Function Sides(ByVal unr As Integer, ByRef SideCounter As Integer) As Integer()
        Dim Side As Integer() = New Integer() {}
        SideCounter = -1
        Dim hx As HexClass = UnitHex(unr)
        For d As Integer = 0 To 5
            If BlowMode Then
                If hx.Bridge(d) Then
                    SideCounter += 1
                    ReDim Preserve Side(SideCounter)
                    Side(SideCounter) = d
                End If
            Else
                If hx.RiverType(d) > -1 And Not hx.Bridge(d) Then
                    SideCounter += 1
                    ReDim Preserve Side(SideCounter)
                    Side(SideCounter) = d
                End If
            End If
        Next
        Return Side
    End Function

    ' True when side d is one of Sides(unr).
    Private Function IsSide(ByVal unr As Integer, ByVal d As Integer) As Boolean
        Dim SideCounter As Integer
        Dim Side As Integer() = Sides(unr, SideCounter)
        For i As Integer = 0 To SideCounter
            If Side(i) = d Then Return True
        Next
        Return False
    End Function

    ''' <summary>"" when the unit can blow (BlowMode) or build at side d now, else why not.</summary>
    Public Function CanDo(ByVal unr As Integer, ByVal d As Integer) As String
        If unr < 0 Then Return "No unit selected."
        If d < 0 Or Not IsSide(unr, d) Then Return "Select a side of the hex."
        If BlowMode Then
            If game.HandyFunctionsObj.GetBlowBridgePts(unr) <= 0 Then Return "Unit does not have capability to blow bridge."
            If game.HandyFunctionsObj.GetLowestAp(unr) < 50 Then Return "You need at least 50 Action Pts for an attempt."
            Return ""
        End If
        If game.HandyFunctionsObj.GetLowestAp(unr) <= 0 Then Return "Unit has 0 action points."
        Dim cost As Integer = BuildCost(unr, d)
        If cost < 1 Or cost >= 9999 Then Return "A bridge over this river can never be built."
        If game.HandyFunctionsObj.GetUnitEP(unr) < cost Then Return "Unit does not have the " & cost.ToString & " EP required."
        Dim u As UnitClass = game.Data.UnitObj(unr)
        Dim c As Coordinate = game.HandyFunctionsObj.HexNeighbour(u.X, u.Y, Math.Max(0, u.Map), d + 1)
        If c.onmap AndAlso game.HandyFunctionsObj.IsHostileNotSelf(u.Regime, game.Data.MapObj(Math.Max(0, u.Map)).HexObj(c.x, c.y).Regime) Then Return "The other side of the river is an enemy hex."
        Return ""
    End Function

    ' Sets or clears the bridge on side d of the unit's hex and on the opposite side of the neighbour.
    Private Sub SetBridge(ByVal unr As Integer, ByVal d As Integer, ByVal value As Boolean)
        Dim u As UnitClass = game.Data.UnitObj(unr)
        Dim m As Integer = Math.Max(0, u.Map)
        game.Data.MapObj(m).HexObj(u.X, u.Y).Bridge(d) = value
        Dim c As Coordinate = game.HandyFunctionsObj.HexNeighbour(u.X, u.Y, m, d + 1)
        If c.onmap Then game.Data.MapObj(m).HexObj(c.x, c.y).Bridge((d + 3) Mod 6) = value
    End Sub

    ''' <summary>Blows (BlowMode) or builds the bridge at side d; the result as form3_orderResult holds it.</summary>
    Public Function DoOrder(ByVal unr As Integer, ByVal d As Integer) As OrderResult
        Dim res As New OrderResult
        Dim u As UnitClass = game.Data.UnitObj(unr)
        If BlowMode Then
            res.Data = BlowChance(unr)
            For i As Integer = 0 To u.SFCount
                Dim sf As SFClass = game.Data.SFObj(u.SFList(i))
                sf.Ap = Math.Max(0, sf.Ap - 50)
            Next
            res.OK = Rnd() * 100 < res.Data
            If res.OK Then SetBridge(unr, d, False)
        Else
            Dim cost As Integer = BuildCost(unr, d)
            Dim left As Integer = cost
            For i As Integer = 0 To u.SFCount
                Dim sf As SFClass = game.Data.SFObj(u.SFList(i))
                If sf.EP > 0 And left > 0 Then
                    Dim take As Integer = Math.Min(sf.EP, left)
                    sf.EP -= take
                    left -= take
                End If
            Next
            SetBridge(unr, d, True)
            res.OK = True
            res.Data = cost
        End If
        game.EditObj.OrderMap = Math.Max(0, u.Map)
        Return res
    End Function

    Public Overrides Sub dostuff()
        ClearPopup()
        okId = 0 : closeId = 0
        Dim unr As Integer = SelectedUnit(True)
        Dim why As String = CanDo(unr, SelSide)
        Using g As Graphics = Graphics.FromImage(OwnBitmap)
            If BlowMode Then
                DrawFrame(g, "BLOW BRIDGE")
            Else
                DrawFrame(g, "BUILD BRIDGE")
            End If
            If unr > -1 Then
                Dim info As String
                If BlowMode Then
                    info = game.Data.UnitObj(unr).Name & " - AP " & game.HandyFunctionsObj.GetLowestAp(unr).ToString & " - chance " & BlowChance(unr).ToString & "% (costs 50 AP)"
                Else
                    info = game.Data.UnitObj(unr).Name & " - AP " & game.HandyFunctionsObj.GetLowestAp(unr).ToString & " - EP " & game.HandyFunctionsObj.GetUnitEP(unr).ToString
                End If
                DrawMod.DrawTextColouredBradatroCenter(g, info, game.BradatroFont5, W \ 2, 38, Color.LightGray)
                Dim y As Integer = 70
                Dim SideCounter As Integer
                Dim Side As Integer() = Sides(unr, SideCounter)
                If SideCounter = -1 Then
                    If BlowMode Then
                        DrawMod.DrawTextColouredBradatro(g, "No bridge is present in this hex.", game.BradatroFont5, 20, y, Color.LightGray)
                    Else
                        DrawMod.DrawTextColouredBradatro(g, "No river without a bridge in this hex.", game.BradatroFont5, 20, y, Color.LightGray)
                    End If
                End If
                For i As Integer = 0 To SideCounter
                    Dim d As Integer = Side(i)
                    Dim s As String = "Side " & SideName(d)
                    Dim rt As Integer = UnitHex(unr).RiverType(d)
                    If rt > -1 And rt <= game.Data.RiverTypeCounter Then s &= " - " & game.Data.RiverTypeObj(rt).Name
                    If Not BlowMode Then s &= " - " & BuildCost(unr, d).ToString & " EP"
                    DrawListRow(g, 20, y, W - 40, RowH, s, d = SelSide, 3)
                    AddMouse(New Rectangle(20, y, W - 40, RowH), "", "Click to select this side", 1000 + d)
                    y += RowH
                Next
            End If
        End Using
        BackBitmap = CType(OwnBitmap.Clone(), Bitmap)
        Dim caption As String
        Dim tip As String
        If BlowMode Then
            caption = "BLOW"
            tip = "Click to blow the bridge"
        Else
            caption = "BUILD"
            tip = "Click to build the bridge"
        End If
        okId = AddTextButton(caption, 120, tip, W \ 2 - 130, why)
        closeId = AddTextButton("CLOSE", 120, "Close", W \ 2 + 10)
    End Sub

    Protected Overrides Function PartClicked(ByVal id As Integer, ByVal x As Integer, ByVal y As Integer, ByVal b As Integer, ByVal ret As WindowReturnClass) As WindowReturnClass
        Dim unr As Integer = SelectedUnit(True)
        If okId > 0 AndAlso id = okId AndAlso CanDo(unr, SelSide) = "" Then
            Dim res As OrderResult = DoOrder(unr, SelSide)
            Dim wc As WindowClass = CallingWindow()
            If Not IsNothing(wc) Then
                wc.form3_orderResult = res
                If BlowMode Then
                    wc.form3_data1 = 35
                Else
                    wc.form3_data1 = 36
                End If
                wc.form3_returnInstruction = True
            End If
            Return CloseReturn(ret)
        End If
        Return ret
    End Function

    Protected Overrides Function RowClicked(ByVal row As Integer, ByVal ret As WindowReturnClass) As WindowReturnClass
        SelSide = row - 1000
        Return RedrawReturn(ret, False)
    End Function
End Class
