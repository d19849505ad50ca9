''' <summary>
''' The card rules (PlayCardPreEvent, PlayCard) and the end of a turn (EndTurn): the turn passes to
''' the next regime, AI regimes play through DC2AIClass, and a new round renews the per-round figures.
''' </summary>
Partial Public Class ProcessingClass
    ''' <summary>Action points every subformation has at the start of a round.</summary>
    Public Const RoundApPoints As Integer = 100

    ''' <summary>
    ''' Runs the pre-event of the card in hand slot `slot` of regime regnr: it marks the card's target
    ''' hexes (AreaCode in the card's AreaSlot on map 0) or units (TempUnitSelectable), and sets
    ''' EditObj.Dc4_Card_Select_Feedback when there is none.
    ''' </summary>
    Public Sub PlayCardPreEvent(ByVal regnr As Integer, ByVal slot As Integer)
        If regnr < 0 Or regnr > game.Data.RegimeCounter Then Return
        If slot < 0 Or slot > game.Data.RegimeObj(regnr).ActionCardCounter Then Return
        RunPreEvent(regnr, game.Data.RegimeObj(regnr).ActionCard(slot))
    End Sub

    ''' <summary>The pre-event of card cardId (an action card id, as EditObj.DoCardSlot holds it after a battle) for the regime on turn.</summary>
    Public Sub PlayCardPreEvent(ByVal cardId As Integer)
        RunPreEvent(game.Data.Turn, cardId)
    End Sub

    Private Sub RunPreEvent(ByVal regnr As Integer, ByVal cardId As Integer)
        If cardId < 0 Or cardId > game.Data.ActionCardCounter Then Return
        Dim card As ActionCardClass = game.Data.ActionCardObj(cardId)
        If card.PreExecuteEvent < 0 Then Return
        game.EventRelatedObj.RunEvent(card.PreExecuteEvent, regnr, cardId, -1, -1, -1)
    End Sub

    ''' <summary>
    ''' Plays the card in hand slot `slot` of regime regnr: the regime pays its PPCost (and the HisVar
    ''' cost from the selected unit's historical), the card leaves the hand (the later slots move up),
    ''' and its event runs on the chosen hex (EditObj.AreaX/AreaY, for a card with an AreaSlot) or the
    ''' chosen unit (EditObj.UnitSelected, for a UnitSelect card; one its pre-event marked). The
    ''' event's messages are added to the regime's (the callers compare MessCounter), its popup text
    ''' goes to EditObj.UDSpopupText.
    ''' The stand-in treats both values of the third argument the same.
    ''' </summary>
    Public Sub PlayCard(ByVal regnr As Integer, ByVal slot As Integer, Optional ByVal flag As Boolean = False)
        If regnr < 0 Or regnr > game.Data.RegimeCounter Then Return
        Dim reg As RegimeClass = game.Data.RegimeObj(regnr)
        If slot < 0 Or slot > reg.ActionCardCounter Then Return
        Dim cardId As Integer = reg.ActionCard(slot)
        For i As Integer = slot To reg.ActionCardCounter - 1
            reg.ActionCard(i) = reg.ActionCard(i + 1)
        Next
        reg.ActionCardCounter -= 1
        ReDim Preserve reg.ActionCard(Math.Max(reg.ActionCardCounter, 0))
        Dim hist As Integer = -1
        If game.EditObj.UnitSelected > -1 And game.EditObj.UnitSelected <= game.Data.UnitCounter Then hist = game.Data.UnitObj(game.EditObj.UnitSelected).Historical
        ExecuteCard(regnr, cardId, hist)
    End Sub

    ''' <summary>
    ''' Plays card cardId (an action card id, as EditObj.DoCardSlot holds it after a battle or a unit's
    ''' hand card popup) directly for the regime on turn: the caller has taken it from its hand
    ''' already. Paid (the HisVar cost from the selected unit's historical) and run as PlayCard(regnr, slot).
    ''' </summary>
    Public Sub PlayCard(ByVal cardId As Integer)
        If cardId < 0 Or cardId > game.Data.ActionCardCounter Then Return
        Dim hist As Integer = -1
        If game.EditObj.UnitSelected > -1 And game.EditObj.UnitSelected <= game.Data.UnitCounter Then hist = game.Data.UnitObj(game.EditObj.UnitSelected).Historical
        ExecuteCard(game.Data.Turn, cardId, hist)
    End Sub

    ''' <summary>Pays the card's costs, runs its event on the chosen target and clears the target marks.</summary>
    Private Sub ExecuteCard(ByVal regnr As Integer, ByVal cardId As Integer, ByVal hist As Integer)
        Dim card As ActionCardClass = game.Data.ActionCardObj(cardId)
        game.Data.RegimeObj(regnr).ResPts -= card.PPCost
        If card.HisVarCostType > -1 And hist > -1 Then
            Dim h As HistoricalUnitClass = game.Data.HistoricalUnitObj(hist)
            For i As Integer = 0 To h.HisVarCount
                If h.HisVarType(i) = card.HisVarCostType Then
                    h.HisVarValue(i) = Math.Max(0, h.HisVarValue(i) - card.HisVarCostQty)
                    Exit For
                End If
            Next
        End If

        Dim x As Integer = -1
        Dim y As Integer = -1
        Dim unr As Integer = -1
        If card.AreaSlot > -1 Then
            x = game.EditObj.AreaX
            y = game.EditObj.AreaY
        End If
        If card.UnitSelect Then
            unr = game.EditObj.UnitSelected
            If unr > -1 AndAlso unr <= game.Data.UnitCounter AndAlso (card.PreExecuteEvent < 0 OrElse game.Data.UnitObj(unr).TempUnitSelectable) Then
                x = game.Data.UnitObj(unr).X
                y = game.Data.UnitObj(unr).Y
            Else
                unr = -1
            End If
        End If

        game.EditObj.UDSpopupText = ""
        game.EventRelatedObj.RunEvent(card.ExecuteEvent, regnr, -1, unr, x, y)

        If card.AreaSlot > -1 Then
            Dim m As MapClass = game.Data.MapObj(0)
            For hx As Integer = 0 To m.MapWidth
                For hy As Integer = 0 To m.MapHeight
                    m.HexObj(hx, hy).AreaCode(card.AreaSlot) = 0
                Next
            Next
        End If
        If card.UnitSelect Then
            For u As Integer = 0 To game.Data.UnitCounter
                game.Data.UnitObj(u).TempUnitSelectable = False
            Next
        End If
    End Sub

    ''' <summary>
    ''' The end of a turn (after ResourceWindowClass2.DoEndTurnStuff, on the EndTurnStuff step): the
    ''' turn passes to the next regime; after the last regime a new round starts (NewRound). A regime
    ''' played by the AI plays its turn through DC2AIClass (game.AIRunning on meanwhile, NewAIObj
    ''' LastRegime set) and its AfterTurn events run; the turn goes on until a human regime has it.
    ''' With no human regime, it stops after one full round.
    ''' </summary>
    Public Sub EndTurn()
        Dim d As DataClass = game.Data
        If d.RegimeCounter < 0 Then Return
        If IsNothing(game.NewAIObj) Then game.NewAIObj = New NewAIClass(game)
        For n As Integer = 0 To d.RegimeCounter
            d.Turn += 1
            If d.Turn > d.RegimeCounter Then
                d.Turn = 0
                NewRound()
            End If
            If Not d.RegimeObj(d.Turn).AI Then Exit For
            game.AIRunning = True
            game.NewAIObj.LastRegime = d.Turn
            Dim ai As New DC2AIClass(game)
            ai.RunTurn(d.Turn)
            game.EventRelatedObj.DoCheckEvents(EventsEnum.AfterTurn)
            game.AIRunning = False
        Next
    End Sub

    ''' <summary>
    ''' A new round: Data.Round + 1; every subformation back to full action points, units not yet
    ''' moved or attacked, the hexes' battle stacks emptied, and each location's structural points
    ''' at the round's start noted (startTurnStructuralPts).
    ''' </summary>
    Public Sub NewRound()
        Dim d As DataClass = game.Data
        d.Round += 1
        For i As Integer = 0 To d.SFCounter
            d.SFObj(i).Ap = RoundApPoints
        Next
        For u As Integer = 0 To d.UnitCounter
            d.UnitObj(u).DidMove = False
            d.UnitObj(u).DidAttack = False
        Next
        For m As Integer = 0 To d.MapCounter
            For x As Integer = 0 To d.MapObj(m).MapWidth
                For y As Integer = 0 To d.MapObj(m).MapHeight
                    Dim h As HexClass = d.MapObj(m).HexObj(x, y)
                    Array.Clear(h.BattleStack, 0, h.BattleStack.Length)
                    Array.Clear(h.BattleStackArt, 0, h.BattleStackArt.Length)
                    Array.Clear(h.BattleStackAir, 0, h.BattleStackAir.Length)
                Next
            Next
        Next
        For i As Integer = 0 To d.LocCounter
            d.LocObj(i).startTurnStructuralPts = d.LocObj(i).StructuralPts
        Next
    End Sub
End Class
