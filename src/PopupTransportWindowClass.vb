''' <summary>
''' Popup 26: attach units of the same hex to the selected unit (the carrier) for transport, and
''' detach them. A carried unit leaves the hex's UnitList and gets X = Y = -1, OnBoard = attachedTo
''' = the carrier; the carrier lists it in TransportList (TransportCounter = last index). Capacity:
''' the carrier's land carry capacity (Qty x CarryCap of its land subformations) minus its own land
''' weight and the land weight of the units it already carries must hold the new unit's land weight.
''' </summary>
Public Class PopupTransportWindowClass
    Inherits PopupWindowClass

    Const W As Integer = 560
    Const H As Integer = 440
    Const RowH As Integer = 22

    ' The row clicked: a unit of the hex to attach, or a carried unit to detach (-1 = none).
    Public SelAttach As Integer = -1
    Public SelDetach As Integer = -1
    Dim attachId, detachId As Integer

    Public Sub New(ByRef tGame As GameClass, ByRef tLowerWindow As WindowClass, ByRef tLowerRect As Rectangle)
        MyBase.New(tGame, W, H, tLowerWindow, tLowerRect)
        dostuff()
    End Sub

    ''' <summary>Land (theater 0) weight of the unit's subformations; with cap True their land carry capacity.</summary>
    Public Function LandFigure(ByVal unr As Integer, ByVal cap As Boolean) As Integer
        Dim total As Integer = 0
        For i As Integer = 0 To game.Data.UnitObj(unr).SFCount
            Dim sf As Integer = game.Data.UnitObj(unr).SFList(i)
            Dim t As SFTypeClass = game.Data.SFTypeObj(game.Data.SFObj(sf).Type)
            If t.Theater = 0 Then
                If cap Then
                    total += game.Data.SFObj(sf).Qty * t.CarryCap
                Else
                    total += game.Data.SFObj(sf).Qty * t.Weight
                End If
            End If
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
    Public Function Candidates(ByVal car As Integer, ByRef CandidateCounter As Integer) As Integer()
        Dim Candidate As Integer() = New Integer() {}
        CandidateCounter = -1
        Dim u As UnitClass = game.Data.UnitObj(car)
        If u.X < 0 Or u.Y < 0 Then Return Candidate
        Dim hx As HexClass = game.Data.MapObj(Math.Max(0, u.Map)).HexObj(u.X, u.Y)
        For i As Integer = 0 To hx.UnitCounter
            Dim o As Integer = hx.UnitList(i)
            If o <> car Then
                If game.Data.UnitObj(o).Regime = u.Regime Then
                    If Not (game.Data.UnitObj(o).TransportCounter > -1 Or game.Data.UnitObj(o).attachedTo > -1) Then
                        CandidateCounter += 1
                        ReDim Preserve Candidate(CandidateCounter)
                        Candidate(CandidateCounter) = o
                    End If
                End If
            End If
        Next
        Return Candidate
    End Function

    ' True when unit o is one of Candidates(car).
    Private Function IsCandidate(ByVal car As Integer, ByVal o As Integer) As Boolean
        Dim CandidateCounter As Integer
        Dim Candidate As Integer() = Candidates(car, CandidateCounter)
        For i As Integer = 0 To CandidateCounter
            If Candidate(i) = o Then Return True
        Next
        Return False
    End Function

    ''' <summary>"" when unit o may be attached to the carrier, else why not.</summary>
    Public Function CanAttach(ByVal car As Integer, ByVal o As Integer) As String
        If Not game.HandyFunctionsObj.CanTransport(car) Then Return "Unit is not capable of Transporting other Units."
        If Not IsCandidate(car, o) Then Return "Unit cannot be attached."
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
        AddToList(c.TransportList, c.TransportCounter, o)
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
        RemoveFromList(c.TransportList, c.TransportCounter, o)
        u.OnBoard = -1
        u.attachedTo = -1
        u.Map = c.Map
        u.X = c.X
        u.Y = c.Y
        game.Data.MapObj(Math.Max(0, u.Map)).HexObj(u.X, u.Y).AddUnitList(o)
    End Sub

    Public Overrides Sub dostuff()
        ClearPopup()
        attachId = 0 : detachId = 0 : closeId = 0
        Dim car As Integer = SelectedUnit()
        Dim why As String = "Select a unit to attach."
        Using g As Graphics = Graphics.FromImage(OwnBitmap)
            DrawFrame(g, "TRANSPORT")
            If car > -1 Then
                Dim cap As Integer = LandFigure(car, True) - LandFigure(car, False)
                DrawMod.DrawTextColouredBradatroCenter(g, game.Data.UnitObj(car).Name & " - carry capacity " & Math.Max(0, cap).ToString & ", left " & Math.Max(0, FreeCapacity(car)).ToString, game.BradatroFont5, W \ 2, 38, Color.LightGray)
                DrawMod.DrawTextColouredBradatro(g, "UNITS IN HEX (weight)", game.BradatroFont8b, 20, 64, Color.White)
                DrawMod.DrawTextColouredBradatro(g, "ATTACHED (weight)", game.BradatroFont8b, 290, 64, Color.White)
                Dim y As Integer = 86
                Dim CandidateCounter As Integer
                Dim Candidate As Integer() = Candidates(car, CandidateCounter)
                For i As Integer = 0 To CandidateCounter
                    Dim o As Integer = Candidate(i)
                    DrawListRow(g, 20, y, 250, RowH, Left(game.Data.UnitObj(o).Name & " (" & LandFigure(o, False).ToString & ")", 34), o = SelAttach)
                    AddMouse(New Rectangle(20, y, 250, RowH), "", "Click to select this unit for attaching", 1000 + o)
                    y += RowH
                    If y > H - 90 Then Exit For
                Next
                y = 86
                For i As Integer = 0 To game.Data.UnitObj(car).TransportCounter
                    Dim o As Integer = game.Data.UnitObj(car).TransportList(i)
                    DrawListRow(g, 290, y, 250, RowH, Left(game.Data.UnitObj(o).Name & " (" & LandFigure(o, False).ToString & ")", 34), o = SelDetach)
                    AddMouse(New Rectangle(290, y, 250, RowH), "", "Click to select this unit for detaching", 100000 + o)
                    y += RowH
                    If y > H - 90 Then Exit For
                Next
                If SelAttach > -1 Then why = CanAttach(car, SelAttach)
            End If
        End Using
        BackBitmap = CType(OwnBitmap.Clone(), Bitmap)
        ' why is "" only when a unit to attach is selected and may be attached.
        attachId = AddTextButton("ATTACH", 120, "Attach the selected unit for transport", 20, why)
        Dim whyDetach As String
        If car > -1 And SelDetach > -1 Then
            whyDetach = ""
        Else
            whyDetach = "Select an attached unit to detach."
        End If
        detachId = AddTextButton("DETACH", 120, "Detach the selected unit", 290, whyDetach)
        closeId = AddTextButton("CLOSE", 100, "Close", W - 120)
    End Sub

    Protected Overrides Function PartClicked(ByVal id As Integer, ByVal x As Integer, ByVal y As Integer, ByVal b As Integer, ByVal ret As WindowReturnClass) As WindowReturnClass
        Dim car As Integer = SelectedUnit()
        If attachId > 0 And id = attachId Then
            If CanAttach(car, SelAttach) = "" Then Attach(car, SelAttach)
            SelAttach = -1
            Return RedrawReturn(ret, True)
        End If
        If detachId > 0 And id = detachId Then
            Detach(car, SelDetach)
            SelDetach = -1
            Return RedrawReturn(ret, True)
        End If
        Return ret
    End Function

    Protected Overrides Function RowClicked(ByVal row As Integer, ByVal ret As WindowReturnClass) As WindowReturnClass
        If row >= 100000 Then
            SelDetach = row - 100000
        Else
            SelAttach = row - 1000
        End If
        Return RedrawReturn(ret, False)
    End Function
End Class
