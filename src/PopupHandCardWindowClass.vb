''' <summary>
''' Popup 2: the action card EditObj.HandCard from the hand of the historical of
''' EditObj.UnitSelected, drawn with CustomBitmapObj.DrawActionCardBradatro2, with PLAY and CLOSE.
''' PLAY (own unit, the regime has the card's PP, the historical has its HisVar cost) takes the card
''' from the historical's hand and plays it the way the battle window plays EditObj.DoCardSlot: a
''' card that targets a hex or a unit runs its pre-event and opens popup 1 or 3 (DoCardSlot = the
''' card, HandCard stays the card), any other card is played at once through
''' ProcessingObj.PlayCard(card); new messages then open popup 0.
''' </summary>
Public Class PopupHandCardWindowClass
    Inherits PopupWindowClass

    Const W As Integer = 480
    Const H As Integer = 380

    Dim playId As Integer

    Public Sub New(ByRef tGame As GameClass, ByRef tLowerWindow As WindowClass, ByRef tLowerRect As Rectangle)
        MyBase.New(tGame, W, H, tLowerWindow, tLowerRect)
        dostuff()
    End Sub

    ''' <summary>The historical whose hand holds the card: that of the selected unit (-1 = none).</summary>
    Public Function CardHistorical() As Integer
        Dim unr As Integer = SelectedUnit()
        If unr = -1 Then Return -1
        Return game.Data.UnitObj(unr).Historical
    End Function

    ''' <summary>The card's slot in the historical's hand, -1 when it is not there.</summary>
    Public Function CardSlot() As Integer
        Dim hist As Integer = CardHistorical()
        If hist < 0 Or hist > game.Data.HistoricalUnitCounter Then Return -1
        For i As Integer = 0 To game.Data.HistoricalUnitObj(hist).HandCardCounter
            If game.Data.HistoricalUnitObj(hist).HandCard(i) = game.EditObj.HandCard Then Return i
        Next
        Return -1
    End Function

    ''' <summary>"" when the card can be played now, else why not.</summary>
    Public Function WhyNotPlayable() As String
        Dim card As Integer = game.EditObj.HandCard
        If card < 0 Or card > game.Data.ActionCardCounter Then Return "No card."
        If CardSlot() = -1 Then Return "The card is not in the hand of this unit's commander."
        If game.Data.UnitObj(game.EditObj.UnitSelected).Regime <> game.Data.Turn Then Return "Not a friendly unit."
        Dim c As ActionCardClass = game.Data.ActionCardObj(card)
        Dim why As String = ""
        If c.PPCost > 0 And game.Data.RegimeObj(game.Data.Turn).ResPts < c.PPCost Then
            why = "You dont have the " & c.PPCost.ToString & " PP this card costs."
        End If
        If c.HisVarCostType > -1 Then
            If game.Data.HistoricalUnitObj(CardHistorical()).GiveHisVarValue(c.HisVarCostType) < c.HisVarCostQty Then
                If why <> "" Then why &= vbNewLine
                why &= "The commander does not have the " & c.HisVarCostQty.ToString & " points of his trait this card costs."
            End If
        End If
        Return why
    End Function

    Public Overrides Sub dostuff()
        ClearPopup()
        Dim card As Integer = game.EditObj.HandCard
        Dim why As String = WhyNotPlayable()
        Using g As Graphics = Graphics.FromImage(OwnBitmap)
            DrawFrame(g, "ACTION CARD")
            If card > -1 And card <= game.Data.ActionCardCounter Then
                Dim bmp As Bitmap = game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.Turn, card, -1, 1, False, 0)
                DrawMod.DrawSimple(g, bmp, 20, 45)
                bmp.Dispose()
                Dim c As ActionCardClass = game.Data.ActionCardObj(card)
                Dim s As String = c.Title & vbNewLine & vbNewLine & "Cost: " & c.PPCost.ToString & " PP" & vbNewLine & "You have: " & game.Data.RegimeObj(game.Data.Turn).ResPts.ToString & " PP"
                If why <> "" Then s &= vbNewLine & vbNewLine & why
                DrawMod.DrawTextColouredConsoleMultiline(g, s, game.BradatroFont5, 230, 50, Color.LightGray, W - 250, 260)
            Else
                DrawMod.DrawTextColouredBradatro(g, "No card.", game.BradatroFont5, 20, 60, Color.LightGray)
            End If
        End Using
        BackBitmap = CType(OwnBitmap.Clone(), Bitmap)
        playId = AddTextButton("PLAY", 120, "Click to play this action card", W \ 2 - 130, why)
        closeId = AddTextButton("CLOSE", 120, "Close", W \ 2 + 10)
    End Sub

    ''' <summary>Takes the card from the historical's hand and plays it (see the class summary).</summary>
    Public Function PlayHandCard() As WindowReturnClass
        Dim ret As New WindowReturnClass
        Dim card As Integer = game.EditObj.HandCard
        Dim hist As Integer = CardHistorical()
        Dim slot As Integer = CardSlot()
        Dim hu As HistoricalUnitClass = game.Data.HistoricalUnitObj(hist)
        For i As Integer = slot To hu.HandCardCounter - 1
            hu.HandCard(i) = hu.HandCard(i + 1)
        Next
        hu.HandCardCounter -= 1

        game.EditObj.DoCardSlot = card
        If game.Data.ActionCardObj(card).AreaSlot > -1 Then
            game.ProcessingObj.PlayCardPreEvent(card)
            game.EditObj.AreaX = -1
            game.EditObj.AreaY = -1
            game.EditObj.AreaMap = -1
            game.EditObj.AreaSlot = game.Data.ActionCardObj(card).AreaSlot
            game.EditObj.AreaValue = game.Data.ActionCardObj(card).AreaValue
            game.EditObj.PopupValue = 1
            ret.AddCommand(5, 14)
            ret.SetFlag(True)
            Return ret
        ElseIf game.Data.ActionCardObj(card).UnitSelect Then
            game.ProcessingObj.PlayCardPreEvent(card)
            game.EditObj.PopupValue = 3
            ret.AddCommand(5, 14)
            ret.SetFlag(True)
            Return ret
        End If

        Dim oldMess As Integer = game.Data.RegimeObj(game.Data.Turn).MessCounter
        game.ProcessingObj.PlayCard(card)
        game.EditObj.DoCardSlot = -1
        If game.Data.RegimeObj(game.Data.Turn).MessCounter > oldMess Then
            game.EditObj.PopupValue = 0
            game.EditObj.FromMessage = oldMess + 1
            ret.AddCommand(5, 14)
        Else
            ret.AddCommand(6, 0)
        End If
        ret.SetFlag(True)
        Return ret
    End Function

    Protected Overrides Function PartClicked(ByVal id As Integer, ByVal x As Integer, ByVal y As Integer, ByVal b As Integer, ByVal ret As WindowReturnClass) As WindowReturnClass
        ' playId is 0 while PLAY is greyed.
        If playId > 0 And id = playId Then Return PlayHandCard()
        Return ret
    End Function
End Class
