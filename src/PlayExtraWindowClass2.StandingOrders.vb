' Draws the standing-orders panel for the selected unit in the play window. StandingOrders paints
' a compact summary of boxes with text and registers hover help for each with AddMouse. When rule
' 701 is positive and left/right click mode is on, it hands off to StandingOrders1280.
' StandingOrders1280 instead builds groups of clickable TextButtonPartClass2 buttons with
' AddSubPart and stores each returned id in SOmode, SOretr, SOsup, SOrepl or SOintercept, indexed
' by option number. Both methods derive a control level am before drawing: 1 for the unit of the
' regime whose turn it is (or any unit in round 0), 2 for a unit that is only allied, and 0
' otherwise.
Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass


    ''' <summary>
    ''' Summary layout for a 1024-wide area: up to five boxes in one column at x = hx+325. Each box
    ''' is drawn as a gradient with a frame, a white text line and a hover region whose text
    ''' explains the order.
    ''' </summary>
    Public Sub StandingOrders(ByVal g As Graphics)
        Dim pX, pY, n, am As Integer
        Dim txt As String
        Dim SizeF1 As SizeF
        SizeF1 = New SizeF

        ' The 1280 layout replaces this one entirely, so nothing below runs when it is used.
        If game.Data.RuleVar(701) > 0 And game.editObj.useLeftRightClickMode = True Then
            StandingOrders1280(g)
            Exit Sub
        End If

        ' Centers the 1024 layout horizontally; for example w = 1280 gives hx = 128. The Double
        ' result is rounded when stored in the Integer.
        Dim hx As Integer = (w - 1024) / 2

        'Standing orders left
        am = 0

        ' UnitSelected of -1 means no unit is selected, and then nothing is drawn.
        If game.editObj.UnitSelected > -1 Then

            ' The order of these two tests matters: an own unit also passes the allied test, and
            ' the second line lowers am from 2 to 1 so that own units (and every unit in round 0)
            ' get full level 1.
            If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(game.editObj.UnitSelected).Regime, game.data.turn, False) = True Then am = 2
            If game.Data.UnitObj(game.editObj.UnitSelected).Regime = game.Data.turn Or game.Data.round = 0 Then am = 1

            If am > 0 Then 'control priviledge needed
                'retreat percent
                DrawBlockGradient2(g, hx + 325, 5, 104, 21, game.MarcCol1, game.MarcCol2)
                DrawFrame(OwnBitmap, BackBitmap, g, hx + 325, 5, 104 + 1, 21 + 1, -1, -1)
                ' The unit stores how far it defends, and the retreat value shown is its
                ' complement; for example SODefendPercent 75 is shown as "RETR = 25%".
                txt = "RETR = " & Trim(Str(100 - game.Data.UnitObj(game.editObj.UnitSelected).SODefendPercent)) & "%"
                DrawTextColouredMarc(g, txt, game.MarcFont5, hx + 325 + 20, 8 + 2, Color.White, False)
                ' n is handed to AddMouse: 0 for a unit that is only allied, otherwise a per-box
                ' code (2 here, then 3, 4, 6 and 7 for the later boxes).
                If am = 2 Then
                    n = 0
                Else
                    n = 2
                End If
                AddMouse(New Rectangle(hx + 325, 5, 104 + 1, 21 + 1), "RETREAT PERCENTAGE", "If 100% unit is ordered to fight to the last man." & vbCrLf & _
                                                          "If 25% then unit retreats once losses reach 25%" & vbCrLf & _
                                                          "If you set this for a HQ, the setting will be automaticly copied by" & vbCrLf & _
                                                          "ALL subordinate units. So if you change your top HQ, all subordinate units settings will be changed.", n, -1)
                'supply request percent
                DrawBlockGradient2(g, hx + 325, 30, 104, 21, game.MarcCol1, game.MarcCol2)
                DrawFrame(OwnBitmap, BackBitmap, g, hx + 325, 30, 104 + 1, 21 + 1, -1, -1)
                ' With rule 887 set to 1 the label shows the aggregated request across the unit
                ' and its HQs, with the unit's own setting in brackets, e.g. "SUPL = 50%(100%)".
                If game.Data.RuleVar(887) = 1 Then

                    txt = "SUPL = " & Trim(Str(game.HandyFunctionsObj.GetAggregatedSupplyRequest(game.editObj.UnitSelected, -1))) & "%"
                    txt = txt & "(" & game.Data.UnitObj(game.editObj.UnitSelected).SOSupReqPercent.ToString & "%)"
                Else

                    txt = "SUPL = " & Trim(Str(game.Data.UnitObj(game.editObj.UnitSelected).SOSupReqPercent)) & "%"
                End If
                ' Centers the label in the box: n is reused as half the text width, so a 60 px
                ' wide label gives n = 30 and x = hx+325+52-30.
                SizeF1 = g.MeasureString(txt, game.MarcFont5)
                n = SizeF1.Width / 2
                DrawTextColouredMarc(g, txt, game.MarcFont5, hx + 325 + 47 - n + 5, 35, Color.White, False)
                If am = 2 Then
                    n = 0
                Else
                    n = 3
                End If
                AddMouse(New Rectangle(hx + 325, 30, 104 + 1, 21 + 1), "SUPPLY REQUEST PERCENTAGE", "If 100% unit will ask all that it optimally needs." & vbCrLf & _
                                                          "If 50% only half of that." & vbCrLf & _
                                                          "Warning! At the 50% level the unit will not recover readiness." & vbCrLf & _
                                                          "The percentage number shows the cumulative effect of supply settings for the unit and its HQ’s. The number without brackets is the effective percentage after cumulative effects. The number in brackets is the actual specific setting for this unit.", n, -1)
                ' pY is the top of the next free box. Optional boxes stack 25 px apart from y =
                ' 55, so the later boxes move up when the air box is absent.
                pY = 55
                'interception (air sf)
                If game.HandyFunctionsObj.HasUnitAirSF(game.editObj.UnitSelected, False, False, False) = True Then
                    DrawBlockGradient2(g, hx + 325, 55, 104, 21, game.MarcCol1, game.MarcCol2)
                    DrawFrame(OwnBitmap, BackBitmap, g, hx + 325, 55, 104 + 1, 21 + 1, -1, -1)
                    txt = "INTC = " & Trim(Str(game.Data.UnitObj(game.editObj.UnitSelected).SOInterceptRdnStop)) & "%"
                    ' A setting of exactly 100 is shown as "DONT INTC" instead of a percentage.
                    If game.Data.UnitObj(game.editObj.UnitSelected).SOInterceptRdnStop = 100 Then
                        txt = "DONT INTC"
                    End If
                    DrawTextColouredMarc(g, txt, game.MarcFont5, hx + 325 + 20, 60, Color.White, False)
                    If am = 2 Then
                        n = 0
                    Else
                        n = 4
                    End If
                    AddMouse(New Rectangle(hx + 325, 55, 104 + 1, 21 + 1), "INTERCEPT PERCENTAGE", "If 75% unit will only intercept if at >75 readiness pts." & vbCrLf & _
                                                              "If 50% it will intercept if >50 readiness pts." & vbCrLf & _
                                                              "Keep in mind bombers and transporters never intercept.", n, -1)
                    pY += 25
                End If
                'replacements
                If game.Data.RuleVar(337) > 0 And game.HandyFunctionsObj.HasUnitNavySF(game.editObj.UnitSelected) = False Then
                    DrawBlockGradient2(g, hx + 325, pY, 104, 21, game.MarcCol1, game.MarcCol2)
                    DrawFrame(OwnBitmap, BackBitmap, g, hx + 325, pY, 104 + 1, 21 + 1, -1, -1)

                    If game.Data.RuleVar(887) = 1 Then

                        txt = "RPL = " & Trim(Str(game.HandyFunctionsObj.GetAggregatedReplacementRequest(game.editObj.UnitSelected, -1))) & "%"
                        ' The aggregated value 0 is shown as DISBAND and 999 as PRIORITY; the
                        ' aggregate is recomputed for each of these tests.
                        If game.HandyFunctionsObj.GetAggregatedReplacementRequest(game.editObj.UnitSelected, -1) = 0 Then
                            txt = "DISBAND"
                        End If
                        If game.HandyFunctionsObj.GetAggregatedReplacementRequest(game.editObj.UnitSelected, -1) = 999 Then
                            txt = "PRIORITY"
                        End If
                        ' The bracket shows the unit's own setting, with 999 shortened to PRIO.
                        If game.Data.UnitObj(game.editObj.UnitSelected).SOReplacementPercent = 999 Then
                            txt = txt & "(PRIO)"
                        Else
                            txt = txt & "(" & game.Data.UnitObj(game.editObj.UnitSelected).SOReplacementPercent.ToString & "%)"
                        End If
                    Else

                        txt = "RPL = " & Trim(Str(game.Data.UnitObj(game.editObj.UnitSelected).SOReplacementPercent)) & "%"
                        If game.Data.UnitObj(game.editObj.UnitSelected).SOReplacementPercent = 0 Then
                            txt = "DISBAND"
                        End If
                        If game.Data.UnitObj(game.editObj.UnitSelected).SOReplacementPercent = 999 Then
                            txt = "PRIORITY RPL"
                        End If
                    End If

                    SizeF1 = g.MeasureString(txt, game.MarcFont5)
                    n = SizeF1.Width / 2
                    DrawTextColouredMarc(g, txt, game.MarcFont5, hx + 325 + 47 - n + 5, pY + 5, Color.White, False)
                    If am = 2 Then
                        n = 0
                    Else
                        n = 6
                    End If

                    txt = "If 75% unit will only start requesting replacements if below 75%." & vbCrLf & _
                          "If 50% it will only start requesting replacements if below 50%" & vbCrLf
                    ' The disband line of the help is added only while rule 977 is below 1. This
                    ' matches the 1280 layout, which leaves out its DISBAND button under the same
                    ' rule.
                    If game.Data.RuleVar(977) < 1 Then
                        txt = txt & "If at 'DISBANDING' status it is at 0% replacement level and it will never request replacements." & vbCrLf
                    End If
                    txt = txt & "If at 'PRIORITY RPL' status it will be at 100% replacement level but get precedence above no-priority units." & vbCrLf & _
                          "The number presented is the cumulative effect of the units settings and its HQs." & vbCrLf & _
                          "The number between brackets is this units setting."

                    AddMouse(New Rectangle(hx + 325, pY, 104 + 1, 21 + 1), "REPLACEMENT PERCENTAGE", txt, n, -1)
                    pY += 25

                End If
                'interception
                If game.Data.RuleVar(428) > 0 And (game.HandyFunctionsObj.GetMaxDirectRange(game.editObj.UnitSelected, 0) > 0 Or game.HandyFunctionsObj.GetMaxArtRange(game.editObj.UnitSelected, 0) > 0) Then

                    DrawBlockGradient2(g, hx + 325, pY, 104, 21, game.MarcCol1, game.MarcCol2)
                    DrawFrame(OwnBitmap, BackBitmap, g, hx + 325, pY, 104 + 1, 21 + 1, -1, -1)
                    ' This percentage text is replaced right away by the band label chosen below.
                    txt = "INTC = " & Trim(Str(game.Data.UnitObj(game.editObj.UnitSelected).SOInterceptFire)) & "%"
                    Dim intercept As String = ""
                    ' The setting is sorted into 20-point bands from the top down. For example 65
                    ' falls through the tests for 100 and 80 and matches 60, giving "INTC IF GOOD
                    ' SHOT+"; anything below 20 reads "ALWAYS INTERCEPT".
                    If game.Data.UnitObj(game.editObj.UnitSelected).SOInterceptFire >= 100 Then
                        intercept = "NEVER INTERCEPT"
                    ElseIf game.Data.UnitObj(game.editObj.UnitSelected).SOInterceptFire >= 80 Then
                        intercept = "INTC IF TOP SHOT"
                    ElseIf game.Data.UnitObj(game.editObj.UnitSelected).SOInterceptFire >= 60 Then
                        intercept = "INTC IF GOOD SHOT+"
                    ElseIf game.Data.UnitObj(game.editObj.UnitSelected).SOInterceptFire >= 40 Then
                        intercept = "INTC IF AVG SHOT+"
                    ElseIf game.Data.UnitObj(game.editObj.UnitSelected).SOInterceptFire >= 20 Then
                        intercept = "INTC IF BAD SHOT+"
                    Else
                        intercept = "ALWAYS INTERCEPT"
                    End If
                    txt = intercept
                    DrawTextColouredMarc(g, txt, game.MarcFont5, hx + 325 - 5 + 10, pY + 5, Color.White, False)
                    If am = 2 Then
                        n = 0
                    Else
                        n = 7
                    End If
                    ' The hover region starts 5 px left of the drawn box and is 115 px wide, so it
                    ' is wider than the 105 px frame.
                    AddMouse(New Rectangle(hx + 325 - 5, pY, 109 + 6, 21 + 1), "INTERCEPT FIRE LIMITATION", "Determines if Unit will participate in Intercept Fire on moving enemy. Here the limit can be set. To save ammo or to avoid exposure you can for example order a unit to only do Intercept Fire if the shot is Excellent. Or just good... ", n, -1)
                    pY += 25
                End If

            End If
        End If

    End Sub

    ''' <summary>
    ''' Button layout used with left/right click mode. Every option is a TextButtonPartClass2 added
    ''' through AddSubPart. set_1 marks the option that matches the unit's current setting, and
    ''' forbidden_1 marks an option that cannot be chosen now.
    ''' </summary>
    Public Sub StandingOrders1280(ByVal g As Graphics)
        Dim hx As Integer = (w - 1280) / 2
        Dim pX, pY, n, am As Integer
        Dim txt, s1, s2 As String
        Dim SizeF1 As SizeF
        SizeF1 = New SizeF

        Dim wi, he, i, j As Integer

        ' The centered offset computed above is discarded, so this layout uses a fixed offset of
        ' 177 (10*16+16+1) whatever the window width.
        hx = 0

        hx += 10 * 16 + 16 + 1

        'Standing orders
        am = 0

        If game.editObj.UnitSelected > -1 Then

            If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(game.editObj.UnitSelected).Regime, game.data.turn, False) = True Then am = 2
            If game.Data.UnitObj(game.editObj.UnitSelected).Regime = game.Data.turn Or game.Data.round = 0 Then am = 1

            If am > 0 Then 'control priviledge needed

                'MOVEMENT METHOD
                If game.Data.RuleVar(484) > 0 Then

                    ' The move mode frame sits left of the max loss column, at x = 177+320-75 =
                    ' 422. It spans five 17 px rows from y = 127 down to y = 212.
                    wi = 70
                    he = 17
                    pY = 212 - he * 5
                    pX = hx + 319 + 1 - 70 - 5

                    DrawBlock(g, pX, pY, wi, he * 5, 0, 0, 0, 128)
                    txt = "MOVE MODE"
                    DrawTextColouredMarcCenter(g, txt, game.MarcFont5, pX + wi / 2, pY + 2, Color.White, False)
                    pY += he

                    ' There are two buttons, each two rows tall (34 px). Under the 17 px header
                    ' they fill the 85 px frame exactly.
                    For i = 1 To 2
                        If i = 1 Then
                            txt = "Combat"
                            s1 = "The best mode to chose if the Unit can find itself under fire at any time." & vbCrLf & _
                                "To switch to Combat Mode is free of cost."
                        End If
                        If i = 2 Then
                            txt = "March"
                            s1 = "In march mode Road Movement costs only half the AP. However if Unit is under fire in this mode it takes a heavy penalty." & vbCrLf & _
                                "To switch to March Mode costs 25AP."
                        End If

                        ' When an auto-move destination is set, its coordinates are added to the
                        ' help text of both buttons.
                        If game.Data.UnitObj(game.editObj.UnitSelected).autoMoveX > -1 Then
                            s1 = s1 + vbCrLf + "Auto-move destination: " + game.Data.UnitObj(game.editObj.UnitSelected).autoMoveX.ToString + "," + game.Data.UnitObj(game.editObj.UnitSelected).autoMoveY.ToString + "."
                        End If

                        Dim set_1, forbidden_1 As Boolean
                        set_1 = False
                        forbidden_1 = False

                        ' moveMode 0 is Combat and 1 is March; the button of the current mode is
                        ' marked as set and its help text starts with the current mode.
                        If i = 1 And game.Data.UnitObj(game.editObj.UnitSelected).moveMode = 0 Then
                            set_1 = True
                            s1 = "Unit is currently in COMBAT MODE." + vbCrLf + s1
                        End If

                        If i = 2 And game.Data.UnitObj(game.editObj.UnitSelected).moveMode = 1 Then
                            set_1 = True
                            s1 = "Unit is currently in MARCH MODE." + vbCrLf + s1
                        End If


                        ' Switching to March needs at least 25 AP on the lowest check. It is not
                        ' blocked when March is already the current mode.
                        If i = 2 And game.HandyFunctionsObj.GetLowestAp(game.editObj.UnitSelected, False) < 25 And set_1 = False Then
                            forbidden_1 = True
                            s1 = "You do not have the required 25AP to switch to March Mode."
                        End If

                        ' This check comes last, so its message replaces any earlier help text;
                        ' both buttons of an attached unit are blocked.
                        If game.Data.UnitObj(game.editObj.UnitSelected).attachedTo > -1 Then
                            forbidden_1 = True
                            s1 = "You cannot change the move mode of attached (transported) Units."
                        End If

                        ' Both branches build the same button; only the last AddSubPart argument
                        ' differs, 0 for a blocked option and 1 otherwise.
                        If forbidden_1 = True Then

                            SOmode(i) = AddSubPart(New TextButtonPartClass2(2, txt, wi, s1, BackBitmap, pX, pY, forbidden_1, set_1, he * 2, 13, Nothing), pX, pY, wi, he * 2, 0)
                        Else
                            SOmode(i) = AddSubPart(New TextButtonPartClass2(2, txt, wi, s1, BackBitmap, pX, pY, forbidden_1, set_1, he * 2, 13, Nothing), pX, pY, wi, he * 2, 1)

                        End If
                        pY += he * 2
                    Next

                End If

                'Max loss frame
                wi = 70
                ' The max loss frame is at x = 497 and also covers y = 127 to 212, with a header
                ' and four rows.
                he = 17
                pY = 212 - he * 5
                pX = hx + 319 + 1

                DrawBlock(g, pX, pY, wi, he * 5, 0, 0, 0, 128)
                txt = "MAX LOSS"
                DrawTextColouredMarcCenter(g, txt, game.MarcFont5, pX + wi / 2, pY + 2, Color.White, False)
                pY += he
                ' There are four retreat options, 100, 75, 50 and 25. An option is marked when 100
                ' - SODefendPercent equals it, so SODefendPercent 50 marks the 50% button; any
                ' other stored value marks none.
                For i = 1 To 4
                    If i = 1 Then j = 100
                    If i = 2 Then j = 75
                    If i = 3 Then j = 50
                    If i = 4 Then j = 25

                    Dim set_1, forbidden_1 As Boolean
                    set_1 = False
                    forbidden_1 = False

                    If 100 - (game.Data.UnitObj(game.editObj.UnitSelected).SODefendPercent) = j Then set_1 = True
                    txt = j.ToString & "%"
                    s1 = "Retreat at " & j.ToString & "% losses/retreats suffered."

                    SOretr(i) = AddSubPart(New TextButtonPartClass2(2, txt, wi, s1, BackBitmap, pX, pY, forbidden_1, set_1, he, 13, Nothing), pX, pY, wi, he, 1)
                    pY += he
                Next

                'Max supply request frame
                pY = 212 - he * 5
                ' The supply column is at x = 177+319+70+9 = 575, just right of max loss.
                pX = hx + 319 + wi + 4 + 5

                ' This frame is four rows: a header and three options.
                DrawBlock(g, pX, pY, wi, he * 4, 0, 0, 0, 128)
                txt = "SUPPLY LIM."
                DrawTextColouredMarcCenter(g, txt, game.MarcFont5, pX + wi / 2, pY + 2, Color.White, False)
                pY += he
                For i = 1 To 3
                    If i = 1 Then j = 100
                    If i = 2 Then j = 75
                    If i = 3 Then j = 50

                    'wanted (practical) level
                    Dim sup As Integer = game.HandyFunctionsObj.GetAggregatedSupplyRequest(game.editObj.UnitSelected, j)

                    Dim set_1, forbidden_1 As Boolean
                    set_1 = False
                    forbidden_1 = False

                    'showing level when different percentages are used to set supply distribution from HQ to subordinates
                    If game.Data.UnitObj(game.editObj.UnitSelected).SOSupReqPercent = j Then set_1 = True
                    txt = sup.ToString & "%"
                    s1 = "Unit only allowed to receive " & sup.ToString & "% of supplies requested."

                    SOsup(i) = AddSubPart(New TextButtonPartClass2(2, txt, wi, s1, BackBitmap, pX, pY, forbidden_1, set_1, he, 13, Nothing), pX, pY, wi, he, 1)
                    pY += he
                Next

                'Max repl frame
                If game.Data.RuleVar(337) > 0 And game.HandyFunctionsObj.HasUnitNavySF(game.editObj.UnitSelected) = False Then

                    ' The replacement frame shares the supply column but starts at y = 5. Seven
                    ' rows end at y = 124, just above the supply frame at 127.
                    pY = 5
                    pX = hx + 319 + wi + 4 + 5

                    DrawBlock(g, pX, pY, wi, he * 7, 0, 0, 0, 128)
                    txt = "REPL.LIM."
                    DrawTextColouredMarcCenter(g, txt, game.MarcFont5, pX + wi / 2, pY + 2, Color.White, False)
                    pY += he
                    For i = 1 To 6
                        ' Among the six candidates, 999 stands for priority and 0 for disbanding.
                        If i = 1 Then j = 999
                        If i = 2 Then j = 100
                        If i = 3 Then j = 75
                        If i = 4 Then j = 50
                        If i = 5 Then j = 25
                        If i = 6 Then j = 0

                        'wanted (practical) level
                        Dim sup As Integer = game.HandyFunctionsObj.GetAggregatedReplacementRequest(game.editObj.UnitSelected, j)

                        Dim set_1, forbidden_1 As Boolean
                        set_1 = False
                        forbidden_1 = False

                        'showing level when different percentages are used to set replacement distribution from HQ to subordinates
                        If game.Data.UnitObj(game.editObj.UnitSelected).SOReplacementPercent = j Then set_1 = True
                        txt = sup.ToString & "%"
                        ' The label is forced to PRIO or DISBAND either by button position or by
                        ' the sentinel values 999 and 0 coming back from the aggregate.
                        If i = 1 Or sup = 999 Then
                            txt = "PRIO"
                        End If
                        If i = 6 Or sup = 0 Then
                            txt = "DISBAND"
                        End If
                        s1 = "Unit only receives Replacement Troops if strength drops belows " & sup.ToString & "% of its ideal TOE."
                        If i = 1 Then
                            s1 = "Units receives replacements before all non-priority Units. If strength drops belows 100% of its ideal TOE."
                        End If
                        If i = 6 Then
                            s1 = "Disband the unit by returning the troops to higher HQ."
                        End If

                        ' When rule 977 is 1 or more, the sixth (DISBAND) button is skipped, so
                        ' SOrepl(6) is not assigned in this call and the last row of the frame
                        ' stays empty.
                        If game.Data.RuleVar(977) < 1 Or i < 6 Then
                            SOrepl(i) = AddSubPart(New TextButtonPartClass2(2, txt, wi, s1, BackBitmap, pX, pY, forbidden_1, set_1, he, 13, Nothing), pX, pY, wi, he, 1)
                            pY += he
                        End If
                    Next
                End If

                'Interception limit frame
                If True Then
                    ' The intercept fire frame sits above max loss in the same column and runs
                    ' from y = 5 to 124; its header is drawn even when no buttons follow.
                    pY = 5
                    pX = hx + 319 + 1

                    DrawBlock(g, pX, pY, wi, he * 7, 0, 0, 0, 128)
                    txt = "INTC.FIRE"
                    DrawTextColouredMarcCenter(g, txt, game.MarcFont5, pX + wi / 2, pY + 2, Color.White, False)

                    pY += he
                    If game.Data.RuleVar(428) > 0 And (game.HandyFunctionsObj.GetMaxDirectRange(game.editObj.UnitSelected, 0) > 0 Or game.HandyFunctionsObj.GetMaxArtRange(game.editObj.UnitSelected, 0) > 0) Then

                        ' The loop counts down, so "Always" (index 6) is the top button and
                        ' "Never" (index 1) is the bottom one, while each SOintercept index keeps
                        ' its own threshold.
                        For i = 6 To 1 Step -1
                            If i = 1 Then j = 100 : txt = "Never" : s2 = txt
                            If i = 2 Then j = 80 : txt = "Top Shots" : s2 = "Top"
                            If i = 3 Then j = 60 : txt = "Good Shots" : s2 = "Good+"
                            If i = 4 Then j = 40 : txt = "Avg Shots" : s2 = "Avg+"
                            If i = 5 Then j = 20 : txt = "Bad Shots" : s2 = "Bad+"
                            If i = 6 Then j = 0 : txt = "Always" : s2 = txt

                            Dim sup As Integer = game.HandyFunctionsObj.GetAggregatedSupplyRequest(game.editObj.UnitSelected, j)

                            Dim set_1, forbidden_1 As Boolean
                            set_1 = False
                            forbidden_1 = False

                            ' A button is marked only on an exact match with 0, 20, 40, 60, 80 or
                            ' 100. A stored value such as 65 marks no button, unlike the banded
                            ' text in StandingOrders.
                            If game.Data.UnitObj(game.editObj.UnitSelected).SOInterceptFire = j Then set_1 = True
                            s1 = "Unit is allowed to use Intercept Fire if it concerns '" + txt + "' or better. Which means it has to have at least " + j.ToString + "% effectiveness of its weapon."
                            If i = 1 Then s1 = "Unit is forbidden to use Intercept Fire."
                            If i = 6 Then s1 = "Unit is always allowed to use Intercept Fire."

                            ' The button caption is the short form s2, while the longer txt only
                            ' appears in the help text.
                            SOintercept(i) = AddSubPart(New TextButtonPartClass2(2, s2, wi, s1, BackBitmap, pX, pY, forbidden_1, set_1, he, 13, Nothing), pX, pY, wi, he, 1)
                            pY += he
                        Next

                    Else

                        ' A unit without ranged weapons gets a two-line grey note in place of
                        ' buttons.
                        txt = "No ranged"
                        DrawTextColouredMarcCenter(g, txt, game.MarcFont5, pX + wi / 2, pY + 2 + he * 2, Color.LightGray, False)
                        txt = "weapons"
                        DrawTextColouredMarcCenter(g, txt, game.MarcFont5, pX + wi / 2, pY + 2 + he * 3, Color.LightGray, False)

                    End If

                End If

            Else
                'non-friendly unit
                pY = 5
                pX = hx + 319 + 1

                ' When am is 0, a single dark block covering both columns says that the unit is
                ' not friendly, and no buttons are added.
                DrawBlock(g, pX, pY, 145, 205, 0, 0, 0, 128)
                txt = "Non-Friendly"
                DrawTextColouredMarcCenter(g, txt, game.MarcFont5, pX + 75, 85 + 5, Color.LightGray, False)
                txt = "Unit"
                DrawTextColouredMarcCenter(g, txt, game.MarcFont5, pX + 75, 100 + 5, Color.LightGray, False)
            End If

        End If


    End Sub

End Class
