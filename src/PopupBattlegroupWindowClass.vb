''' <summary>
''' Popup 27: the battlegroup actions on EditObj.UnitSelected and the other own units of its hex.
''' TRANSFER moves the chosen subformation of the unit to the chosen unit of the hex (the unit keeps
''' at least one). FORM BG makes a new unit, a short-term battlegroup, of the chosen subformation: a
''' new historical with BattleGroup = the unit's historical (or 0) and no TOE, under the unit's HQ
''' (or the unit itself when it is an HQ). SCRAP dissolves a battlegroup (CheckIsBattlegroup): all
''' its subformations go to the chosen unit and the battlegroup is removed (Data.RemoveUnit).
''' </summary>
Public Class PopupBattlegroupWindowClass
    Inherits WindowClass

    Const W As Integer = 600
    Const H As Integer = 460
    Const RowH As Integer = 22

    ' The subformation (SFObj index) and the unit of the hex chosen (-1 = none).
    Public SelSF As Integer = -1
    Public SelTarget As Integer = -1
    Dim transferId, formId, scrapId, closeId As Integer

    Public Sub New(ByRef tGame As GameClass, ByRef tLowerWindow As WindowClass, ByRef tLowerRect As Rectangle)
        MyBase.New(tGame, W, H, 8, -1, False, 0, True, "", False, Nothing, Math.Max(0, (tGame.ScreenWidth - W) \ 2), Math.Max(0, (tGame.ScreenHeight - H) \ 2), True)
        LowerWindow = tLowerWindow
        LowerRect = tLowerRect
        dostuff()
    End Sub

    Public Overrides Sub DoRefresh()
        dostuff()
    End Sub

    Private Function Unit() As Integer
        Dim unr As Integer = game.EditObj.UnitSelected
        If unr < 0 Or unr > game.Data.UnitCounter Then Return -1
        If game.Data.UnitObj(unr).X < 0 Then Return -1
        Return unr
    End Function

    ''' <summary>The other units of the unit's hex that can give or take subformations: same regime, not templates.</summary>
    Public Function HexUnits(ByVal unr As Integer) As List(Of Integer)
        Dim l As New List(Of Integer)
        Dim u As UnitClass = game.Data.UnitObj(unr)
        Dim hx As HexClass = game.Data.MapObj(Math.Max(0, u.Map)).HexObj(u.X, u.Y)
        For i As Integer = 0 To hx.UnitCounter
            Dim o As Integer = hx.UnitList(i)
            If o <> unr AndAlso game.Data.UnitObj(o).Regime = u.Regime AndAlso game.Data.UnitObj(o).PreDef = -1 Then l.Add(o)
        Next
        Return l
    End Function

    Private Function HasSF(ByVal unr As Integer, ByVal sf As Integer) As Boolean
        For i As Integer = 0 To game.Data.UnitObj(unr).SFCount
            If game.Data.UnitObj(unr).SFList(i) = sf Then Return True
        Next
        Return False
    End Function

    Private Sub AddSF(ByVal unr As Integer, ByVal sf As Integer)
        Dim u As UnitClass = game.Data.UnitObj(unr)
        u.SFCount += 1
        ReDim Preserve u.SFList(u.SFCount)
        u.SFList(u.SFCount) = sf
    End Sub

    Private Sub TakeSF(ByVal unr As Integer, ByVal sf As Integer)
        Dim u As UnitClass = game.Data.UnitObj(unr)
        Dim n As Integer = -1
        For i As Integer = 0 To u.SFCount
            If u.SFList(i) <> sf Then
                n += 1
                u.SFList(n) = u.SFList(i)
            End If
        Next
        u.SFCount = n
        If n = -1 Then u.SFList = New Integer() {} Else ReDim Preserve u.SFList(n)
    End Sub

    ''' <summary>"" when subformation sf of unit unr can go to unit target, else why not.</summary>
    Public Function CanTransfer(ByVal unr As Integer, ByVal sf As Integer, ByVal target As Integer) As String
        If sf < 0 Or Not HasSF(unr, sf) Then Return "Select a subformation of the unit."
        If target < 0 Or Not HexUnits(unr).Contains(target) Then Return "Select a unit of the hex to transfer to."
        If game.Data.UnitObj(unr).SFCount < 1 Then Return "The unit must keep at least one subformation."
        Return ""
    End Function

    Public Sub Transfer(ByVal unr As Integer, ByVal sf As Integer, ByVal target As Integer)
        TakeSF(unr, sf)
        AddSF(target, sf)
    End Sub

    ''' <summary>"" when a battlegroup can be formed of subformation sf of unit unr, else why not.</summary>
    Public Function CanForm(ByVal unr As Integer, ByVal sf As Integer) As String
        If sf < 0 Or Not HasSF(unr, sf) Then Return "Select a subformation of the unit."
        If game.Data.UnitObj(unr).SFCount < 1 Then Return "The unit must keep at least one subformation."
        Return ""
    End Function

    ''' <summary>Forms the new battlegroup unit of subformation sf; returns its unit index.</summary>
    Public Function FormBattlegroup(ByVal unr As Integer, ByVal sf As Integer) As Integer
        Dim src As UnitClass = game.Data.UnitObj(unr)
        Dim d As DataClass = game.Data

        d.HistoricalUnitCounter += 1
        ReDim Preserve d.HistoricalUnitObj(d.HistoricalUnitCounter)
        Dim hu As New HistoricalUnitClass
        Dim bgNr As Integer = 1
        For h As Integer = 0 To d.HistoricalUnitCounter - 1
            If d.HistoricalUnitObj(h).BattleGroup > -1 And d.HistoricalUnitObj(h).SubPartCounter = 0 AndAlso d.HistoricalUnitObj(h).SubParts(0) = -1 Then bgNr += 1
        Next
        hu.Name = "Battlegroup " & bgNr.ToString
        hu.BattleGroup = Math.Max(0, src.Historical)
        hu.SubPartCounter = 0
        hu.SubParts = New Integer() {-1}
        hu.Designation = New Integer() {0}
        hu.DesignationSmall = New Integer() {0}
        If src.Historical > -1 Then hu.People = d.HistoricalUnitObj(src.Historical).People
        d.HistoricalUnitObj(d.HistoricalUnitCounter) = hu

        d.UnitCounter += 1
        ReDim Preserve d.UnitObj(d.UnitCounter)
        Dim u As New UnitClass
        u.Name = hu.Name
        u.Regime = src.Regime
        u.X = src.X
        u.Y = src.Y
        u.Map = src.Map
        u.HQ = If(src.IsHQ, unr, src.HQ)
        u.Historical = d.HistoricalUnitCounter
        u.HistoricalSubPart = 0
        u.moveMode = src.moveMode
        u.Red = src.Red : u.Green = src.Green : u.Blue = src.Blue
        u.SODefendPercent = src.SODefendPercent
        u.SOSupReqPercent = src.SOSupReqPercent
        u.SOReplacementPercent = src.SOReplacementPercent
        u.SOInterceptFire = src.SOInterceptFire
        u.SOInterceptRdnStop = src.SOInterceptRdnStop
        d.UnitObj(d.UnitCounter) = u
        TakeSF(unr, sf)
        AddSF(d.UnitCounter, sf)
        d.MapObj(Math.Max(0, u.Map)).HexObj(u.X, u.Y).AddUnitList(d.UnitCounter)
        Return d.UnitCounter
    End Function

    ''' <summary>"" when battlegroup unr can be scrapped into unit target, else why not.</summary>
    Public Function CanScrap(ByVal unr As Integer, ByVal target As Integer) As String
        If Not game.HandyFunctionsObj.CheckIsBattlegroup(unr) Then Return "Only a battlegroup can be scrapped."
        If game.Data.UnitObj(unr).IsHQ Then Return "An HQ cannot be scrapped."
        If game.Data.UnitObj(unr).TransportCounter > -1 Then Return "Detach the units it transports first."
        If target < 0 Or Not HexUnits(unr).Contains(target) Then Return "Select the unit of the hex that takes its troops."
        Return ""
    End Function

    ''' <summary>Gives all subformations of battlegroup unr to target and removes unr; returns target's new index.</summary>
    Public Function Scrap(ByVal unr As Integer, ByVal target As Integer) As Integer
        Dim u As UnitClass = game.Data.UnitObj(unr)
        For i As Integer = u.SFCount To 0 Step -1
            Dim sf As Integer = u.SFList(i)
            TakeSF(unr, sf)
            AddSF(target, sf)
        Next
        game.Data.RemoveUnit(unr)
        If target > unr Then target -= 1
        Return target
    End Function

    Public Sub dostuff()
        NewBackGroundAndClearAll(W, H, -1)
        ClearMouse()
        transferId = 0 : formId = 0 : scrapId = 0 : closeId = 0
        Dim unr As Integer = Unit()
        Dim whyT As String = "No unit selected."
        Dim whyF As String = whyT
        Dim whyS As String = whyT
        Using g As Graphics = Graphics.FromImage(OwnBitmap)
            DrawMod.DrawBlock(g, 0, 0, W, H, 25, 25, 25, 245)
            DrawMod.DrawRectangle(g, 0, 0, W, H, 160, 150, 120, 255, 2)
            DrawMod.DrawTextColouredBradatroCenter(g, "BATTLEGROUP, SCRAP OR TRANSFER", game.BradatroFont3, W \ 2, 12, Color.White)
            If unr > -1 Then
                Dim u As UnitClass = game.Data.UnitObj(unr)
                DrawMod.DrawTextColouredBradatroCenter(g, u.Name & If(game.HandyFunctionsObj.CheckIsBattlegroup(unr), " (battlegroup)", ""), game.BradatroFont5, W \ 2, 38, Color.LightGray)
                DrawMod.DrawTextColouredBradatro(g, "SUBFORMATIONS", game.BradatroFont8b, 20, 64, Color.White)
                DrawMod.DrawTextColouredBradatro(g, "UNITS IN HEX", game.BradatroFont8b, 310, 64, Color.White)
                Dim y As Integer = 86
                For i As Integer = 0 To u.SFCount
                    Dim sf As Integer = u.SFList(i)
                    Dim s As String = game.Data.SFObj(sf).Qty.ToString & "x " & game.Data.SFTypeObj(game.Data.SFObj(sf).Type).Name
                    DrawRow(g, 20, y, 270, s, sf = SelSF)
                    AddMouse(New Rectangle(20, y, 270, RowH), "", "Click to select this subformation", 1000 + sf)
                    y += RowH
                    If y > H - 90 Then Exit For
                Next
                y = 86
                For Each o As Integer In HexUnits(unr)
                    DrawRow(g, 310, y, 270, game.Data.UnitObj(o).Name, o = SelTarget)
                    AddMouse(New Rectangle(310, y, 270, RowH), "", "Click to select this unit", 1000000 + o)
                    y += RowH
                    If y > H - 90 Then Exit For
                Next
                whyT = CanTransfer(unr, SelSF, SelTarget)
                whyF = CanForm(unr, SelSF)
                whyS = CanScrap(unr, SelTarget)
            End If
        End Using
        BackBitmap = CType(OwnBitmap.Clone(), Bitmap)
        transferId = AddButton("TRANSFER", "Move the selected subformation to the selected unit", whyT, 20)
        formId = AddButton("FORM BG", "Form a battlegroup of the selected subformation", whyF, 140)
        scrapId = AddButton("SCRAP", "Scrap this battlegroup: its troops go to the selected unit", whyS, 260)
        closeId = AddSubPart(New TextButtonPartClass("CLOSE", 100, "Close", OwnBitmap, W - 120, H - 45, False, False, 30, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0), W - 120, H - 45, 100, 30, 1)
    End Sub

    ' An enabled button (its id) when why is "", else a greyed one with why as tooltip (0).
    Private Function AddButton(ByVal caption As String, ByVal tip As String, ByVal why As String, ByVal x As Integer) As Integer
        If why = "" Then
            Return AddSubPart(New TextButtonPartClass(caption, 110, tip, OwnBitmap, x, H - 45, False, False, 30, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0), x, H - 45, 110, 30, 1)
        End If
        AddSubPart(New TextButtonPartClass(caption, 110, why, OwnBitmap, x, H - 45, True, False, 30, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0), x, H - 45, 110, 30, 0)
        Return 0
    End Function

    Private Sub DrawRow(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal s As String, ByVal selected As Boolean)
        If selected Then DrawMod.DrawBlock(g, x, y, w, RowH - 2, 90, 80, 50, 255) Else DrawMod.DrawBlock(g, x, y, w, RowH - 2, 45, 45, 45, 255)
        DrawMod.DrawTextColouredBradatro(g, Left(s, 36), game.BradatroFont5, x + 4, y + 2, Color.White)
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim ret As New WindowReturnClass
        ret.NoMouseClickBelow = True
        Dim unr As Integer = Unit()
        For i As Integer = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                Dim id As Integer = SubPartID(i)
                If id = closeId Then
                    ret.AddCommand(6, 0)
                    ret.SetFlag(True)
                    Return ret
                ElseIf transferId > 0 And id = transferId Then
                    If CanTransfer(unr, SelSF, SelTarget) = "" Then Transfer(unr, SelSF, SelTarget)
                    SelSF = -1
                ElseIf formId > 0 And id = formId Then
                    If CanForm(unr, SelSF) = "" Then FormBattlegroup(unr, SelSF)
                    SelSF = -1
                ElseIf scrapId > 0 And id = scrapId Then
                    If CanScrap(unr, SelTarget) = "" Then
                        game.EditObj.UnitSelected = Scrap(unr, SelTarget)
                        ' Unit indexes above the removed one moved down by one.
                        If game.EditObj.OrderUnit = unr Then game.EditObj.OrderUnit = -1 Else If game.EditObj.OrderUnit > unr Then game.EditObj.OrderUnit -= 1
                        If game.EditObj.OldUnit = unr Then game.EditObj.OldUnit = -1 Else If game.EditObj.OldUnit > unr Then game.EditObj.OldUnit -= 1
                    End If
                    SelSF = -1
                    SelTarget = -1
                Else
                    Return ret
                End If
                dostuff()
                ret.AddCommand(4, ScreenClass.MapWindowID)
                ret.SetFlag(True)
                Return ret
            End If
        Next
        For i As Integer = 0 To MouseCounter
            If MouseRect(i).Contains(x, y) And MouseData(i) >= 1000 Then
                If MouseData(i) >= 1000000 Then
                    SelTarget = MouseData(i) - 1000000
                Else
                    SelSF = MouseData(i) - 1000
                End If
                dostuff()
                ret.SetFlag(True)
                Return ret
            End If
        Next
        Return ret
    End Function
End Class
