''' <summary>
''' A plain stand-in for the scenario event engine, which is not in the source. It runs the events of
''' the scenario data (Data.EventObj) in their plainest form: an event posts its message lines to the
''' playing regime's messages, sets the popup and bottom-panel texts and keys its callers read, adds
''' its PP change, and, run as a card's pre-event, marks the card's targets (hexes in the card's
''' area slot or selectable units). It also keeps the kills that combat records (CheckRegimeKills).
''' </summary>
Public Class EventRelatedClass
    Public game As GameClass
    ' The keys ("KEY=value|KEY2=value") of the event run last, read by CheckUDSKey.
    Public LastKeys As String = ""

    Public Sub New(ByVal tGame As GameClass)
        game = tGame
    End Sub

    ''' <summary>Index in Data.EventObj of the event with that Id, -1 when there is none.</summary>
    Public Function FindEvent(ByVal id As Integer) As Integer
        If id < 0 Then Return -1
        For i As Integer = 0 To game.Data.EventCounter
            If game.Data.EventObj(i).Id = id Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Runs event id for the regime on turn, on the hex EditObj.AreaX/AreaY and the unit unr (the
    ''' 4th argument). The other arguments are the real engine's and are not used by this stand-in.
    ''' </summary>
    Public Sub DoCheckSpecificEvent(ByVal id As Integer, ByVal v1 As Integer, ByVal v2 As Integer, ByVal unr As Integer, ByVal v4 As Integer, ByVal v5 As Integer, ByVal v6 As Integer, ByVal v7 As Integer, ByVal v8 As Integer, ByVal flag As Boolean)
        RunEvent(id, game.Data.Turn, -1, unr, game.EditObj.AreaX, game.EditObj.AreaY)
    End Sub

    ''' <summary>Runs the events whose Trigger is tType (and whose Regime is the one on turn, or -1).</summary>
    Public Sub DoCheckEvents(ByVal tType As EventsEnum)
        For i As Integer = 0 To game.Data.EventCounter
            Dim ev As EventClass = game.Data.EventObj(i)
            If ev.Trigger = tType AndAlso (ev.Regime = -1 OrElse ev.Regime = game.Data.Turn) Then
                RunEvent(ev.Id, game.Data.Turn, -1, -1, -1, -1)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs event id for regime regnr. cardId > -1: the event runs for that action card, and an event
    ''' with a TargetMode marks the card's targets (see MarkTargets). x, y: the target hex, unr: the
    ''' target unit (-1 = none); they replace %X, %Y and %UNIT in the message lines.
    ''' </summary>
    Public Sub RunEvent(ByVal id As Integer, ByVal regnr As Integer, ByVal cardId As Integer, ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer)
        LastKeys = ""
        Dim e As Integer = FindEvent(id)
        If e = -1 Then Return
        Dim ev As EventClass = game.Data.EventObj(e)
        LastKeys = ev.Keys
        If Len(ev.PopupText) > 0 Then game.EditObj.UDSpopupText = ev.PopupText
        game.EditObj.UDSbottomText = ev.BottomText
        If regnr < 0 Or regnr > game.Data.RegimeCounter Then Return

        If cardId > -1 AndAlso ev.TargetMode > 0 Then MarkTargets(ev, regnr, cardId)

        Dim unitName As String = ""
        If unr > -1 And unr <= game.Data.UnitCounter Then unitName = game.Data.UnitObj(unr).Name
        Dim reg As RegimeClass = game.Data.RegimeObj(regnr)
        For i As Integer = 0 To ev.MessCounter
            Dim s As String = ev.MessText(i)
            s = s.Replace("%X", x.ToString).Replace("%Y", y.ToString).Replace("%UNIT", unitName)
            reg.MessCounter += 1
            ReDim Preserve reg.MessString(reg.MessCounter)
            ReDim Preserve reg.MesHideFromTab(reg.MessCounter)
            reg.MessString(reg.MessCounter) = s
            reg.MesHideFromTab(reg.MessCounter) = False
        Next
        reg.ResPts += ev.PPChange
    End Sub

    ''' <summary>
    ''' A card's targets: TargetMode 1 the hexes of map 0 owned by the regime, 2 those owned by a
    ''' hostile regime (both get the card's AreaValue in its AreaSlot; the slot is cleared first),
    ''' 3 the regime's units on the map, 4 hostile units on the map (TempUnitSelectable; cleared
    ''' first). With no target the event's Feedback becomes the card's select feedback.
    ''' </summary>
    Private Sub MarkTargets(ByVal ev As EventClass, ByVal regnr As Integer, ByVal cardId As Integer)
        Dim card As ActionCardClass = game.Data.ActionCardObj(cardId)
        Dim count As Integer = 0
        Dim mode As Integer = ev.TargetMode
        If mode = 1 Or mode = 2 Then
            If card.AreaSlot < 0 Then Return
            Dim m As MapClass = game.Data.MapObj(0)
            For hx As Integer = 0 To m.MapWidth
                For hy As Integer = 0 To m.MapHeight
                    Dim h As HexClass = m.HexObj(hx, hy)
                    h.AreaCode(card.AreaSlot) = 0
                    Dim hit As Boolean
                    If mode = 1 Then
                        hit = h.Regime = regnr
                    Else
                        hit = h.Regime > -1 AndAlso game.HandyFunctionsObj.IsHostileNotSelf(regnr, h.Regime)
                    End If
                    If hit Then
                        h.AreaCode(card.AreaSlot) = card.AreaValue
                        count += 1
                    End If
                Next
            Next
        ElseIf mode = 3 Or mode = 4 Then
            For u As Integer = 0 To game.Data.UnitCounter
                Dim un As UnitClass = game.Data.UnitObj(u)
                un.TempUnitSelectable = False
                If un.X > -1 And un.PreDef = -1 Then
                    If (mode = 3 And un.Regime = regnr) OrElse (mode = 4 AndAlso game.HandyFunctionsObj.IsHostileNotSelf(regnr, un.Regime)) Then
                        un.TempUnitSelectable = True
                        count += 1
                    End If
                End If
            Next
        End If
        If count = 0 AndAlso Len(ev.Feedback) > 0 Then
            game.EditObj.Dc4_Card_Select_Feedback = ev.Feedback
            game.EditObj.dc4_card_select_feedback_short = Left(ev.Feedback, 12)
            game.EditObj.dc4_card_select_feedback_Color = Color.FromArgb(255, 200, 40, 40)
        End If
    End Sub

    ''' <summary>
    ''' The value of key in the keys of the event run last ("KEY=value|..."), or defaultValue when the
    ''' key is not there. The last two arguments are the real engine's and are not used here.
    ''' </summary>
    Public Function CheckUDSKey(ByVal key As String, ByVal defaultValue As String, ByVal v1 As Integer, ByVal v2 As Integer) As String
        If Len(LastKeys) > 0 Then
            For Each part As String In LastKeys.Split("|"c)
                Dim eq As Integer = part.IndexOf("="c)
                If eq > 0 AndAlso String.Equals(part.Substring(0, eq).Trim(), key, StringComparison.OrdinalIgnoreCase) Then
                    Return part.Substring(eq + 1).Trim()
                End If
            Next
        End If
        Return defaultValue
    End Function

    ''' <summary>Combat records that killerRegime killed qty troops of SF type sfType.</summary>
    Public Sub AddRegimeKill(ByVal killerRegime As Integer, ByVal sfType As Integer, ByVal qty As Integer)
        If killerRegime < 0 Or killerRegime > game.Data.RegimeCounter Or sfType < 0 Then Return
        Dim reg As RegimeClass = game.Data.RegimeObj(killerRegime)
        If sfType > reg.KillCounter Then
            reg.KillCounter = sfType
            ReDim Preserve reg.KillQty(sfType)
        End If
        reg.KillQty(sfType) += qty
    End Sub

    ''' <summary>
    ''' The troops regime regnr has killed (as combat recorded them): of SF type sfType, or of all
    ''' types when sfType is -1. Mode 1 counts troops; the third argument and the other modes are
    ''' the real engine's and are not used here.
    ''' </summary>
    Public Function CheckRegimeKills(ByVal regnr As Integer, ByVal sfType As Integer, ByVal v2 As Integer, ByVal mode As Integer) As Integer
        If regnr < 0 Or regnr > game.Data.RegimeCounter Then Return 0
        Dim reg As RegimeClass = game.Data.RegimeObj(regnr)
        Dim total As Integer = 0
        For t As Integer = 0 To reg.KillCounter
            If sfType = -1 Or sfType = t Then total += reg.KillQty(t)
        Next
        Return total
    End Function
End Class
