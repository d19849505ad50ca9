' Draws two panels of the play window onto a supplied Graphics surface and registers a hover or
' click region with AddMouse beside most items it draws. OfficerTab1280 works on the selected unit
' only when it may be seen in full and has a historical officer. It shows the staff ratios, the
' computed combat bonus and the officer portrait. Next to these it shows either the officer's
' description or a strip of preference icons, followed by the officer's hand cards, with the
' hovered card read from the cardhover field. CombatTab shows the visible units in the target hex
' and the units in EditObj.TempUnitList, but hands over to CombatTab1280 when rule 701 is on and
' left/right click mode is active. Both methods read all their data from the shared game object
' and draw their frames against OwnBitmap and BackBitmap.
Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass
    ''' <summary>
    ''' Draws nothing unless a unit is selected, tog.x ends above 1 and the unit has a historical
    ''' entry. Fixed pixel offsets are relative to x_ofs = 650.
    ''' </summary>
    Public Sub OfficerTab1280(ByVal g As Graphics)
        Dim counter As Integer
        Dim i As Integer
        Dim dText As String
        Dim nText As SizeF
        nText = New System.Drawing.SizeF
        Dim staff As Integer
        Dim troops As Integer
        Dim ratio As Integer
        Dim officerstaffratio As Integer
        Dim tog As Coordinate
        Dim rbonus As Integer
        Dim staffcombatmod As Integer
        Dim x_ofs As Integer = 650
        Dim unr As Integer
        Dim hisNr As Integer
        Dim shownvar As Boolean
        Dim moveblock As Integer
        Dim anicount As Integer
        Dim temprowneeded As Integer
        Dim marky As Integer
        Dim haspreference As Boolean
        Dim xgap As Integer
        Dim moneyblockxleft As Integer
        Dim marknewblock As Integer
        Dim visiblecards As Integer
        Dim cardsdisplay As Integer
        Dim selectedcard As Integer
        Dim selectedcardpos As Boolean
        Dim varcounter As Integer
        Dim paintbitmap As Bitmap
        Dim TA As TextAreaClass2
        ' UnitSelected is -1 when no unit is selected. hisNr stays -1 in that case, which later
        ' blocks all drawing.
        unr = game.EditObj.UnitSelected
        hisNr = -1
        If unr > -1 Then hisNr = game.Data.UnitObj(unr).Historical
        If unr > -1 Then
            ' The player's own units, round 0 and fog of war off all count as full visibility (3).
            ' Any other unit takes its level from recon minus hide for the current turn's regime.
            If game.Data.UnitObj(unr).Regime = game.Data.Turn Or (game.Data.Round = 0 Or game.Data.FOWOn = False) Then
                tog.x = 3
            Else
                tog = game.HandyFunctionsObj.GetReconMinusHide(unr, game.Data.Turn, False)
            End If
        Else
            tog.x = 3
        End If
        If tog.x > 1 AndAlso hisNr > -1 Then
            ' A negative CommanderSpriteID means there is no portrait officer. That branch draws
            ' only the staff-to-troops box, 159 pixels higher than the full layout places it.
            If game.Data.HistoricalUnitObj(hisNr).CommanderSpriteID < 0 Then
                staff = game.HandyFunctionsObj.GetStaffPoints(unr)
                troops = game.HandyFunctionsObj.GetStaffNeeded(unr)
                ' Forcing troops to at least 1 keeps every staff / troops division below from
                ' dividing by zero when the unit needs no staff.
                If troops = 0 Then
                    troops = 1
                End If
                DrawMod.DrawBlockGradient2(g, x_ofs + 5, 349 - 159, 79, 20, game.BradatroCol1, game.BradatroCol2)
                DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, x_ofs + 5, 350 - 159, 80, 19, -1, -1)
                ' The ratio is rounded to two places, so 30 staff over 40 troops shows as .75,
                ' since Str drops the leading zero and Trim removes its sign space.
                dText = Trim(Str(Math.Round(staff / troops, 2)))
                DrawMod.DrawTextColouredBradatro(g, "S:T = " & dText, game.BradatroFont5, x_ofs + 10, 354 - 159, Color.White, False)
                AddMouse(New Rectangle(x_ofs + 10, 350 - 159, 80, 20), "STAFF : TROOPS RATIO", "If above 1 there is a full staff complement." & Chr(13) & Chr(10) & "If below 1 there is not enough staff" & Chr(13) & Chr(10) & "to command all troops. see details tab.", -1, -1)
            Else
                staff = game.HandyFunctionsObj.GetStaffPoints(unr)
                troops = game.HandyFunctionsObj.GetStaffNeeded(unr)
                If troops = 0 Then
                    troops = 1
                End If
                ratio = 40 * (staff / troops)
                If ratio > 80 Then
                    ratio = 80
                End If
                officerstaffratio = game.Data.HistoricalUnitObj(hisNr).StaffSize
                ratio = 40 * (officerstaffratio / troops)
                If ratio > 80 Then
                    ratio = 80
                End If
                ' rbonus is the officer's CombatMod, scaled down when troops exceed the officer's
                ' StaffSize. For example, CombatMod 20, StaffSize 30 and troops 40 give 20 * 0.75
                ' = 15. HQ types 6 and up get 0 when rule 927 is set.
                If game.Data.UnitObj(unr).Historical > -1 Then
                    If game.Data.HistoricalUnitObj(hisNr).StaffSize > 0 Then
                        If game.Data.HistoricalUnitObj(hisNr).Type < 6 Or game.Data.RuleVar(927) = 0 Then
                            If troops > game.Data.HistoricalUnitObj(hisNr).StaffSize Then
                                rbonus = game.Data.HistoricalUnitObj(hisNr).CombatMod * Math.Min(1, game.Data.HistoricalUnitObj(hisNr).StaffSize / troops)
                            Else
                                rbonus = game.Data.HistoricalUnitObj(hisNr).CombatMod
                            End If
                        Else
                            rbonus = 0
                        End If
                    End If
                End If
                Dim TotalPoints As Integer
                TotalPoints = 0
                Dim xppoints As Integer : xppoints = 0
                ' Sums staff points over every subformation. xppoints weights each one by Xp/100,
                ' by its type's StaffCombatMod and by the capped staff/troops ratio. Each addition
                ' is rounded to Integer as it accumulates.
                If game.Data.UnitObj(unr).SFCount > -1 Then
                    For counter = 0 To game.Data.UnitObj(unr).SFCount
                        TotalPoints = TotalPoints + (game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(counter)).Type).StaffPts * game.Data.SFObj(game.Data.UnitObj(unr).SFList(counter)).Qty)
                        xppoints = xppoints + game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(counter)).Type).StaffPts * game.Data.SFObj(game.Data.UnitObj(unr).SFList(counter)).Qty * (game.Data.SFObj(game.Data.UnitObj(unr).SFList(counter)).Xp / 100) * game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(counter)).Type).StaffCombatMod * Math.Min(1, staff / troops)
                    Next
                End If
                Dim staffbonus As Integer
                If TotalPoints > 0 Then
                    ' staffbonus is the XP-weighted share in percent. For example, xppoints 4 of
                    ' TotalPoints 20 gives 20.
                    staffbonus = 100 * (xppoints / TotalPoints)
                Else
                    staffbonus = 0
                End If
                Dim combatbonus As Integer
                ' The officer skill multiplies only the XP part. Continuing the example, 20 *
                ' 115/100 gives 23.
                combatbonus = staffbonus * ((100 + rbonus) / 100)
                ' The base bonus is rule 140 times 100, scaled by the staff ratio capped at 1.
                ' With rule 140 at 0.1 and a ratio of 0.75, CInt(7.5) rounds to 8, so combatbonus
                ' becomes 23 + 8 = 31.
                staffbonus = staffbonus + CInt(100 * game.Data.RuleVar(140) * Math.Min(1, staff / troops))
                staffcombatmod = game.HandyFunctionsObj.GetStaffCombatMod(unr)
                combatbonus = combatbonus + CInt(100 * game.Data.RuleVar(140) * Math.Min(1, staff / troops))
                ' Positive values get an explicit plus sign. Zero and negative values are shown as
                ' is, and negatives already carry their minus from Str.
                If combatbonus > 0 Then
                    DrawMod.DrawTextColouredBradatro(g, "+" + Trim(Str(combatbonus)) + "%", game.BradatroFont12, x_ofs + 5, 479 - 376, Color.White, False)
                Else
                    DrawMod.DrawTextColouredBradatro(g, "" + Trim(Str(combatbonus)) + "%", game.BradatroFont12, x_ofs + 5, 479 - 376, Color.White, False)
                End If
                Dim modstaffbonus As Integer
                ' Removes the base bonus again so the tooltip can show the XP part (modstaffbonus)
                ' and its skill-scaled form (modstaffbonus2) on their own lines.
                modstaffbonus = staffbonus - CInt(100 * game.Data.RuleVar(140) * Math.Min(1, staff / troops))
                Dim modstaffbonus2 As Integer
                modstaffbonus2 = ((100 + rbonus) / 100) * (staffbonus - CInt(100 * game.Data.RuleVar(140) * Math.Min(1, staff / troops)))
                ' With rule 976 below 1, the tooltip wording depends on officer type, and the
                ' political value and officer-to-staff boxes are drawn further down.
                If game.Data.RuleVar(976) < 1 Then
                    ' Type below 6, or rule 927 off, gets the officer text that mentions the skill
                    ' increase. Otherwise the HQ text explains that higher-level officers give no
                    ' combat bonus.
                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).Type < 6 Or game.Data.RuleVar(927) = 0 Then
                        AddMouse(New Rectangle(x_ofs + 5, 479 - 376, 80, 30), "", "Total combat bonus for units" & Chr(13) & Chr(10) & "under direct command of this officer." & Chr(13) & Chr(10) & "Base bonus for full staff complement: " & Trim(Str(CInt(100 * game.Data.RuleVar(140) * Math.Min(1, staff / troops)))) & "%." & Chr(13) & Chr(10) & "Staff bonus (based on staff XP) is: " & Trim(Str(modstaffbonus)) & "%. " & Chr(13) & Chr(10) & "Staff bonus is increased with " & Trim(Str(rbonus)) & "% for officer skill." & Chr(13) & Chr(10) & "Resulting in a modified staff bonus of " & Trim(Str(modstaffbonus2)) & "%." & Chr(13) & Chr(10) & "Base bonus and modified staff bonus are added up. " & Chr(13) & Chr(10) & "And results in " & Trim(Str(combatbonus)) & "% total bonus.", -1, -1)
                    Else
                        AddMouse(New Rectangle(x_ofs + 5, 479 - 376, 80, 30), "", "Total combat bonus for units" & Chr(13) & Chr(10) & "under direct command of this HQ." & Chr(13) & Chr(10) & "Keep in mind that officers in HQs above the lowest level do not give any combat bonus." & Chr(13) & Chr(10) & "Base bonus for full staff complement: " & Trim(Str(CInt(100 * game.Data.RuleVar(140) * Math.Min(1, staff / troops)))) & "%." & Chr(13) & Chr(10) & "Staff bonus (based on staff XP) is: " & Trim(Str(modstaffbonus)) & "%. " & Chr(13) & Chr(10) & "Base bonus and staff bonus are added up. " & Chr(13) & Chr(10) & "And results in " & Trim(Str(combatbonus)) & "% total bonus.", -1, -1)
                    End If
                Else
                    AddMouse(New Rectangle(x_ofs + 5, 479 - 376, 80, 30), "", "Total combat bonus for units" & Chr(13) & Chr(10) & "under direct command of this officer." & Chr(13) & Chr(10) & "Base bonus for full staff complement: " & Trim(Str(CInt(100 * game.Data.RuleVar(140) * Math.Min(1, staff / troops)))) & "%." & Chr(13) & Chr(10) & "Staff bonus (based on staff XP) is: " & Trim(Str(modstaffbonus)) & "%. " & Chr(13) & Chr(10) & "Base bonus and modified staff bonus are added up. " & Chr(13) & Chr(10) & "And results in " & Trim(Str(combatbonus)) & "% total bonus.", -1, -1)
                End If
                If game.Data.RuleVar(976) < 1 Then
                    DrawMod.DrawBlockGradient2(g, x_ofs + 5, 140, 79, 20, game.BradatroCol1, game.BradatroCol2)
                    DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, x_ofs + 5, 141, 80, 19, -1, -1)
                    dText = game.Data.HistoricalUnitObj(hisNr).PP.ToString
                    DrawMod.DrawTextColouredBradatro(g, "POL = " & dText, game.BradatroFont5, x_ofs + 10, 145, Color.White, False)
                    AddMouse(New Rectangle(x_ofs + 10, 141, 80, 20), "POLITICAL VALUE", "A negative political value is the cost in PP to replace this officer." & Chr(13) & Chr(10) & "A positive political value is the cost to appoint the officer.", -1, -1)
                    DrawMod.DrawBlockGradient2(g, x_ofs + 5, 165, 79, 20, game.BradatroCol1, game.BradatroCol2)
                    DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, x_ofs + 5, 166, 80, 19, -1, -1)
                    ' O:S divides the officer's StaffSize by the staff points actually present.
                    ' Values above 1 mean spare command capacity.
                    dText = Trim(Str(Math.Round(game.Data.HistoricalUnitObj(hisNr).StaffSize / staff, 2)))
                    DrawMod.DrawTextColouredBradatro(g, "O:S = " & dText, game.BradatroFont5, x_ofs + 10, 170, Color.White, False)
                    AddMouse(New Rectangle(x_ofs + 10, 166, 80, 20), "OFFICER : STAFF RATIO", "If above 1 the officer can command more staff without penalty." & Chr(13) & Chr(10) & "If below 1 the officer has to much staff for his ability." & Chr(13) & Chr(10) & "Maximum staff points officer can command = " & Trim(Str(game.Data.HistoricalUnitObj(hisNr).StaffSize)) & "." & Chr(13) & Chr(10) & "Current staff points under command = " & Trim(Str(staff)), -1, -1)
                End If
                DrawMod.DrawBlockGradient2(g, x_ofs + 5, 190, 79, 20, game.BradatroCol1, game.BradatroCol2)
                DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, x_ofs + 5, 191, 80, 19, -1, -1)
                dText = Trim(Str(Math.Round(staff / troops, 2)))
                DrawMod.DrawTextColouredBradatro(g, "S:T = " & dText, game.BradatroFont5, x_ofs + 10, 195, Color.White, False)
                AddMouse(New Rectangle(x_ofs + 10, 191, 80, 20), "STAFF : TROOPS RATIO", "If above 1.0 ratio the minimum staff complement is present." & Chr(13) & Chr(10) & "If below 1.0 there is not enough staff to command all troops. see details tab.", -1, -1)
                ' The portrait region uses click code 50, the same code the officer info region
                ' uses to open full stats.
                DrawMod.DrawOfficer(g, hisNr, x_ofs, 5, 95, 105)
                AddMouse(New Rectangle(x_ofs, 5, 95, 105), "OFFICER PORTRAIT", "Click to get full stats and biography", 50, -1)
                haspreference = False
                ' First pass: haspreference becomes true if at least one preference variable has
                ' an icon (NATO or small picture) and is not hidden by the two filters repeated in
                ' the drawing loop below.
                For i = 0 To game.Data.HistoricalUnitObj(hisNr).HisVarCount
                    If game.Data.HistoricalUnitObj(hisNr).HisVarCount >= i Then
                        If game.Data.HistoricalUnitObj(hisNr).HisVarNato(i) > 0 Or game.Data.HistoricalUnitObj(hisNr).HisVarSmall(i) > -1 Then
                            shownvar = True
                            If game.Data.HistoricalUnitObj(hisNr).HisVarType(i) <= 99 Then
                                ' Types up to 99 are hidden when TempString(1400 + type) is "1".
                                If game.Data.TempString(1400 + game.Data.HistoricalUnitObj(hisNr).HisVarType(i)) = "1" Then
                                    shownvar = False
                                End If
                            End If
                            If game.Data.HistoricalUnitObj(hisNr).HisVarSmall(i) > -1 Then
                                ' Small pictures whose name contains "trans." are never shown as
                                ' preference icons.
                                If InStr(game.Data.SmallPicName(game.Data.HistoricalUnitObj(hisNr).HisVarSmall(i)), "trans.") > 0 Then
                                    shownvar = False
                                End If
                            End If
                            If shownvar Then
                                haspreference = True
                            End If
                        End If
                    End If
                Next
                ' For Product below 4, a nonzero GetVisibleHisVar result also counts as having
                ' preferences, even when no icon passed the scan.
                If game.Data.Product < 4 And game.HandyFunctionsObj.GetVisibleHisVar(hisNr) Then
                    haspreference = True
                End If
                ' Width available for the icon and card rows. It is 465 at 1280 pixels and grows
                ' by one pixel per extra pixel of screen width.
                marknewblock = 465 + (Math.Max(0, game.ScreenWidth - 1280))
                ' Shows the description text when rule 879 is off, no variables are visible, or
                ' nothing passed the scan. Otherwise it shows the icon strip with the name moved
                ' right to x_ofs + 365.
                If game.Data.RuleVar(879) < 1 Or game.HandyFunctionsObj.GetVisibleHisVar(hisNr) < 1 Or haspreference = False Then
                    dText = (Chr(13) & Chr(10) & Chr(13) & Chr(10))
                    dText = dText & (game.Data.HistoricalUnitObj(hisNr).Descript)
                    ' The two leading line breaks push the description below the commander name
                    ' that is drawn over the same area.
                    TA = New TextAreaClass2(game, 340, 5, game.BradatroFont13, dText, 12, BackBitmap, x_ofs + 110, -7, True, False, 0, False, 0, 0, 0, 0, True, False, False, True, False)
                    paintbitmap = TA.Paint()
                    DrawMod.DrawSimple(g, paintbitmap, x_ofs + 110, -7)
                    AddMouse(New Rectangle(x_ofs + 105, 5, 280, 100), "OFFICER INFO", "Click to get full stats and biography", 50, -1)
                    DrawMod.DrawTextColouredBradatro(g, game.Data.HistoricalUnitObj(hisNr).CommanderName, game.BradatroFont6, x_ofs + 125, 15, Color.White, False)
                Else
                    TA = New TextAreaClass2(game, Math.Min(600, marknewblock), 2, game.BradatroFont13, "", 8, BackBitmap, x_ofs + 110, -2, True, False, 0, False, 0, 0, 0, 0, True, False, False, True, False)
                    paintbitmap = TA.Paint()
                    DrawMod.DrawSimple(g, paintbitmap, x_ofs + 110, -2)
                    AddMouse(New Rectangle(x_ofs + 105, 5, Math.Min(600, marknewblock), 45), "OFFICER INFO", "Click to get full stats and biography", 50, -1)
                    DrawMod.DrawTextColouredBradatro(g, game.Data.HistoricalUnitObj(hisNr).CommanderName, game.BradatroFont6, x_ofs + 365, 15, Color.White, False)
                    ' moveblock lifts the icon strip 42 pixels. marky is the running x offset of
                    ' the next icon, starting at 110.
                    moveblock = -42
                    anicount = 0
                    marky = 110
                    ' Each drawn icon advances marky by 35, so at most nine icons fit before marky
                    ' reaches 425. Skipped variables advance only varcounter.
                    While marky < 110 + 315
                        If game.Data.HistoricalUnitObj(hisNr).HisVarCount >= varcounter Then
                            shownvar = True
                            If game.Data.HistoricalUnitObj(hisNr).HisVarType(varcounter) <= 99 Then
                                If game.Data.TempString(1400 + game.Data.HistoricalUnitObj(hisNr).HisVarType(varcounter)) = "1" Then
                                    shownvar = False
                                End If
                            End If
                            If game.Data.HistoricalUnitObj(hisNr).HisVarSmall(varcounter) > -1 Then
                                If InStr(game.Data.SmallPicName(game.Data.HistoricalUnitObj(hisNr).HisVarSmall(varcounter)), "trans.") > 0 Then
                                    shownvar = False
                                End If
                            End If
                            If shownvar And (game.Data.HistoricalUnitObj(hisNr).HisVarNato(varcounter) > 0 Or game.Data.HistoricalUnitObj(hisNr).HisVarSmall(varcounter) > -1) Then
                                DrawMod.DrawBlockGradient2(g, x_ofs + marky + 35, 51 + moveblock, 2, 41, game.BradatroCol3, game.BradatroCol2)
                                dText = Trim(Str(game.Data.HistoricalUnitObj(hisNr).HisVarValue(varcounter)))
                                nText = g.MeasureString(dText, game.BradatroFont8b)
                                ' Centres the value text on the icon slot. The same left edge is
                                ' used for the icon bitmap and its hover region.
                                moneyblockxleft = x_ofs + marky + 18 - (nText.Width / 2)
                                DrawMod.DrawTextColouredBradatro(g, dText, game.BradatroFont8b, moneyblockxleft, 73 + moveblock, Color.White, False)
                                If game.Data.HistoricalUnitObj(hisNr).HisVarSmall(varcounter) > -1 Then
                                    paintbitmap = BitmapStore.GetBitmap(game.Data.SmallPicNr(game.Data.HistoricalUnitObj(hisNr).HisVarSmall(varcounter)), 0)
                                    DrawMod.DrawSimple(g, paintbitmap, moneyblockxleft, 54 + moveblock)
                                Else
                                    ' NATO indexes at or above the upper bound of game.NATO are
                                    ' skipped, leaving only the value text.
                                    If game.Data.HistoricalUnitObj(hisNr).HisVarNato(varcounter) < UBound(game.NATO) Then
                                        paintbitmap = BitmapStore.GetBitmap(game.NATO(game.Data.HistoricalUnitObj(hisNr).HisVarNato(varcounter)), 0)
                                        DrawMod.DrawSimple(g, paintbitmap, moneyblockxleft, 54 + moveblock)
                                    End If
                                End If
                                ' The tooltip text comes from TempString(1200 + type) and is
                                ' registered only for the player's own regime's units.
                                If game.Data.Turn = game.Data.UnitObj(unr).Regime Then
                                    AddMouse(New Rectangle(moneyblockxleft, 54 + moveblock, 35, 50), "", game.Data.TempString(1200 + game.Data.HistoricalUnitObj(hisNr).HisVarType(varcounter)), -1, -1)
                                End If
                                marky = marky + 35
                                anicount = anicount + 1
                            End If
                        Else
                            ' Running past HisVarCount ends the loop by pushing marky to its
                            ' limit.
                            marky = 110 + 315
                        End If
                        varcounter = varcounter + 1
                    End While
                    marky = 110
                End If
                TA = Nothing
                ' Cards are shown for the player's own or allied units, when fog of war is off, or
                ' in round 0.
                visiblecards = 0
                If game.Data.FOWOn = False Then
                    visiblecards = 1
                End If
                If unr > -1 Then
                    If game.Data.Turn = game.Data.UnitObj(unr).Regime Then
                        visiblecards = 1
                    End If
                    If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.UnitObj(unr).Regime, False) Then
                        visiblecards = 1
                    End If
                End If
                If unr = -1 Then
                    visiblecards = 1
                End If
                If game.Data.Round = 0 Then
                    visiblecards = 1
                End If
                cardsdisplay = game.Data.HistoricalUnitObj(hisNr).HandCardCounter + 1
                ' Spreads the cards over the available width, with at most 107 pixels between
                ' them. For example, 465 pixels and 8 cards gives 58, so the 105-pixel cards
                ' overlap.
                xgap = marknewblock / Math.Max(1, cardsdisplay)
                If xgap > 107 Then
                    xgap = 107
                End If
                If visiblecards = 1 Then
                    selectedcard = -1
                    selectedcardpos = False
                    ' cardhover encodes the hover: 5000 + n is hand card n and 7000 + n is deck
                    ' card n. A hand index past the last card is clamped to the last one and
                    ' written back to the field. Values below 5000 select nothing.
                    If cardhover < 7000 Then
                        If cardhover - 5000 > game.Data.HistoricalUnitObj(hisNr).HandCardCounter Then
                            cardhover = game.Data.HistoricalUnitObj(hisNr).HandCardCounter + 5000
                        End If
                        If cardhover >= 5000 Then
                            selectedcard = game.Data.HistoricalUnitObj(hisNr).HandCard(cardhover - 5000)
                        End If
                    Else
                        selectedcard = game.Data.HistoricalUnitObj(hisNr).DeckCard(cardhover - 7000)
                        selectedcardpos = True
                    End If
                    ' Draws at most 16 cards (indexes 0 to 15), even if the hand holds more.
                    temprowneeded = Math.Min(15, game.Data.HistoricalUnitObj(hisNr).HandCardCounter)
                    anicount = x_ofs + 110
                    marky = 64
                    For counter = 0 To temprowneeded
                        Dim skipdraw As Boolean
                        skipdraw = False
                        ' Compares card IDs, not positions, so every hand card equal to the
                        ' selected one is drawn dimmed at 0.2 colour strength.
                        If selectedcard = game.Data.HistoricalUnitObj(hisNr).HandCard(counter) Then
                            skipdraw = True
                        End If
                        If skipdraw Then
                            paintbitmap = game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.UnitObj(unr).Regime, game.Data.HistoricalUnitObj(hisNr).HandCard(counter), -1, 2, False, 0)
                            DrawMod.Draw(g, paintbitmap, anicount, marky, 0.2, 0.2, 0.2, 1)
                        Else
                            paintbitmap = game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.UnitObj(unr).Regime, game.Data.HistoricalUnitObj(hisNr).HandCard(counter), -1, 2, False, 0)
                            DrawMod.DrawSimple(g, paintbitmap, anicount, marky)
                        End If
                        ' Click code 5000 + counter uses the same encoding as cardhover, so
                        ' hovering or clicking maps back to this card index.
                        AddMouse(New Rectangle(anicount, marky, 105, 147), "HAND CARD", game.Data.ActionCardObj(game.Data.HistoricalUnitObj(hisNr).HandCard(counter)).Title & Chr(13) & Chr(10) & "Click it to select it.", 5000 + counter, -1)
                        anicount = anicount + xgap
                    Next
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses a 1024-pixel-based layout centred on the window width.
    ''' </summary>
    Public Sub CombatTab(ByVal g As System.Drawing.Graphics)
        If game.Data.RuleVar(701) > 0 And (game.EditObj.useLeftRightClickMode = True) Then
            CombatTab1280(g)
            Exit Sub
        End If
        Dim counter As Integer
        Dim nText As SizeF
        nText = New System.Drawing.SizeF
        Dim ypos As Integer
        Dim xpos As Integer
        Dim unr As Integer
        Dim numdrawn As Integer
        Dim terrain As Integer
        Dim terrainpicinfo As Integer
        Dim nat As Integer
        Dim units As Integer
        Dim selected As Boolean
        Dim centrebase As Integer
        Dim target As Integer
        Dim ntarget As Integer
        ' For example, w = 1280 gives 580 + 128 = 708 as the left anchor of both unit boxes.
        centrebase = 580 + (Me.w - 1024) / 2
        target = 0
        DrawMod.DrawTextColouredBradatro(g, "TARGET", game.BradatroFont4, centrebase - 90, 35, Color.White, False)
        DrawMod.DrawTextColouredBradatro(g, "HEX", game.BradatroFont4, centrebase - 80, 55, Color.White, False)
        DrawMod.DrawTextColouredBradatro(g, "ATTACKING", game.BradatroFont4, centrebase - 105, 140, Color.White, False)
        DrawMod.DrawTextColouredBradatro(g, "UNITS", game.BradatroFont4, centrebase - 85, 160, Color.White, False)
        terrain = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).LandscapeType
        terrainpicinfo = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).SpriteNr
        ntarget = -1
        ' First pass counts only the units the current turn can see. ntarget ends at count - 1 and
        ' stays -1 when no unit is visible.
        units = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).UnitCounter
        For counter = 0 To units
            unr = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).UnitList(counter)
            If game.HandyFunctionsObj.CanWeSeeUnit(unr, game.Data.Turn) > 0 Then
                ntarget = ntarget + 1
            End If
        Next
        ' Units are drawn only when the target hex has a terrain type, a sprite and at least one
        ' visible unit. Otherwise only the empty box is drawn.
        If terrain > -1 And terrainpicinfo > -1 And ntarget > -1 Then
            nat = game.Data.LandscapeTypeObj(terrain).BasicPicID(terrainpicinfo)
            DrawMod.DrawLeather(g, centrebase + 20, 5, 410, 110)
            DrawMod.DrawBlockGradient2(g, centrebase + 20, 5, 399, 99, game.BradatroCol1, game.BradatroCol2)
            DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, centrebase + 20, 5, 400, 100, -1, -1)
            numdrawn = ntarget
            ntarget = -1
            units = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).UnitCounter
            For counter = 0 To units
                unr = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).UnitList(counter)
                If game.HandyFunctionsObj.CanWeSeeUnit(unr, game.Data.Turn) > 0 Then
                    ntarget = ntarget + 1
                    ' Eight units per row at 48-pixel spacing. Visible index 8 and above starts a
                    ' second row 45 pixels lower.
                    If ntarget <= 7 Then
                        xpos = centrebase + 30 + (ntarget * 48)
                        ypos = 10
                    Else
                        xpos = centrebase + 30 + ((ntarget - 8) * 48)
                        ypos = 10 + 45
                    End If
                    selected = False
                    If game.EditObj.UnitSelected = unr Then selected = True
                    game.CustomBitmapObj.DrawUnit(unr, selected, g, xpos, ypos, True, -1, -1, -1, False, -1)
                    If game.EditObj.UnitSelected = unr Then
                        ' Click code 0 marks the unit already being viewed. Other units get 10000
                        ' + unit number so a click can select them.
                        AddMouse(New Rectangle(xpos, ypos, 37, 37), "TARGET UNIT", "You are currently viewing this unit.", 0, -1)
                    Else
                        AddMouse(New Rectangle(xpos, ypos, 37, 37), "TARGET UNIT", "Click for details.", 10000 + unr, -1)
                    End If
                End If
            Next
        Else
            If terrain > -1 And terrainpicinfo > -1 Then
                nat = game.Data.LandscapeTypeObj(terrain).BasicPicID(terrainpicinfo)
            End If
            DrawMod.DrawLeather(g, centrebase + 20, 5, 410, 110)
            DrawMod.DrawBlockGradient2(g, centrebase + 20, 5, 399, 99, game.BradatroCol1, game.BradatroCol2)
            DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, centrebase + 20, 5, 400, 100, -1, -1)
        End If
        centrebase = 580 + (Me.w - 1024) / 2
        target = 0
        ntarget = -1
        ' Attacking units are counted and drawn without any visibility check. A counter of -1
        ' leaves the box empty.
        units = game.EditObj.TempUnitList.counter
        For counter = 0 To units
            unr = game.EditObj.TempUnitList.unr(counter)
            ntarget = ntarget + 1
        Next
        DrawMod.DrawLeather(g, centrebase + 20, 110, 410, 110)
        DrawMod.DrawBlockGradient2(g, centrebase + 20, 110, 399, 99, game.BradatroCol1, game.BradatroCol2)
        DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, centrebase + 20, 110, 400, 100, -1, -1)
        If ntarget > -1 Then
            numdrawn = ntarget
            ntarget = -1
            units = game.EditObj.TempUnitList.counter
            For counter = 0 To units
                unr = game.EditObj.TempUnitList.unr(counter)
                ntarget = ntarget + 1
                ' Uses the same eight-per-row layout as the target box, placed 105 pixels lower,
                ' with its second row at y = 160.
                If ntarget <= 7 Then
                    xpos = centrebase + 30 + (ntarget * 48)
                    ypos = 10 + 105
                Else
                    xpos = centrebase + 30 + ((ntarget - 8) * 48)
                    ypos = 10 + 150
                End If
                selected = False
                If game.EditObj.UnitSelected = unr Then selected = True
                game.CustomBitmapObj.DrawUnit(unr, selected, g, xpos, ypos, True, -1, -1, -1, False, -1)
                If game.EditObj.UnitSelected = unr Then
                    AddMouse(New Rectangle(xpos, ypos, 37, 37), "ATTACKING UNIT", "You are currently viewing this unit.", 0, -1)
                Else
                    AddMouse(New Rectangle(xpos, ypos, 37, 37), "ATTACKING UNIT", "Click for details.", 10000 + unr, -1)
                End If
            Next
        End If
    End Sub

End Class
