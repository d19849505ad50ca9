''' <summary>
''' Popup 26: attach units of the same hex to the selected unit (the carrier) for transport, and
''' detach them. A carried unit leaves the hex's UnitList and gets X = Y = -1, OnBoard = attachedTo
''' = the carrier; the carrier lists it in TransportList (TransportCounter = last index). Capacity:
''' the carrier's land carry capacity (Qty x CarryCap of its land subformations) minus its own land
''' weight and the land weight of the units it already carries must hold the new unit's land weight.
''' </summary>
Public Class PopupTransportWindowClass
    Inherits WindowClass

    Const W As Integer = 560
    Const H As Integer = 440
    Const RowH As Integer = 22

    ' The row clicked: a unit of the hex to attach, or a carried unit to detach (-1 = none).
    Public SelAttach As Integer = -1
    Public SelDetach As Integer = -1
    Dim attachId, detachId, closeId As Integer

    Public Sub New(ByRef tGame As GameClass, ByRef tLowerWindow As WindowClass, ByRef tLowerRect As Rectangle)
        MyBase.New(tGame, W, H, 8, -1, False, 0, True, "", False, Nothing, Math.Max(0, (tGame.ScreenWidth - W) \ 2), Math.Max(0, (tGame.ScreenHeight - H) \ 2), True)
        LowerWindow = tLowerWindow
        LowerRect = tLowerRect
        dostuff()
    End Sub

    Public Overrides Sub DoRefresh()
        dostuff()
    End Sub

    Public Function Carrier() As Integer
        Dim unr As Integer = game.EditObj.UnitSelected
        If unr < 0 Or unr > game.Data.UnitCounter Then Return -1
        Return unr
    End Function

    ''' <summary>Land (theater 0) weight of the unit's subformations; with cap True their land carry capacity.</summary>
    Public Function LandFigure(ByVal unr As Integer, ByVal cap As Boolean) As Integer
        Dim total As Integer = 0
        For i As Integer = 0 To game.Data.UnitObj(unr).SFCount
            Dim sf As Integer = game.Data.UnitObj(unr).SFList(i)
            Dim t As SFTypeClass = game.Data.SFTypeObj(game.Data.SFObj(sf).Type)
            If t.Theater = 0 Then total += game.Data.SFObj(sf).Qty * If(cap, t.CarryCap, t.Weight)
        Next
        Return total
    End Function

    ''' <summary>Carry capacity the carrier has left: capacity - own weight - weight of the units it carries.</summary>
    Public Function FreeCapacity(ByVal car As Integer) As Integer
        Dim free As Integer = LandFigure(car, True) - LandFigure(car, False)
        For i As Integer = 0 To game.Data.UnitObj(car).TransportCounter
            free -= LandFigure(game.Data.UnitObj(car).TransportList(i), False)
        Next
        Return free
    End Function

    ''' <summary>The units of the carrier's hex that could be attached to it (own, not carrying, not the carrier).</summary>
    Public Function Candidates(ByVal car As Integer) As List(Of Integer)
        Dim l As New List(Of Integer)
        Dim u As UnitClass = game.Data.UnitObj(car)
        If u.X < 0 Or u.Y < 0 Then Return l
        Dim hx As HexClass = game.Data.MapObj(Math.Max(0, u.Map)).HexObj(u.X, u.Y)
        For i As Integer = 0 To hx.UnitCounter
            Dim o As Integer = hx.UnitList(i)
            If o = car Then Continue For
            If game.Data.UnitObj(o).Regime <> u.Regime Then Continue For
            If game.Data.UnitObj(o).TransportCounter > -1 Or game.Data.UnitObj(o).attachedTo > -1 Then Continue For
            l.Add(o)
        Next
        Return l
    End Function

    ''' <summary>"" when unit o may be attached to the carrier, else why not.</summary>
    Public Function CanAttach(ByVal car As Integer, ByVal o As Integer) As String
        If Not game.HandyFunctionsObj.CanTransport(car) Then Return "Unit is not capable of Transporting other Units."
        If Not Candidates(car).Contains(o) Then Return "Unit cannot be attached."
        Dim wgt As Integer = LandFigure(o, False)
        Dim free As Integer = FreeCapacity(car)
        If wgt > free Then Return "Weight " & wgt.ToString & " is more than the " & Math.Max(0, free).ToString & " carry capacity left."
        Return ""
    End Function

    ''' <summary>Attaches unit o to the carrier (see the class summary).</summary>
    Public Sub Attach(ByVal car As Integer, ByVal o As Integer)
        Dim c As UnitClass = game.Data.UnitObj(car)
        Dim u As UnitClass = game.Data.UnitObj(o)
        game.Data.MapObj(Math.Max(0, u.Map)).HexObj(u.X, u.Y).RemoveUnitList(o)
        c.TransportCounter += 1
        ReDim Preserve c.TransportList(c.TransportCounter)
        c.TransportList(c.TransportCounter) = o
        u.OnBoard = car
        u.attachedTo = car
        u.Map = c.Map
        u.X = -1
        u.Y = -1
    End Sub

    ''' <summary>Detaches carried unit o: it is put in the carrier's hex again.</summary>
    Public Sub Detach(ByVal car As Integer, ByVal o As Integer)
        Dim c As UnitClass = game.Data.UnitObj(car)
        Dim u As UnitClass = game.Data.UnitObj(o)
        Dim n As Integer = -1
        For i As Integer = 0 To c.TransportCounter
            If c.TransportList(i) <> o Then
                n += 1
                c.TransportList(n) = c.TransportList(i)
            End If
        Next
        c.TransportCounter = n
        If n = -1 Then c.TransportList = New Integer() {} Else ReDim Preserve c.TransportList(n)
        u.OnBoard = -1
        u.attachedTo = -1
        u.Map = c.Map
        u.X = c.X
        u.Y = c.Y
        game.Data.MapObj(Math.Max(0, u.Map)).HexObj(u.X, u.Y).AddUnitList(o)
    End Sub

    Public Sub dostuff()
        NewBackGroundAndClearAll(W, H, -1)
        ClearMouse()
        attachId = 0 : detachId = 0 : closeId = 0
        Dim car As Integer = Carrier()
        Dim why As String = "Select a unit to attach."
        Using g As Graphics = Graphics.FromImage(OwnBitmap)
            DrawMod.DrawBlock(g, 0, 0, W, H, 25, 25, 25, 245)
            DrawMod.DrawRectangle(g, 0, 0, W, H, 160, 150, 120, 255, 2)
            DrawMod.DrawTextColouredBradatroCenter(g, "TRANSPORT", game.BradatroFont3, W \ 2, 12, Color.White)
            If car > -1 Then
                Dim cap As Integer = LandFigure(car, True) - LandFigure(car, False)
                DrawMod.DrawTextColouredBradatroCenter(g, game.Data.UnitObj(car).Name & " - carry capacity " & Math.Max(0, cap).ToString & ", left " & Math.Max(0, FreeCapacity(car)).ToString, game.BradatroFont5, W \ 2, 38, Color.LightGray)
                DrawMod.DrawTextColouredBradatro(g, "UNITS IN HEX (weight)", game.BradatroFont8b, 20, 64, Color.White)
                DrawMod.DrawTextColouredBradatro(g, "ATTACHED (weight)", game.BradatroFont8b, 290, 64, Color.White)
                Dim y As Integer = 86
                For Each o As Integer In Candidates(car)
                    DrawRow(g, 20, y, 250, game.Data.UnitObj(o).Name & " (" & LandFigure(o, False).ToString & ")", o = SelAttach)
                    AddMouse(New Rectangle(20, y, 250, RowH), "", "Click to select this unit for attaching", 1000 + o)
                    y += RowH
                    If y > H - 90 Then Exit For
                Next
                y = 86
                For i As Integer = 0 To game.Data.UnitObj(car).TransportCounter
                    Dim o As Integer = game.Data.UnitObj(car).TransportList(i)
                    DrawRow(g, 290, y, 250, game.Data.UnitObj(o).Name & " (" & LandFigure(o, False).ToString & ")", o = SelDetach)
                    AddMouse(New Rectangle(290, y, 250, RowH), "", "Click to select this unit for detaching", 100000 + o)
                    y += RowH
                    If y > H - 90 Then Exit For
                Next
                If SelAttach > -1 Then why = CanAttach(car, SelAttach)
            End If
        End Using
        BackBitmap = CType(OwnBitmap.Clone(), Bitmap)
        If car > -1 And SelAttach > -1 And why = "" Then
            attachId = AddSubPart(New TextButtonPartClass("ATTACH", 120, "Attach the selected unit for transport", OwnBitmap, 20, H - 45, False, False, 30, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0), 20, H - 45, 120, 30, 1)
        Else
            AddSubPart(New TextButtonPartClass("ATTACH", 120, why, OwnBitmap, 20, H - 45, True, False, 30, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0), 20, H - 45, 120, 30, 0)
        End If
        If car > -1 And SelDetach > -1 Then
            detachId = AddSubPart(New TextButtonPartClass("DETACH", 120, "Detach the selected unit", OwnBitmap, 290, H - 45, False, False, 30, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0), 290, H - 45, 120, 30, 1)
        Else
            AddSubPart(New TextButtonPartClass("DETACH", 120, "Select an attached unit to detach.", OwnBitmap, 290, H - 45, True, False, 30, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0), 290, H - 45, 120, 30, 0)
        End If
        closeId = AddSubPart(New TextButtonPartClass("CLOSE", 100, "Close", OwnBitmap, W - 120, H - 45, False, False, 30, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0), W - 120, H - 45, 100, 30, 1)
    End Sub

    Private Sub DrawRow(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal s As String, ByVal selected As Boolean)
        If selected Then DrawMod.DrawBlock(g, x, y, w, RowH - 2, 90, 80, 50, 255) Else DrawMod.DrawBlock(g, x, y, w, RowH - 2, 45, 45, 45, 255)
        DrawMod.DrawTextColouredBradatro(g, Left(s, 34), game.BradatroFont5, x + 4, y + 2, Color.White)
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim ret As New WindowReturnClass
        ret.NoMouseClickBelow = True
        Dim car As Integer = Carrier()
        For i As Integer = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                If SubPartID(i) = closeId Then
                    ret.AddCommand(6, 0)
                    ret.SetFlag(True)
                    Return ret
                End If
                If attachId > 0 And SubPartID(i) = attachId Then
                    If CanAttach(car, SelAttach) = "" Then Attach(car, SelAttach)
                    SelAttach = -1
                    dostuff()
                    ret.AddCommand(4, ScreenClass.MapWindowID)
                    ret.SetFlag(True)
                    Return ret
                End If
                If detachId > 0 And SubPartID(i) = detachId Then
                    Detach(car, SelDetach)
                    SelDetach = -1
                    dostuff()
                    ret.AddCommand(4, ScreenClass.MapWindowID)
                    ret.SetFlag(True)
                    Return ret
                End If
            End If
        Next
        For i As Integer = 0 To MouseCounter
            If MouseRect(i).Contains(x, y) And MouseData(i) >= 1000 Then
                If MouseData(i) >= 100000 Then
                    SelDetach = MouseData(i) - 100000
                Else
                    SelAttach = MouseData(i) - 1000
                End If
                dostuff()
                ret.SetFlag(True)
                Return ret
            End If
        Next
        Return ret
    End Function
End Class
