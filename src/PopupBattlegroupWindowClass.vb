''' <summary>
''' Popup 27: the battlegroup actions on EditObj.UnitSelected and the other own units of its hex.
''' TRANSFER moves the chosen subformation of the unit to the chosen unit of the hex (the unit keeps
''' at least one). FORM BG makes a new unit, a short-term battlegroup, of the chosen subformation: a
''' new historical with BattleGroup = the unit's historical (or 0) and no TOE, under the unit's HQ
''' (or the unit itself when it is an HQ). SCRAP dissolves a battlegroup (CheckIsBattlegroup): all
''' its subformations go to the chosen unit and the battlegroup is removed (Data.RemoveUnit).
''' </summary>
Public Class PopupBattlegroupWindowClass
    Inherits PopupWindowClass

    Const W As Integer = 600
    Const H As Integer = 460
    Const RowH As Integer = 22

    ' The subformation (SFObj index) and the unit of the hex chosen (-1 = none).
    Public SelSF As Integer = -1
    Public SelTarget As Integer = -1
    Dim transferId, formId, scrapId As Integer

    ''' <summary>
    ''' The constructor draws the popup at once through dostuff, so the lists and buttons exist as
    ''' soon as it opens.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, ByRef tLowerWindow As WindowClass, ByRef tLowerRect As Rectangle)
        MyBase.New(tGame, W, H, tLowerWindow, tLowerRect)
        dostuff()
    End Sub

    ''' <summary>The other units of the unit's hex that can give or take subformations: same regime, not templates.</summary>
    Public Function HexUnits(ByVal unr As Integer, ByRef HexUnitCounter As Integer) As Integer()
        ' Lists here keep a counter that holds the last used index, so -1 means an empty list;
        ' callers loop 0 To HexUnitCounter.
        Dim HexUnit As Integer() = New Integer() {}
        HexUnitCounter = -1
        Dim u As UnitClass = game.Data.UnitObj(unr)
        ' A unit whose Map is -1 is looked up on map 0.
        Dim hx As HexClass = game.Data.MapObj(Math.Max(0, u.Map)).HexObj(u.X, u.Y)
        For i As Integer = 0 To hx.UnitCounter
            Dim o As Integer = hx.UnitList(i)
            ' Only units with PreDef = -1 qualify, and the unit itself is skipped, so a hex
            ' holding only unr gives an empty list.
            If o <> unr AndAlso game.Data.UnitObj(o).Regime = u.Regime AndAlso game.Data.UnitObj(o).PreDef = -1 Then
                HexUnitCounter += 1
                ' The array grows by one slot for each match, which keeps its length equal to
                ' HexUnitCounter + 1.
                ReDim Preserve HexUnit(HexUnitCounter)
                HexUnit(HexUnitCounter) = o
            End If
        Next
        Return HexUnit
    End Function

    ' True when unit o is one of HexUnits(unr).
    Private Function IsHexUnit(ByVal unr As Integer, ByVal o As Integer) As Boolean
        Dim HexUnitCounter As Integer
        ' The hex list is rebuilt on every call, so the check follows any unit added or removed
        ' since the popup was drawn.
        Dim HexUnit As Integer() = HexUnits(unr, HexUnitCounter)
        For i As Integer = 0 To HexUnitCounter
            If HexUnit(i) = o Then Return True
        Next
        Return False
    End Function

    Private Function HasSF(ByVal unr As Integer, ByVal sf As Integer) As Boolean
        ' SFCount is the last index of SFList, so a unit with one subformation has SFCount = 0.
        For i As Integer = 0 To game.Data.UnitObj(unr).SFCount
            If game.Data.UnitObj(unr).SFList(i) = sf Then Return True
        Next
        Return False
    End Function

    Private Sub AddSF(ByVal unr As Integer, ByVal sf As Integer)
        Dim u As UnitClass = game.Data.UnitObj(unr)
        AddToList(u.SFList, u.SFCount, sf)
    End Sub

    Private Sub TakeSF(ByVal unr As Integer, ByVal sf As Integer)
        Dim u As UnitClass = game.Data.UnitObj(unr)
        RemoveFromList(u.SFList, u.SFCount, sf)
    End Sub

    ''' <summary>"" when subformation sf of unit unr can go to unit target, else why not.</summary>
    Public Function CanTransfer(ByVal unr As Integer, ByVal sf As Integer, ByVal target As Integer) As String
        ' Checks run in order and the first failure is returned, so the button shows one reason at
        ' a time.
        If sf < 0 Or Not HasSF(unr, sf) Then Return "Select a subformation of the unit."
        If target < 0 Or Not IsHexUnit(unr, target) Then Return "Select a unit of the hex to transfer to."
        ' Because SFCount is a last index, SFCount < 1 means one subformation or none; two
        ' (SFCount = 1) are needed so one stays after the move.
        If game.Data.UnitObj(unr).SFCount < 1 Then Return "The unit must keep at least one subformation."
        Return ""
    End Function

    Public Sub Transfer(ByVal unr As Integer, ByVal sf As Integer, ByVal target As Integer)
        ' No checks are made here; PartClicked runs CanTransfer first.
        TakeSF(unr, sf)
        AddSF(target, sf)
    End Sub

    ''' <summary>"" when a battlegroup can be formed of subformation sf of unit unr, else why not.</summary>
    Public Function CanForm(ByVal unr As Integer, ByVal sf As Integer) As String
        If sf < 0 Or Not HasSF(unr, sf) Then Return "Select a subformation of the unit."
        ' Same keep-one rule as CanTransfer: with SFCount = 0 the only subformation would leave
        ' the unit.
        If game.Data.UnitObj(unr).SFCount < 1 Then Return "The unit must keep at least one subformation."
        Return ""
    End Function

    ''' <summary>Forms the new battlegroup unit of subformation sf; returns its unit index.</summary>
    Public Function FormBattlegroup(ByVal unr As Integer, ByVal sf As Integer) As Integer
        Dim src As UnitClass = game.Data.UnitObj(unr)
        Dim d As DataClass = game.Data

        d.HistoricalUnitCounter += 1
        ' The new historical slot is added first and filled at the end, so the numbering loop
        ' below stops one short and skips this still-empty slot.
        ReDim Preserve d.HistoricalUnitObj(d.HistoricalUnitCounter)
        Dim hu As New HistoricalUnitClass
        Dim bgNr As Integer = 1
        For h As Integer = 0 To d.HistoricalUnitCounter - 1
            ' Counts earlier historicals built this way (BattleGroup set, one sub part,
            ' SubParts(0) = -1); with two such historicals the new one is named Battlegroup 3.
            If d.HistoricalUnitObj(h).BattleGroup > -1 And d.HistoricalUnitObj(h).SubPartCounter = 0 AndAlso d.HistoricalUnitObj(h).SubParts(0) = -1 Then bgNr += 1
        Next
        hu.Name = "Battlegroup " & bgNr.ToString
        ' A unit without a historical (-1) gives BattleGroup 0.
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
        ' When the source is an HQ the new unit reports to it; otherwise it shares the source's
        ' HQ.
        If src.IsHQ Then
            u.HQ = unr
        Else
            u.HQ = src.HQ
        End If
        ' The new unit points at the historical added above, whose index is HistoricalUnitCounter.
        u.Historical = d.HistoricalUnitCounter
        u.HistoricalSubPart = 0
        u.moveMode = src.moveMode
        u.Red = src.Red : u.Green = src.Green : u.Blue = src.Blue
        u.SODefendPercent = src.SODefendPercent
        u.SOSupReqPercent = src.SOSupReqPercent
        u.SOReplacementPercent = src.SOReplacementPercent
        u.SOInterceptFire = src.SOInterceptFire
        u.SOInterceptRdnStop = src.SOInterceptRdnStop
        ' The unit must be stored before AddSF, since AddSF reads
        ' game.Data.UnitObj(d.UnitCounter).
        d.UnitObj(d.UnitCounter) = u
        TakeSF(unr, sf)
        AddSF(d.UnitCounter, sf)
        ' Adding the unit to its hex list makes it show in HexUnits and the "UNITS IN HEX" column.
        d.MapObj(Math.Max(0, u.Map)).HexObj(u.X, u.Y).AddUnitList(d.UnitCounter)
        Return d.UnitCounter
    End Function

    ''' <summary>"" when battlegroup unr can be scrapped into unit target, else why not.</summary>
    Public Function CanScrap(ByVal unr As Integer, ByVal target As Integer) As String
        ' Checks run in this order, so a non-battlegroup always gets the first reason even when no
        ' target is chosen.
        If Not game.HandyFunctionsObj.CheckIsBattlegroup(unr) Then Return "Only a battlegroup can be scrapped."
        If game.Data.UnitObj(unr).IsHQ Then Return "An HQ cannot be scrapped."
        If game.Data.UnitObj(unr).TransportCounter > -1 Then Return "Detach the units it transports first."
        If target < 0 Or Not IsHexUnit(unr, target) Then Return "Select the unit of the hex that takes its troops."
        Return ""
    End Function

    ''' <summary>Gives all subformations of battlegroup unr to target and removes unr; returns target's new index.</summary>
    Public Function Scrap(ByVal unr As Integer, ByVal target As Integer) As Integer
        Dim u As UnitClass = game.Data.UnitObj(unr)
        ' TakeSF shrinks SFList, so the loop walks from the last index down and each read index is
        ' still valid when it is reached.
        For i As Integer = u.SFCount To 0 Step -1
            Dim sf As Integer = u.SFList(i)
            TakeSF(unr, sf)
            AddSF(target, sf)
        Next
        game.Data.RemoveUnit(unr)
        ' RemoveUnit shifts higher unit indexes down by one: with unr 5 and target 8 the target
        ' becomes 7, while target 3 stays 3.
        If target > unr Then target -= 1
        Return target
    End Function

    Public Overrides Sub dostuff()
        ClearPopup()
        ' Ids are reset to 0 before the buttons are re-added, and PartClicked only matches ids
        ' above 0.
        transferId = 0 : formId = 0 : scrapId = 0 : closeId = 0
        Dim unr As Integer = SelectedUnit(True)
        ' When no unit is selected, all three buttons get this reason.
        Dim whyT As String = "No unit selected."
        Dim whyF As String = whyT
        Dim whyS As String = whyT
        Using g As Graphics = Graphics.FromImage(OwnBitmap)
            DrawFrame(g, "BATTLEGROUP, SCRAP OR TRANSFER")
            If unr > -1 Then
                Dim u As UnitClass = game.Data.UnitObj(unr)
                Dim bgText As String
                If game.HandyFunctionsObj.CheckIsBattlegroup(unr) Then
                    bgText = " (battlegroup)"
                Else
                    bgText = ""
                End If
                DrawMod.DrawTextColouredBradatroCenter(g, u.Name & bgText, game.BradatroFont5, W \ 2, 38, Color.LightGray)
                DrawMod.DrawTextColouredBradatro(g, "SUBFORMATIONS", game.BradatroFont8b, 20, 64, Color.White)
                DrawMod.DrawTextColouredBradatro(g, "UNITS IN HEX", game.BradatroFont8b, 310, 64, Color.White)
                Dim y As Integer = 86
                For i As Integer = 0 To u.SFCount
                    Dim sf As Integer = u.SFList(i)
                    Dim s As String = game.Data.SFObj(sf).Qty.ToString & "x " & game.Data.SFTypeObj(game.Data.SFObj(sf).Type).Name
                    DrawListRow(g, 20, y, 270, RowH, Left(s, 36), sf = SelSF)
                    ' Subformation rows report 1000 + sf (sf 42 gives 1042); RowClicked tells them
                    ' from unit rows by the 1000000 threshold.
                    AddMouse(New Rectangle(20, y, 270, RowH), "", "Click to select this subformation", 1000 + sf)
                    y += RowH
                    ' Rows stop once y passes H - 90 = 370, so the lists never reach the button
                    ' area.
                    If y > H - 90 Then Exit For
                Next
                y = 86
                Dim HexUnitCounter As Integer
                Dim HexUnit As Integer() = HexUnits(unr, HexUnitCounter)
                For i As Integer = 0 To HexUnitCounter
                    Dim o As Integer = HexUnit(i)
                    DrawListRow(g, 310, y, 270, RowH, Left(game.Data.UnitObj(o).Name, 36), o = SelTarget)
                    ' Unit rows report 1000000 + o, so unit 7 gives 1000007 and RowClicked sets
                    ' SelTarget = 7.
                    AddMouse(New Rectangle(310, y, 270, RowH), "", "Click to select this unit", 1000000 + o)
                    y += RowH
                    If y > H - 90 Then Exit For
                Next
                ' Each reason is given to its button below; an empty string leaves that action
                ' available.
                whyT = CanTransfer(unr, SelSF, SelTarget)
                whyF = CanForm(unr, SelSF)
                whyS = CanScrap(unr, SelTarget)
            End If
        End Using
        ' The drawn frame and lists are copied to BackBitmap before the buttons are added.
        BackBitmap = CType(OwnBitmap.Clone(), Bitmap)
        transferId = AddTextButton("TRANSFER", 110, "Move the selected subformation to the selected unit", 20, whyT)
        formId = AddTextButton("FORM BG", 110, "Form a battlegroup of the selected subformation", 140, whyF)
        scrapId = AddTextButton("SCRAP", 110, "Scrap this battlegroup: its troops go to the selected unit", 260, whyS)
        closeId = AddTextButton("CLOSE", 100, "Close", W - 120)
    End Sub

    Protected Overrides Function PartClicked(ByVal id As Integer, ByVal x As Integer, ByVal y As Integer, ByVal b As Integer, ByVal ret As WindowReturnClass) As WindowReturnClass
        Dim unr As Integer = SelectedUnit(True)
        ' The Can* check is repeated at click time because the selection may have changed since
        ' the last redraw.
        If transferId > 0 And id = transferId Then
            If CanTransfer(unr, SelSF, SelTarget) = "" Then Transfer(unr, SelSF, SelTarget)
            ' The moved subformation no longer belongs to the unit, so the selection is cleared.
            SelSF = -1
        ElseIf formId > 0 And id = formId Then
            If CanForm(unr, SelSF) = "" Then FormBattlegroup(unr, SelSF)
            SelSF = -1
        ElseIf scrapId > 0 And id = scrapId Then
            If CanScrap(unr, SelTarget) = "" Then
                ' The selected unit becomes the target under its index after removal, since unr
                ' itself no longer exists.
                game.EditObj.UnitSelected = Scrap(unr, SelTarget)
                ' Unit indexes above the removed one moved down by one.
                If game.EditObj.OrderUnit = unr Then game.EditObj.OrderUnit = -1 Else If game.EditObj.OrderUnit > unr Then game.EditObj.OrderUnit -= 1
                If game.EditObj.OldUnit = unr Then game.EditObj.OldUnit = -1 Else If game.EditObj.OldUnit > unr Then game.EditObj.OldUnit -= 1
            End If
            ' Both selections are cleared because unit indexes may have shifted and the old
            ' subformation now belongs to another unit.
            SelSF = -1
            SelTarget = -1
        Else
            ' Other ids pass through unchanged, so the base class can handle them, such as CLOSE.
            Return ret
        End If
        Return RedrawReturn(ret, True)
    End Function

    Protected Overrides Function RowClicked(ByVal row As Integer, ByVal ret As WindowReturnClass) As WindowReturnClass
        ' Values from 1000000 up are unit rows; lower ones are subformation rows offset by 1000.
        If row >= 1000000 Then
            SelTarget = row - 1000000
        Else
            SelSF = row - 1000
        End If
        Return RedrawReturn(ret, False)
    End Function
End Class
