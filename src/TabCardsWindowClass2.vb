' Shows the current regime's action cards as a tab with an optional category sidebar, a card list
' and a close-up panel, and lets the player play the selected card. Calculations runs each card's
' pre-execute event once to cache, per hand slot, a target count and feedback texts, and it
' restores the shared temp matrices afterwards. dostuff redraws the whole bitmap and rebuilds
' every mouse region and button from detailnr, hovernr and currentCat, reading those caches, so
' Calculations has to run before it. The mouse handlers only change those fields and call dostuff
' again. Playing a card may open a target popup whose callback is PopUpRefresh, which recomputes
' the caches before redrawing.
Imports System.Drawing.Drawing2D

Public Class TabCardsWindowClass2
    Inherits WindowClass

    ''' <summary>
    ''' Sub-part ids of the enabled and the disabled PLAY CARD button. 0 means no button exists, and
    ''' dostuff removes any existing one before it draws again.
    ''' </summary>
    Private Info1Id As Integer
    Private info2id As Integer
    Private ShowString As String
    Private ShowTime As System.DateTime
    ''' <summary>
    ''' Tab size in pixels, copied from the rectangle given to New and used for all layout below.
    ''' </summary>
    Private w As Integer
    Private h As Integer
    ''' <summary>
    ''' Hand slot index (a position in RegimeObj.ActionCard, not a card id) of the card shown in the
    ''' close-up panel with a PLAY button. -1 means none is selected.
    ''' </summary>
    Private detailnr As Integer
    ''' <summary>
    ''' Hand slot under the mouse. Its card fills the close-up panel only while detailnr is -1.
    ''' </summary>
    Private hovernr As Integer
    Private CurrentView As Integer
    ''' <summary>
    ''' Copies of the game's selection and corner position, taken at every redraw in dostuff.
    ''' </summary>
    Private tSelectX, tSelectY, tSelectMap As Integer
    Private tCornerX, tCornerY As Integer

    ''' <summary>
    ''' Category whose cards are listed. Any value below 1 lists all cards, and the sidebar replaces
    ''' such a value with the first category that has cards.
    ''' </summary>
    Private currentCat As Integer
    ''' <summary>
    ''' Card id (not slot) remembered when PLAY is clicked, so DoRefresh can check whether slot
    ''' detailnr still holds that same card after the play.
    ''' </summary>
    Private lastActualCard As Integer
    ''' <summary>
    ''' While False, the hovered card is not highlighted in the list. DoRefresh sets it False when
    ''' it drops a stale selection, and a category click sets it True again.
    ''' </summary>
    Private allowAutoCardSelect As Boolean
    ''' <summary>
    ''' Values are -1 when no target check applies, 0 when the check found no target, and a positive
    ''' count otherwise. All four arrays are indexed by hand slot, so a hand is assumed to have at
    ''' most 4000 slots.
    ''' </summary>
    Dim cardTargetNumber(3999) As Integer 'precalculated number of possible targets for each card
    Dim cardFeedback(3999) As String 'precalculated main feedback text for each card
    Dim cardFeedbackShort(3999) As String '   "                   mini feedback text for each card

    ''' <summary>
    ''' Banner colour for the short feedback. An alpha of 0 hides the banner even when short text
    ''' exists.
    ''' </summary>
    Dim cardFeedbackColor(3999) As Color


    ''' <summary>
    ''' Calculations runs before the first dostuff because the drawing reads the cached target
    ''' counts and feedback. currentCat and allowAutoCardSelect are assigned only after that first
    ''' draw, so that draw sees their defaults (0 and False), and the category is chosen again on
    ''' the next redraw.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, ByRef tLowerWindow As WindowClass, ByRef tLowerRect As Rectangle, trect As Rectangle) 'Inheriting from window class
        MyBase.New(tGame, trect.Width, trect.Height, 8, -1, False, 0, True, "")

        w = trect.Width
        h = trect.Height

        ' -1 marks "nothing selected" for detail, hover and the remembered card.
        detailnr = -1
        lastActualCard = -1
        hovernr = -1


        LowerWindow = tLowerWindow
        LowerRect = tLowerRect
        Calculations()
        dostuff()
        currentCat = -1
        allowAutoCardSelect = True
    End Sub


    ''' <summary>
    ''' For every hand slot, resets the caches and then, for cards with a pre-execute event, runs
    ''' that event and counts possible targets. Area-slot cards count map hexes, and unit-select
    ''' cards count flagged units. The shared temp matrices are cloned first and written back at the
    ''' end, so running many pre-events here leaves them as they were before the call.
    ''' </summary>
    Sub Calculations()
        ' The temp arrays are created on demand, because the Clone calls below need an element 0
        ' to exist.
        If IsNothing(game.EditObj.TempValue(0)) = True Then
            game.HandyFunctionsObj.RedimTempValue(9999)
        End If
        If IsNothing(game.EditObj.TempValueSpecial(0)) = True Then
            game.HandyFunctionsObj.RedimTempValueSpecial(0)
        End If
        If IsNothing(game.EditObj.TempValueSpecial2(0)) = True Then
            game.HandyFunctionsObj.RedimTempValueSpecial2(0)
        End If

        If IsNothing(game.EditObj.TempValue2(0)) = True Then
            game.HandyFunctionsObj.RedimTempValue2(9999)
        End If
        If IsNothing(game.EditObj.TempCameFrom(0)) = True Then
            game.HandyFunctionsObj.RedimTempCameFrom()
        End If
        If IsNothing(game.EditObj.TempAttack(0)) = True Then
            game.HandyFunctionsObj.RedimTempAttack(True)
        End If
        ' Snapshots that are written back once the loop ends.
        Dim ts As MapMatrix2 = game.EditObj.TempValue(0).Clone
        Dim tsc2 As MapMatrix2Coordinate = game.EditObj.TempCameFrom(0).Clone
        Dim ts2 As MapMatrix2 = game.EditObj.TempValueSpecial(0).Clone
        Dim ts3 As MapMatrix2 = game.EditObj.TempValueSpecial2(0).Clone
        Dim ts4 As MapMatrix2 = game.EditObj.TempValue2(0).Clone
        Dim ts5 As MapMatrix2Plus6 = game.EditObj.TempAttack(0).Clone

        game.EditObj.Dc4_temp_cardtab_cache = False

        ' ActionCardCounter is the last valid slot index, so the loop includes it. A counter of 5
        ' covers six slots.
        For i = 0 To game.Data.RegimeObj(game.Data.Turn).ActionCardCounter

            cardTargetNumber(i) = 0
            cardFeedbackColor(i) = Color.FromArgb(0, 0, 0, 0)
            cardFeedback(i) = ""
            cardFeedbackShort(i) = ""
            ' A card without a pre-execute event falls to the Else branch and gets -1, which means
            ' no target check, so the list shows no "NO TARGET" banner for it.
            If game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(i)).PreExecuteEvent > -1 Then 'if the card has a pre-execute event
                Dim t2 As Integer = game.Data.RegimeObj(game.Data.Turn).ActionCard(i)
                Dim tstage As Integer = 0 'stage 0 means no targets for the card
                Dim ttargetcount As Integer = 0
                ' These shared feedback values are cleared before each event, so one card's
                ' feedback cannot carry over to the next card.
                game.EditObj.Dc4_Card_Select_Feedback = "" ' this is a variable thats set inside eval action card prex events - it contains a mess feedback version of why the card cant be played.
                game.EditObj.dc4_card_select_feedback_Color = Color.FromArgb(0, 0, 0, 0)
                game.EditObj.dc4_card_select_feedback_short = ""

                ' Area-selected card: after its pre-event has run, every hex of map 0 whose area
                ' code in the card's slot is above 0 counts as a target. With 12 such hexes,
                ' cardTargetNumber becomes 12.
                If game.Data.ActionCardObj(t2).AreaSlot > -1 Then 'do it by map hex select
                    game.ProcessingObj.PlayCardPreEvent(game.Data.Turn, i)
                    cardFeedback(i) = game.EditObj.Dc4_Card_Select_Feedback
                    cardFeedbackShort(i) = game.EditObj.dc4_card_select_feedback_short
                    cardFeedbackColor(i) = game.EditObj.dc4_card_select_feedback_Color
                    ' Both bounds are inclusive, matching the way MapWidth and MapHeight are used
                    ' as upper indexes.
                    For ix = 0 To game.Data.MapObj(0).MapWidth
                        For iy = 0 To game.Data.MapObj(0).MapHeight

                            If game.Data.MapObj(0).HexObj(ix, iy).AreaCode(game.Data.ActionCardObj(t2).AreaSlot) > 0 Then

                                ttargetcount += 1

                            End If


                        Next
                    Next
                    tstage = 1 'area stage


                ElseIf game.Data.ActionCardObj(t2).UnitSelect = True Then 'do it by units (nuke)


                    game.ProcessingObj.PlayCardPreEvent(game.Data.Turn, i)
                    cardFeedback(i) = game.EditObj.Dc4_Card_Select_Feedback
                    cardFeedbackShort(i) = game.EditObj.dc4_card_select_feedback_short
                    cardFeedbackColor(i) = game.EditObj.dc4_card_select_feedback_Color
                    For ix2 = 0 To game.Data.UnitCounter

                        If game.Data.UnitObj(ix2).TempUnitSelectable = True Then
                            ttargetcount += 1
                        End If

                    Next
                    tstage = 1 'unit stage
                End If

                ' tstage stays 0 when the card is neither area-selected nor unit-selected. Such a
                ' card never runs its pre-event here and gets -1.
                If tstage > 0 Then ' get a target number
                    cardTargetNumber(i) = ttargetcount
                Else
                    cardTargetNumber(i) = -1
                End If

            Else

                cardTargetNumber(i) = -1

            End If

        Next

        game.EditObj.Dc4_temp_cardtab_cache = False

        ' Puts the snapshots back, undoing whatever the pre-events above wrote into the temp
        ' matrices.
        game.EditObj.TempValue(0) = ts
        game.EditObj.TempCameFrom(0) = tsc2
        game.EditObj.TempValueSpecial(0) = ts2
        game.EditObj.TempValueSpecial2(0) = ts3
        game.EditObj.TempValue2(0) = ts4
        game.EditObj.TempAttack(0) = ts5
    End Sub

    ''' <summary>
    ''' Compares the card id, not only the slot, because after a play the hand can change and a
    ''' different card can sit in the same slot. Clearing the selection in that case also sets
    ''' allowAutoCardSelect to False, so the card now under the mouse is not highlighted at once.
    ''' </summary>
    Public Overrides Sub DoRefresh()
        ' Unlike most tabs,  DoRefresh may be called with a selected destination due to the way the cardtab initiates from world selection 
        'need to unset the hex selection since the window class sets control hex selection to whatever the select is on an exe card (and cardtab auto exits)
        If detailnr > -1 And lastActualCard <> -1 Then ' if youre returning from the exe  (A refresh) but there is a detailed selection set in the cardtab 
            'test that the selected card is the card from the exe instead of another card... for when it gets shuffled up for the next card or something
            If detailnr > game.Data.RegimeObj(game.Data.Turn).ActionCardCounter Then 'ensrue valid before evaluating actioncard()
                ' The bound is checked first so that ActionCard(detailnr) below is never read past
                ' the current hand.
                detailnr = -1
                allowAutoCardSelect = False
            ElseIf game.Data.RegimeObj(game.Data.Turn).ActionCard(detailnr) <> lastActualCard Then

                detailnr = -1
                allowAutoCardSelect = False
            End If
            ' Cleared so the check runs only once per play.
            lastActualCard = -1
        End If
        dostuff()
    End Sub

    ''' <summary>
    ''' Rebuilds the tab from nothing. It removes the old buttons, clears all mouse regions, draws
    ''' the background, the sidebar, the card list and the close-up panel, and adds fresh regions
    ''' for each. The mouse handlers rely on this full rebuild after every state change.
    ''' </summary>
    Sub dostuff()
        If Info1Id > 0 Then
            RemoveSubPart(Info1Id)
            Info1Id = 0
        End If

        If info2id > 0 Then
            RemoveSubPart(info2id)
            info2id = 0
        End If

        tSelectX = game.SelectX
        tSelectY = game.SelectY
        tCornerX = game.CornerX
        tCornerY = game.CornerY

        ' Cleared so that a later PLAY click passes the "AreaX = -1" check in HandleMouseClick.
        game.EditObj.AreaX = -1
        game.EditObj.AreaY = -1

        ClearMouse()
        NewBackGroundAndClearAll(w, h, -1)

        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        Dim back As Rectangle
        back = DrawMod.DrawBackTab(g, w, h, "CARDS", 5)

        ' Region data 999 is the close command handled in HandleMouseClick.
        AddMouse(back, "CLOSE TAB", "Click here to close this tab. [ESC/F6]", 999, -1)
        ' Copy of the bare background, which DrawFrame uses at the end when it frames the close-up
        ' panel.
        BackBitmap = CType(OwnBitmap.Clone, Bitmap)

        Dim t As SimpleList
        t = New SimpleList
        ' Per-category card counts for the sidebar labels. Only cards with category above 0 and
        ' below 99 and with quickButton below 2 are counted, which is the same quickButton filter
        ' the list uses.
        Dim cat(5) As Integer
        For i = 0 To game.Data.RegimeObj(game.Data.Turn).ActionCardCounter
            Dim t2 As Integer = game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(i)).ColorScheme * 1000
            t2 += game.Data.RegimeObj(game.Data.Turn).ActionCard(i)

            If game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(i)).Category > 0 Then
                If game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(i)).quickButton < 2 Then
                    If game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(i)).Category < 99 Then
                        cat(game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(i)).Category) += 1
                    End If
                End If
            End If
        Next

        'draw category sidebar
        If game.Data.RuleVar(905) > 0 Then
            g.SmoothingMode = SmoothingMode.None
            DrawMod.drawLineDot(g, 135, 0, 135, 340, Color.White, 1)
            DrawMod.drawLineDot(g, 15, 20, 135, 20, Color.White, 1)


            For i = 1 To CInt(game.Data.RuleVar(905))

                ' A category whose name in TempString(704+i) is empty gets no drawing and no click
                ' region.
                If game.Data.TempString(704 + i).Length > 0 Then
                    g.SmoothingMode = SmoothingMode.AntiAlias

                    ' At most six thumbnails are drawn per row, even when the label count is
                    ' higher.
                    Dim cardcount As Integer = cat(i)
                    If cardcount > 6 Then cardcount = 6
                    Dim cim As Integer = 0
                    Dim a2 As Integer

                    ' The first non-empty category becomes current when none has been chosen yet.
                    If cardcount > 0 And currentCat < 1 Then
                        currentCat = i
                    End If
                    If i = currentCat Then
                        DrawMod.DrawBlockGradient(g, 35, -40 + 60 * i, 100, 60, Color.FromArgb(0, 0, 0, 0), Color.FromArgb(96, 255, 255, 255))
                    End If
                    For i2 = 0 To game.Data.RegimeObj(game.Data.Turn).ActionCardCounter
                        If game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(i2)).Category = i Then

                            If game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(i2)).quickButton < 2 Then
                                cim += 1
                                If cim <= cardcount Then

                                    ' Fans the thumbnails 14 px apart around x = 70. With
                                    ' cardcount 3 they sit at 49, 63 and 77, and since each is 17
                                    ' px wide they overlap.
                                    Dim a1 As Integer = 70 - cardcount * 7 + cim * 14 - 14
                                    a2 = 60 * i - 25

                                    Dim tb As Bitmap = game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.Turn, game.Data.RegimeObj(game.Data.Turn).ActionCard(i2), -1, 3, False, 0)
                                    DrawMod.DrawScaled(g, tb, a1, a2, 17, 23, False)
                                End If
                            End If

                        End If
                    Next

                    ' Region data 1000+i is read back by HandleMouseClick as a category choice.
                    Me.AddMouse(New Rectangle(15, -40 + 60 * i, 120, 60), "Action Card Category " & game.Data.TempString(704 + i), "Click to see all action cards in this category", 1000 + i, -1)
                    ' The label sits below the thumbnails, and higher up (60i-15) when the
                    ' category is empty and has no thumbnails.
                    a2 = 60 * i + 1
                    If cat(i) < 1 Then
                        a2 = 60 * i - 15
                    End If
                    DrawMod.DrawTextColouredBradatroCenter(g, game.Data.TempString(704 + i) & " ( " & cat(i).ToString & " )", game.BradatroFont5, 75, a2, Color.White, False)
                    g.SmoothingMode = SmoothingMode.None
                    DrawMod.drawLineDot(g, 15, 20 + i * 60, 135, 20 + i * 60, Color.White, 1)
                End If

            Next

            ' When no named category held any card, category 1 is used.
            If currentCat < 1 Then
                currentCat = 1
            End If
        End If




        g.SmoothingMode = SmoothingMode.AntiAlias
        'put order into the list

        For i = 0 To game.Data.RegimeObj(game.Data.Turn).ActionCardCounter
            ' Lists the cards of currentCat, or every card when currentCat is below 1, leaving out
            ' cards with quickButton 2 or higher. Each entry stores the hand slot as its id and a
            ' key of ColorScheme*1000 plus card id, so scheme 2 and card 37 give 2037.
            If game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(i)).Category = currentCat Or currentCat < 1 Then
                If game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(i)).quickButton < 2 Then
                    Dim t2 As Integer = game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(i)).ColorScheme * 1000
                    t2 += game.Data.RegimeObj(game.Data.Turn).ActionCard(i)
                    t.Add(i, t2, 0, 0, 0, 0, 0, True, False)
                End If
            End If
        Next
        t.Sort()
        ' A hand that shrank since the last draw can leave these pointing past the last slot, so
        ' they are reset.
        If detailnr > game.Data.RegimeObj(game.Data.Turn).ActionCardCounter Then detailnr = -1
        If hovernr > game.Data.RegimeObj(game.Data.Turn).ActionCardCounter Then hovernr = -1

        ' Layout: 150 px on the left for the sidebar and 250 px on the right for the close-up
        ' panel. Cards are stacked in columns, and spy is the vertical step between cards in a
        ' column, smaller than a card so they overlap.
        Dim wid As Integer = 150

        Dim widdetail As Integer = 250
        Dim y As Integer = h - 40

        ' Example: with w 1400 this gives floor(1000/190) = 5 columns, and 12 cards then need
        ' ceil(12/5) = 3 rows.
        Dim maxx As Integer = Math.Floor((w - (wid + widdetail)) / 190)

        Dim maxy As Integer = Math.Ceiling((t.Counter + 1) / maxx)

        'See if it fits at least..
        Dim spy As Integer
        ' Spreads the rows over the height y that is left. With y 336 and 3 rows, spy =
        ' CInt(70/2)-6 = 29, and a step below 100 switches to the small 105x147 cards.
        If maxy > 1 Then
            spy = CInt((y - 266) / (maxy - 1)) - 6
        Else
            spy = 266
        End If
        If spy > 266 Then spy = 266
        Dim cardx As Integer = 190
        Dim cardy As Integer = 266
        ' Small-card example: floor(1000/105) = 9 columns, so 12 cards need 2 rows, and spy =
        ' CInt(189/1)-6 = 183, which is capped at the 147 card height.
        If spy < 100 Then
            maxx = Math.Floor((w - (wid + widdetail)) / 105)
            maxy = Math.Ceiling((t.Counter + 1) / maxx)
            If maxy > 1 Then
                spy = CInt((y - 147) / (maxy - 1)) - 6
            Else
                spy = 147
            End If
            If spy > 147 Then spy = 147
            cardx = 105
            cardy = 147
        End If
        ' Narrow screens always get small cards, while spy keeps whichever value was computed
        ' above.
        If game.ScreenWidth < 1600 Then
            cardx = 105
            cardy = 147
        End If
        Dim x As Integer = 3 + wid
        ' Starts one step above 5, so the first increment in the loop places the first card at y =
        ' 5.
        Dim spx As Integer = 5 - spy

        For i = 0 To t.Counter
            spx += spy

            ' Starts a new column once the card's bottom would pass y.
            If spx > y - cardy Then
                x += cardx
                spx = 5
            End If

            ' t.Id(i) is the hand slot, and t2 is the card id found in that slot.
            Dim t2 As Integer = game.Data.RegimeObj(game.Data.Turn).ActionCard(t.Id(i))


            ' The detailed card, or the hovered card when nothing is detailed and auto select is
            ' allowed, is drawn through DrawMod.Draw with the 0.2 factors. All other cards use
            ' DrawSimple. Mode 1 renders the large card and mode 2 the small one.
            If cardx > 105 Then
                If t.Id(i) = detailnr Or (t.Id(i) = hovernr And detailnr = -1 And allowAutoCardSelect = True) Then
                    Dim tb As Bitmap = game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.Turn, t2, -1, 1, False, 0)
                    DrawMod.Draw(g, tb, x, spx, 0.2, 0.2, 0.2, 1)
                Else
                    Dim tb As Bitmap = game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.Turn, t2, -1, 1, False, 0)
                    DrawMod.DrawSimple(g, tb, x, spx)
                End If
            Else
                If t.Id(i) = detailnr Or (t.Id(i) = hovernr And detailnr = -1 And allowAutoCardSelect = True) Then
                    Dim tb As Bitmap = game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.Turn, t2, -1, 2, False, 0)
                    DrawMod.Draw(g, tb, x, spx, 0.2, 0.2, 0.2, 1)
                Else
                    Dim tb As Bitmap = game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.Turn, t2, -1, 2, False, 0)
                    DrawMod.DrawSimple(g, tb, x, spx)
                End If
            End If

            ' A missing MouseOver is replaced by an empty string so the Length checks below cannot
            ' fail.
            If IsNothing(game.Data.ActionCardObj(t2).MouseOver) = True Then game.Data.ActionCardObj(t2).MouseOver = ""

            'draw no target here
            If cardTargetNumber(t.Id(i)) = 0 Or cardFeedbackShort(t.Id(i)).Length > 0 Then
                Dim tstring As String = ""
                Dim pcol As Color = cardFeedbackColor(t.Id(i))

                If cardFeedbackShort(t.Id(i)).Length > 0 Then
                    tstring = cardFeedbackShort(t.Id(i))
                Else
                    tstring = "NO TARGET"
                    pcol = Color.FromArgb(172, 0, 0, 0)
                End If
                If pcol.A > 0 Then 'allow invis/tranpsaren att to force no card feedback
                    ' The slanted band and the text anchor are placed with separate offsets for
                    ' the 190 and the 105 card sizes.
                    Dim boffset As Integer = -60
                    If cardx > 105 Then
                        DrawMod.DrawFilledPolygon(g, x, spx + 150 + boffset, x, spx + 200 + boffset, x + 184, spx + 150 + boffset, x + 184, spx + 100 + boffset, pcol.R, pcol.G, pcol.B, pcol.A)
                    Else
                        boffset = -20
                        DrawMod.DrawFilledPolygon(g, x, spx + 75 + boffset, x, spx + 100 + boffset, x + 101, spx + 75 + boffset, x + 101, spx + 50 + boffset, pcol.R, pcol.G, pcol.B, pcol.A)
                    End If
                    Dim tf As SizeF = g.MeasureString(tstring, game.BradatroFont1)
                    Dim tx1, ty1 As Integer
                    If cardx > 105 Then '190 card
                        tx1 = x + 92
                        ty1 = spx + 153 + boffset
                    Else ' 105 card 
                        tx1 = x + 50
                        ty1 = spx + 76 + boffset
                    End If
                    ' Rotates by -15 degrees around the text centre. ResetTransform below then
                    ' keeps the rotation from affecting anything drawn later.
                    g.TranslateTransform(tx1, ty1)
                    g.RotateTransform(-15.0)
                    g.TranslateTransform(-tx1, -ty1)
                    If cardx > 105 Then '190 card
                        tf = g.MeasureString(tstring, game.BradatroFont1)
                        DrawMod.DrawTextColouredConsole(g, tstring, game.BradatroFont1, tx1 - tf.Width / 2, ty1 - tf.Height / 2, Color.WhiteSmoke)
                    Else ' 105 card 
                        tf = g.MeasureString(tstring, game.BradatroFont4)
                        DrawMod.DrawTextColouredConsole(g, tstring, game.BradatroFont4, tx1 - tf.Width / 2, ty1 - tf.Height / 2, Color.WhiteSmoke)
                    End If


                    g.ResetTransform()
                End If


            End If

            ' Every card gets a click region with data slot+100, including cards without a target,
            ' so those can still be opened in the close-up. Only the tooltip text differs.
            If cardTargetNumber(t.Id(i)) = 0 Then
                'use feedback if it exists
                Dim mess As String
                If cardFeedback(t.Id(i)).Length > 0 Then
                    mess = cardFeedback(t.Id(i))
                Else
                    mess = "Card cannot be played at the moment because no target can be found."
                End If
                Me.AddMouse(New Rectangle(x, spx, cardx, cardy), "REGIME CARD cannot be played at the moment", mess, t.Id(i) + 100, -1)
            Else
                'use mouseover if it exists
                Dim mess As String = ""
                ' The tooltip order is the card's own MouseOver text first, then any feedback,
                ' then the click hint.
                If cardFeedback(t.Id(i)).Length > 0 Then mess = cardFeedback(t.Id(i)) & vbCrLf & vbCrLf

                If game.Data.ActionCardObj(t2).MouseOver.Length > 0 Then
                    Me.AddMouse(New Rectangle(x, spx, cardx, cardy), "REGIME CARD", game.Data.ActionCardObj(t2).MouseOver & vbCrLf & vbCrLf & mess & "Click for close up and play option", t.Id(i) + 100, -1)
                Else
                    Me.AddMouse(New Rectangle(x, spx, cardx, cardy), "REGIME CARD", mess & "Click for close up and play option", t.Id(i) + 100, -1)
                End If
            End If


        Next


        ' Close-up panel, 200x335 px, drawn 240 px from the right edge.
        x = w - 240
        DrawMod.DrawBlockGradient2(g, x, 0, 200, 335, game.BradatroCol1, game.BradatroCol2)


        Dim feedbackx As Integer = -1
        ' The selected card gets a PLAY button. It is enabled when the regime's ResPts cover the
        ' card's PPCost or the cost is 0. Otherwise a disabled button with a different tooltip is
        ' stored in info2id.
        If detailnr > -1 Then
            Dim t2 As Integer = game.Data.RegimeObj(game.Data.Turn).ActionCard(detailnr)
            Dim tb As Bitmap = game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.Turn, t2, -1, 1, False, 0)
            DrawMod.DrawSimple(g, tb, x + 10, 10)
            feedbackx = detailnr
            If IsNothing(game.Data.ActionCardObj(t2).MouseOver) = True Then game.Data.ActionCardObj(t2).MouseOver = ""
            If game.Data.ActionCardObj(t2).MouseOver.Length > 0 Then
                Me.AddMouse(New Rectangle(x + 10, 10, 190, 266), "REGIMECARD", game.Data.ActionCardObj(t2).MouseOver, -1, -1)
            End If
            'draw buttons here
            If game.Data.RegimeObj(game.Data.Turn).ResPts >= game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(detailnr)).PPCost Or game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(detailnr)).PPCost = 0 Then

                Info1Id = AddSubPart(New TextButtonPartClass("PLAY CARD", 105, "Click to play this actioncard", OwnBitmap, x + 50, 280, False, False, 40, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0), x + 50, 280, 105, 40, 1)
            Else
                info2id = AddSubPart(New TextButtonPartClass("PLAY CARD", 105, "You dont have the PP to play this card.", OwnBitmap, x + 50, 280, True, False, 40, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0), x + 50, 280, 105, 40, 1)
            End If
        ElseIf hovernr > -1 Then 'draw hover
            ' The hovered card is only previewed, with no button.
            feedbackx = hovernr
            Dim t2 As Integer = game.Data.RegimeObj(game.Data.Turn).ActionCard(hovernr)
            Dim tb As Bitmap = game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.Turn, t2, -1, 1, False, 0)
            DrawMod.DrawSimple(g, tb, x + 10, 10)

            If game.Data.ActionCardObj(t2).MouseOver.Length > 0 Then
                Me.AddMouse(New Rectangle(x + 10, 10, 190, 266), "REGIMECARD", game.Data.ActionCardObj(t2).MouseOver, -1, -1)
            End If
        End If
        ' The close-up repeats the short-feedback banner with the large-card geometry and a -16.5
        ' degree rotation. It skips the "NO TARGET" fallback the list uses.
        If feedbackx > -1 Then
            If cardFeedbackShort(feedbackx).Length > 0 Then
                Dim tstring As String = cardFeedbackShort(feedbackx)
                Dim pcol As Color = cardFeedbackColor(feedbackx)
                If pcol.A > 0 Then 'allow invis/tranpsaren att to force no card feedback

                    Dim boffset As Integer = -60
                    Dim fx As Integer = x + 10
                    Dim fy As Integer = 10
                    DrawMod.DrawFilledPolygon(g, fx, fy + 150 + boffset, fx, fy + 200 + boffset, fx + 184, fy + 150 + boffset, fx + 184, fy + 100 + boffset, pcol.R, pcol.G, pcol.B, pcol.A)

                    Dim tf As SizeF = g.MeasureString(tstring, game.BradatroFont1)
                    Dim tx1 As Integer = fx + 92
                    Dim ty1 As Integer = fy + 153 + boffset

                    g.TranslateTransform(tx1, ty1)
                    g.RotateTransform(-16.5)
                    g.TranslateTransform(-tx1, -ty1)
                    tf = g.MeasureString(tstring, game.BradatroFont1)
                    DrawMod.DrawTextColouredConsole(g, tstring, game.BradatroFont1, tx1 - tf.Width / 2, ty1 - tf.Height / 2, Color.WhiteSmoke)
                    g.ResetTransform()
                End If
            End If
        End If


        ' Frames the close-up panel using the saved background.
        DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, x, 0, 201, 336, -1, -1)
        g.Dispose()


    End Sub

    ''' <summary>
    ''' Buttons take priority over mouse regions. Regions are scanned from the last added to the
    ''' first, so the regions added later in dostuff win where they overlap earlier ones. Descript
    ''' &gt; "" is a string comparison that is true for any non-empty text.
    ''' </summary>
    Public Overrides Sub HandleToolTip(x As Integer, y As Integer)
        If SubPartCounter > -1 Then
            For i = 0 To SubPartCounter

                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                    If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then

                        If SubPartList(i).Descript > "" Then
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = ""
                            game.EditObj.TipText = SubPartList(i).Descript
                            Exit Sub
                        End If

                    End If
                End If
            Next
        End If
        For i = MouseCounter To 0 Step -1
            If x > MouseRect(i).X And x < MouseRect(i).X + MouseRect(i).Width Then
                If y > MouseRect(i).Y And y < MouseRect(i).Y + MouseRect(i).Height Then
                    ' Regions with data -1, such as the close-up MouseOver regions, give title and
                    ' text but leave TipButton unset.
                    If MouseData(i) > -1 Then
                        game.EditObj.TipButton = True
                    End If
                    game.EditObj.TipTitle = MouseTitle(i)
                    game.EditObj.TipText = MouseText(i)
                    Exit Sub
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' The base handler runs first, and its result is returned with a flag added when the hover
    ''' changes. dostuff runs only when the hovered slot actually changes, so moving within one card
    ''' does not redraw anything.
    ''' </summary>
    Public Overrides Function HandleMouseMove(x As Integer, y As Integer) As WindowReturnClass

        Dim com As WindowReturnClass = New WindowReturnClass
        com = MyBase.HandleMouseMove(x, y)

        Dim foundit As Boolean = False
        For i = MouseCounter To 0 Step -1
            If MouseData(i) > 0 Then
                If x > MouseRect(i).X And x < MouseRect(i).X + MouseRect(i).Width Then
                    If y > MouseRect(i).Y And y < MouseRect(i).Y + MouseRect(i).Height Then

                        ' Region data from 100 up to 200+ActionCardCounter is read as a card, with
                        ' hand slot data-100. Category regions (1000+i) and regions with data -1
                        ' are not, so they do not change hovernr.
                        If MouseData(i) >= 100 And MouseData(i) <= 100 + game.Data.RegimeObj(game.Data.Turn).ActionCardCounter + 100 Then
                            If hovernr = MouseData(i) - 100 Then
                                foundit = True
                                Exit For
                            End If
                            foundit = True
                            hovernr = MouseData(i) - 100
                            dostuff()
                            com.SetFlag(True)
                            Exit For
                        End If


                    End If
                End If
            End If
        Next
        ' Leaving every card region clears the hover, with a single redraw.
        If foundit = False Then
            If hovernr > -1 Then
                hovernr = -1
                dostuff()
                com.SetFlag(True)
            End If
        End If
        Return com
    End Function

    ''' <summary>
    ''' Set as the popup callback in HandleMouseClick, so the target counts and feedback are
    ''' recomputed after a popup before the tab redraws.
    ''' </summary>
    Sub PopUpRefresh()
        Calculations() 'must always be done whenever refreshing the TRUTH 990 method DC3)
        DoRefresh()
    End Sub

    ''' <summary>
    ''' Handles card, category and close clicks through mouse regions, top-most first, and then the
    ''' PLAY button. Playing may open a target popup, play at once, start a new game, load a save,
    ''' or show the messages the play produced, in that order of checks.
    ''' </summary>
    Public Overrides Function HandleMouseClick(x As Integer, y As Integer, b As Integer) As WindowReturnClass
        Dim i, i2 As Integer
        Dim com As WindowReturnClass = New WindowReturnClass
        For i2 = MouseCounter To 0 Step -1
            If MouseData(i2) > 0 Then
                If x > MouseRect(i2).X And x < MouseRect(i2).X + MouseRect(i2).Width Then
                    If y > MouseRect(i2).Y And y < MouseRect(i2).Y + MouseRect(i2).Height Then

                        If MouseData(i2) >= 100 And MouseData(i2) <= 100 + game.Data.RegimeObj(game.Data.Turn).ActionCardCounter + 100 Then
                            ' Clicking the card that is already detailed deselects it. With
                            ' detailnr 4, clicking slot 4 sets it back to -1.
                            If MouseData(i2) - 100 = detailnr Then
                                detailnr = -1
                                dostuff()
                                com.SetFlag(True)
                                Return com
                            End If
                            detailnr = MouseData(i2) - 100
                            dostuff()
                            com.SetFlag(True)
                            Return com
                        ElseIf MouseData(i2) > 1000 Then ' select new category
                            detailnr = -1
                            currentCat = MouseData(i2) - 1000
                            allowAutoCardSelect = True
                            dostuff()
                            com.SetFlag(True)
                            Return com
                        End If


                        Select Case MouseData(i2)
                            Case 999 'close tab

                                game.EditObj.SetViewMode2 = 0

                                com.AddCommand(1, 9) 'remove visible tabs
                                com.AddCommand(7, 12)
                                com.AddCommand(4, 67)
                                com.SetFlag(True)
                                Return com
                        End Select
                    End If
                End If
            End If
        Next
        '************************************************ now test for mouse clicks below as background clicks (-1
        If x > 8 And x < w - 8 Then
            If y < h - 24 Then
                com.NoMouseClickBelow = True
            End If
        End If
        '*************************************************''***COMMANDS BELOW HERE ONLY***
        If SubPartCounter > -1 Then
            For i = 0 To SubPartCounter

                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                    If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then

                        Select Case SubPartID(i)
                            Case Info1Id
                                ' Remembered so DoRefresh can tell whether this card still holds
                                ' the slot once play returns.
                                lastActualCard = game.Data.RegimeObj(game.Data.Turn).ActionCard(detailnr)

                                Dim t2 As Integer = game.Data.RegimeObj(game.Data.Turn).ActionCard(detailnr)

                                game.EditObj.SkippedPreSelectPopup = False

                                ' Area-selected card: the pre-event runs again here with the temp
                                ' matrices saved and restored around it. If a hex target is
                                ' possible, a popup with PopupValue 1 opens for choosing the hex,
                                ' with PopUpRefresh as the callback. If not, SkippedPreSelectPopup
                                ' is set and the code falls through to the direct play further
                                ' down.
                                If game.Data.ActionCardObj(t2).AreaSlot > -1 Then

                                    If game.EditObj.AreaX = -1 Then
                                        game.FormRef.Cursor = Cursors.WaitCursor
                                        game.EditObj.DoCardSlot = detailnr
                                        Dim ts As MapMatrix2 = game.EditObj.TempValue(0).Clone
                                        Dim tsc2 As MapMatrix2Coordinate = game.EditObj.TempCameFrom(0).Clone
                                        Dim ts2 As MapMatrix2 = game.EditObj.TempValueSpecial(0).Clone
                                        Dim ts3 As MapMatrix2 = game.EditObj.TempValueSpecial2(0).Clone
                                        Dim ts4 As MapMatrix2 = game.EditObj.TempValue2(0).Clone
                                        Dim ts5 As MapMatrix2Plus6 = game.EditObj.TempAttack(0).Clone

                                        game.ProcessingObj.PlayCardPreEvent(game.Data.Turn, detailnr)

                                        game.EditObj.TempValue(0) = ts
                                        game.EditObj.TempCameFrom(0) = tsc2
                                        game.EditObj.TempValueSpecial(0) = ts2
                                        game.EditObj.TempValueSpecial2(0) = ts3
                                        game.EditObj.TempValue2(0) = ts4
                                        game.EditObj.TempAttack(0) = ts5


                                        If game.HandyFunctionsObj.CardSelectHexTestPossible(t2, game.Data.ActionCardObj(t2).AreaSlot, game.Data.ActionCardObj(t2).AreaValue) = True Then
                                            game.FormRef.Cursor = Cursors.Default
                                            'new code for card select
                                            game.EditObj.DoCardSlot = detailnr
                                            game.EditObj.HandCard = -1
                                            game.EditObj.AreaSlot = -1
                                            game.EditObj.AreaValue = -1
                                            game.EditObj.AreaX = -1
                                            game.EditObj.AreaY = -1
                                            game.EditObj.AreaMap = -1
                                            game.EditObj.AreaSlot = game.Data.ActionCardObj(t2).AreaSlot
                                            game.EditObj.AreaValue = game.Data.ActionCardObj(t2).AreaValue

                                            game.EditObj.PopupValue = 1
                                            com.AddCommand(5, 14) 'popup turn shuts underlying
                                            game.EditObj.MyDelegate = AddressOf PopUpRefresh

                                            com.SetFlag(True)
                                            Return com
                                        Else
                                            game.FormRef.Cursor = Cursors.Default
                                            game.EditObj.SkippedPreSelectPopup = True 'used to tile the card play if user abandons the initial target selection

                                        End If
                                    Else
                                        ' dostuff always resets AreaX to -1, so this branch is
                                        ' reached only when something else set it between the
                                        ' redraw and this click.
                                        MsgBox("Error. Cant have selected an Area X,Y already.")
                                        com.SetFlag(True)
                                        Return com
                                    End If

                                ElseIf game.Data.ActionCardObj(t2).UnitSelect = True Then 'MODE BETA5  - can pre select the unit rather than a hex if unitselect rather than area select is used

                                    Dim ts As MapMatrix2 = game.EditObj.TempValue(0).Clone
                                    Dim tsc2 As MapMatrix2Coordinate = game.EditObj.TempCameFrom(0).Clone
                                    Dim ts2 As MapMatrix2 = game.EditObj.TempValueSpecial(0).Clone
                                    Dim ts3 As MapMatrix2 = game.EditObj.TempValueSpecial2(0).Clone
                                    Dim ts4 As MapMatrix2 = game.EditObj.TempValue2(0).Clone
                                    Dim ts5 As MapMatrix2Plus6 = game.EditObj.TempAttack(0).Clone

                                    game.ProcessingObj.PlayCardPreEvent(game.Data.Turn, detailnr)

                                    game.EditObj.TempValue(0) = ts
                                    game.EditObj.TempCameFrom(0) = tsc2
                                    game.EditObj.TempValueSpecial(0) = ts2
                                    game.EditObj.TempValueSpecial2(0) = ts3
                                    game.EditObj.TempValue2(0) = ts4
                                    game.EditObj.TempAttack(0) = ts5

                                    If game.HandyFunctionsObj.CardSelectUnitTestPossible(t2) = True Then

                                        'new code for card select
                                        game.EditObj.DoCardSlot = detailnr
                                        game.EditObj.HandCard = -1
                                        game.EditObj.AreaSlot = -1
                                        game.EditObj.AreaValue = -1
                                        game.EditObj.AreaX = -1
                                        game.EditObj.AreaY = -1
                                        game.EditObj.AreaMap = -1

                                        game.EditObj.PopupValue = 3

                                        com.AddCommand(5, 14) 'popup turn shuts underlying
                                        game.EditObj.MyDelegate = AddressOf PopUpRefresh

                                        com.SetFlag(True)
                                        Return com
                                    Else
                                        game.EditObj.SkippedPreSelectPopup = True
                                    End If

                                End If

                                ' When RuleVar(408) is above 0, the card is played right away and
                                ' a popup with PopupValue 21 follows. DoCardSlot is set only for
                                ' the length of the PlayCard call.
                                If game.Data.RuleVar(408) > 0 Then 'copied from editpopupui.vb version
                                    game.EditObj.DoCardSlot = detailnr
                                    game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                    game.ProcessingObj.PlayCard(game.Data.Turn, detailnr, False)
                                    game.EditObj.DoCardSlot = -1
                                    com.SetFlag(True)
                                    game.EditObj.PopupValue = 21
                                    com.AddCommand(5, 14) 'popup turn shuts underlying

                                    com.SetFlag(True)
                                    Return com
                                End If


                                ' Message count before the play. Any message added by PlayCard
                                ' makes the count grow, which the checks below use.
                                Dim messcount As Integer = game.Data.RegimeObj(game.Data.Turn).MessCounter

                                'check for any existing prod lines that cannot be afforded and inform player too-  new 

                                game.ProcessingObj.PlayCard(game.Data.Turn, detailnr, False)


                                game.EditObj.HandCard = -1

                                game.EditObj.DoCardSlot = -1

                                If game.Data.RuleVar(701) > 0 Then
                                    If game.Data.Product >= 6 Then
                                        game.EditObj.udsReturnFromPopup = True
                                    End If
                                End If


                                ' The play can ask to quit. Game data and editor state are then
                                ' replaced with fresh objects and a new-world command is returned.
                                If game.EditObj.DoQuit = True Then
                                    game.Data = New DataClass(25, 25, False)
                                    game.EditObj.DoQuit = False
                                    game.EditObj = New EditClass(game.AppPath & "editobj.txt")
                                    If game.Data.UseAI = 1 Then
                                        game.NewAIObj.LastRegime = -1
                                    End If
                                    game.EditObj.ShowInitialMenu = True
                                    com.AddCommand(3, 12) 'load new world
                                    com.SetFlag(True)
                                    Return com
                                End If


                                ' A pending LoadGame is loaded only when the play added no
                                ' message. FormRef is saved and set again around LoadGameNow, so
                                ' the form reference survives the load.
                                If Len(game.Data.LoadGame) > 0 And game.Data.RegimeObj(game.Data.Turn).MessCounter <= messcount Then
                                    game.FormRef.Cursor = Cursors.WaitCursor

                                    Dim tform As Form = game.FormRef
                                    game.HandyFunctionsObj.LoadGameNow()
                                    game.FormRef = CType(tform, Form1)

                                    game.FormRef.Cursor = Cursors.Default

                                    com.AddCommand(3, 13) 'load saved world
                                    Return com
                                End If
                                Dim pcount As Integer = 0
                                ' After the play, each production slot (0 to 3) of every location
                                ' owned by the current regime on the selected map is cancelled and
                                ' reset when CanProduceItem no longer allows its item. Each
                                ' cancelled slot counts once in the message.
                                For i3 As Integer = 0 To game.Data.LocCounter
                                    If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.LocObj(i3).X, game.Data.LocObj(i3).Y).Regime = game.Data.Turn Then
                                        For i4 As Integer = 0 To 3
                                            If game.Data.LocObj(i3).Production(i4) > -1 Then
                                                If game.HandyFunctionsObj.CanProduceItem(i3, game.Data.Turn, game.Data.LocObj(i3).Production(i4), -1, False, True).result = False Then
                                                    pcount += 1
                                                    game.Data.LocObj(i3).Production(i4) = -1
                                                    game.Data.LocObj(i3).ProdPointRemainder(i4) = 0
                                                    game.Data.LocObj(i3).ProdPercent(i4) = 0
                                                End If
                                            End If
                                        Next
                                    End If
                                Next
                                If pcount > 0 Then
                                    MsgBox(Str(pcount) + " production lines have been cancelled due to this action card being played.", MsgBoxStyle.OkOnly, "Decisive Campaigns : Ardennes")
                                End If

                                ' New messages open the message popup at the first new one. If
                                ' messcount was 7 and the play added two messages, FromMessage is
                                ' 8.
                                If game.Data.RegimeObj(game.Data.Turn).MessCounter > messcount Then
                                    game.EditObj.AreaSlot = -1
                                    game.EditObj.AreaValue = -1
                                    game.EditObj.AreaX = -1
                                    game.EditObj.AreaY = -1
                                    game.EditObj.AreaMap = -1
                                    game.EditObj.PopupValue = 0
                                    game.EditObj.FromMessage = messcount + 1
                                    com.AddCommand(5, 14) 'popup turn shuts underlying

                                    game.EditObj.MyDelegate = AddressOf PopUpRefresh


                                    com.SetFlag(True)
                                    Return com
                                End If
                                ' No popup is needed, so the caches are recomputed and the tab is
                                ' refreshed in place.
                                Calculations()
                                DoRefresh()
                                com.SetFlag(True)
                                Return com
                            ' The first button hit that is not PLAY ends the search and returns
                            ' without a redraw flag.
                            Case Else
                                Return com
                        End Select
                    End If
                End If
            Next
        End If
        '********************************************************
        com.SetFlag(False)
        ' Nothing handled the click, so the result carries a False flag.
        Return com
    End Function


End Class
