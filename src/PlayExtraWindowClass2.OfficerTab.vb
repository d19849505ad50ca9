' Paints the officer panel of the extra play window for the selected unit: staff ratios, combat
' bonus, political value, portrait, a description or a row of history-variable icons, and the
' officer's hand and deck action cards. The panel is drawn only when recon minus hide exceeds 1,
' or the unit is the player's own, it is round 0, or fog of war is off. An officer with a negative
' commander sprite ID gets only the staff-to-troops box; any other officer gets the full panel.
' Card slots register mouse regions tagged 5000 plus the hand index or 7000 plus the deck index.
' The class fields cardsel and cardhover are compared with those tags to choose which card is
' darkened and which is previewed at large size with a VIEW CARD button.
Imports System.Math
Imports System.Web
Imports WindowsApplication1.DrawMod
Imports System.Drawing.Drawing2D

Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass

    ''' <summary>
    ''' Builds every element of the officer tab straight onto g and registers the matching tooltip
    ''' and click regions with AddMouse and AddSubPart, so the drawing and the hit areas always
    ''' share the same coordinates.
    ''' </summary>
    Sub OfficerTab(ByVal g As Graphics)
        ' When rule variable 701 is positive and left/right click mode is on, the 1280 layout
        ' routine draws the whole tab, and none of the code below runs.
        If game.Data.RuleVar(701) > 0 And game.EditObj.useLeftRightClickMode = True Then
            OfficerTab1280(g)
            Exit Sub
        End If

        Dim j, c, d, k, x, z, r2, playpossible As Integer
        Dim txt As String
        Dim size As New SizeF
        Dim t As Integer
        Dim np As Coordinate
        Dim n As Int32
        ' cx centres the 1024-wide layout in a wider window. For example, w = 1280 gives cx = 440
        ' + 128 = 568, and all x positions below are offsets from it.
        Dim cx As Int32 = CInt(440 + (w - 1024) / 2)

        ' n is the selected unit and j is its historical (officer) record; both stay -1 when no
        ' unit is selected.
        n = game.EditObj.UnitSelected
        If n > -1 Then j = game.Data.UnitObj(n).Historical Else j = -1
        If n > -1 Then
            ' Own units, the setup round 0 and games without fog of war skip the recon test. np.x
            ' = 3 clears the np.x > 1 gate below.
            If game.Data.UnitObj(n).Regime = game.Data.Turn Or game.Data.Round = 0 Or Not game.Data.FOWOn Then
                np.x = 3
            Else
                ' For a foreign unit under fog of war, the recon-minus-hide result decides
                ' visibility. The panel is drawn only when its x part is above 1.
                np = game.HandyFunctionsObj.GetReconMinusHide(n, game.Data.Turn, False)
            End If
        Else
            np.x = 3
        End If
        ' Nothing is drawn unless the unit is seen well enough and has an officer record attached.
        If np.x > 1 Then
            If j > -1 Then
                'staff calc
                Dim count, skillbonusdisplayed, skillbonus, x2, x3 As Integer
                ' An officer with a negative commander sprite ID gets a reduced panel that shows
                ' only the staff-to-troops ratio box.
                If game.Data.HistoricalUnitObj(j).CommanderSpriteID < 0 Then  '- small staff
                    Dim staffpts, staffneeded As Integer
                    staffpts = game.HandyFunctionsObj.GetStaffPoints(n)
                    staffneeded = game.HandyFunctionsObj.GetStaffNeeded(n)
                    ' staffneeded is forced to at least 1 so that the ratio divisions below cannot
                    ' divide by zero when a unit needs no staff.
                    If staffneeded = 0 Then
                        staffneeded = 1
                    End If

                    DrawMod.DrawBlockGradient2(g, cx + 5, 190, 79, 20, game.BradatroCol1, game.BradatroCol2)
                    DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, cx + 5, 191, 80, 19, -1, -1)
                    ' The staff-to-troops ratio is rounded to two decimals. For example, 150 staff
                    ' points against 100 needed shows "S:T = 1.5".
                    txt = Trim(Str(Round(staffpts / staffneeded, 2)))
                    DrawMod.DrawTextColouredBradatro(g, "S:T = " + txt, game.BradatroFont5, cx + 10, 195, Color.White, False)
                    AddMouse(New Rectangle(cx + 10, 191, 80, 20), "STAFF : TROOPS RATIO", "If above 1 there is a full staff complement." + Chr(13) + Chr(10) + "If below 1 there is not enough staff" + Chr(13) + Chr(10) + "to command all troops. see details tab.", -1, -1)
                Else
                    Dim staffpts, staffneeded, barl, maxstaff As Integer

                    staffpts = game.HandyFunctionsObj.GetStaffPoints(n)

                    staffneeded = game.HandyFunctionsObj.GetStaffNeeded(n)
                    If staffneeded = 0 Then
                        staffneeded = 1
                    End If
                    barl = CInt(40 * (staffpts / staffneeded))
                    If barl > 80 Then
                        barl = 80
                    End If
                    ' The officer's StaffSize is the largest staff the officer can handle; it is
                    ' compared against staffneeded below to scale the officer's own skill.
                    maxstaff = game.Data.HistoricalUnitObj(j).StaffSize
                    barl = CInt(40 * (maxstaff / staffneeded))
                    If barl > 80 Then
                        barl = 80
                    End If
                    ' skillbonusdisplayed is the officer's CombatMod, reduced in proportion when
                    ' the staff needed exceeds the officer's StaffSize. It stays 0 when StaffSize
                    ' is 0 or less.
                    If Not game.Data.UnitObj(n).Historical = -1 Then
                        If Not game.Data.HistoricalUnitObj(j).StaffSize <= 0 Then
                            If game.Data.HistoricalUnitObj(j).Type < 6 Or game.Data.RuleVar(927) = 0 Then
                                ' Example: CombatMod 20, StaffSize 50, staffneeded 100 gives
                                ' CInt(20 × 0.5) = 10. Min caps the factor at 1, so the bonus
                                ' never rises above CombatMod.
                                If staffneeded > game.Data.HistoricalUnitObj(j).StaffSize Then
                                    skillbonusdisplayed = CInt(game.Data.HistoricalUnitObj(j).CombatMod * Min(1, game.Data.HistoricalUnitObj(j).StaffSize / staffneeded))
                                Else
                                    skillbonusdisplayed = game.Data.HistoricalUnitObj(j).CombatMod
                                End If
                            Else
                                skillbonusdisplayed = 0
                            End If
                        End If
                    End If
                    ' An SFCount of -1 means the unit has no subformations. Otherwise the loop
                    ' walks SFList indexes 0 through SFCount inclusive.
                    If Not game.Data.UnitObj(n).SFCount = -1 Then
                        For count = 0 To game.Data.UnitObj(n).SFCount
                            ' x2 adds up the raw staff points of every subformation, as quantity
                            ' times the staff points of its type.
                            x2 = x2 + game.Data.SFObj(game.Data.UnitObj(n).SFList(count)).Qty * game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(n).SFList(count)).Type).StaffPts
                            ' x3 weights the same staff points by experience (Xp/100), by the
                            ' type's StaffCombatMod and by the staff coverage, capped at 1.
                            ' Because x3 is an Integer, each running sum is rounded when it is
                            ' stored.
                            x3 = x3 + game.Data.SFObj(game.Data.UnitObj(n).SFList(count)).Qty * game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(n).SFList(count)).Type).StaffPts * (game.Data.SFObj(game.Data.UnitObj(n).SFList(count)).Xp / 100) * game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(n).SFList(count)).Type).StaffCombatMod * Min(1, staffpts / staffneeded)
                        Next
                    End If
                    If x2 > 0 Then
                        ' skillbonus is the weighted average as a percentage. Example: one
                        ' subformation with Qty 10, StaffPts 5, Xp 50, StaffCombatMod 1 and full
                        ' coverage gives x2 = 50, x3 = 25, so skillbonus = 50.
                        skillbonus = CInt(100 * (x3 / x2))
                    Else
                        skillbonus = 0
                    End If
                    ' The officer skill scales the staff bonus by (100 + skill)/100. Continuing
                    ' the example with skill 20, playpossible = CInt(50 × 1.2) = 60.
                    playpossible = CInt(skillbonus * ((100 + skillbonusdisplayed) / 100))
                    ' The base bonus is 100 × rule variable 140, scaled by staff coverage capped
                    ' at 1. With rule variable 140 = 0.1 and full staff it adds 10, so skillbonus
                    ' becomes 60.
                    skillbonus = skillbonus + CInt(100 * game.Data.RuleVar(140) * Min(1, staffpts / staffneeded))
                    r2 = CInt(game.HandyFunctionsObj.GetStaffCombatMod(n))
                    ' The total shown is the skill-scaled staff bonus plus the same base bonus. In
                    ' the example it is 60 + 10 = 70, drawn as "+70%".
                    playpossible = playpossible + CInt(100 * game.Data.RuleVar(140) * Min(1, staffpts / staffneeded))
                    If playpossible > 0 Then
                        DrawMod.DrawTextColouredBradatro(g, "+" + Trim(Str(playpossible)) + "%", game.BradatroFont12, cx + 5, 103, Color.White, False)
                    Else
                        DrawMod.DrawTextColouredBradatro(g, Trim(Str(playpossible)) + "%", game.BradatroFont12, cx + 5, 103, Color.White, False)
                    End If
                    ' x removes the base bonus again and gives back the pure XP staff bonus (50 in
                    ' the example). z is that value scaled by officer skill (60 in the example);
                    ' both are quoted in the tooltip.
                    x = skillbonus - CInt(100 * game.Data.RuleVar(140) * Min(1, staffpts / staffneeded))
                    z = CInt(((100 + skillbonusdisplayed) / 100) * (skillbonus - CInt(100 * game.Data.RuleVar(140) * Min(1, staffpts / staffneeded))))
                    ' While rule variable 976 is below 1, the tooltip breaks the total down by
                    ' officer skill or by HQ level. Otherwise a shorter text without the skill
                    ' step is used.
                    If game.Data.RuleVar(976) < 1 Then
                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(n).Historical).Type < 6 Or game.Data.RuleVar(927) = 0 Then
                            AddMouse(New Rectangle(cx + 5, 103, 80, 30), "", "Total combat bonus for units" + Chr(13) + Chr(10) + "under direct command of this officer." + Chr(13) + Chr(10) + "Base bonus for full staff complement: " + Trim(Str(CInt(100 * game.Data.RuleVar(140) * Min(1, staffpts / staffneeded)))) + "%." + Chr(13) + Chr(10) + "Staff bonus (based on staff XP) is: " + Trim(Str(x)) + "%. " + Chr(13) + Chr(10) + "Staff bonus is increased with " + Trim(Str(skillbonusdisplayed)) + "% for officer skill." + Chr(13) + Chr(10) + "Resulting in a modified staff bonus of " + Trim(Str(z)) + "%." + Chr(13) + Chr(10) + "Base bonus and modified staff bonus are added up. " + Chr(13) + Chr(10) + "And results in " + Trim(Str(playpossible)) + "% total bonus.", -1, -1)
                        Else
                            AddMouse(New Rectangle(cx + 5, 103, 80, 30), "", "Total combat bonus for units" + Chr(13) + Chr(10) + "under direct command of this HQ." + Chr(13) + Chr(10) + "Keep in mind that officers in HQs above the lowest level do not give any combat bonus." + Chr(13) + Chr(10) + "Base bonus for full staff complement: " + Trim(Str(CInt(100 * game.Data.RuleVar(140) * Min(1, staffpts / staffneeded)))) + "%." + Chr(13) + Chr(10) + "Staff bonus (based on staff XP) is: " + Trim(Str(x)) + "%. " + Chr(13) + Chr(10) + "Base bonus and staff bonus are added up. " + Chr(13) + Chr(10) + "And results in " + Trim(Str(playpossible)) + "% total bonus.", -1, -1)
                        End If
                    Else
                        AddMouse(New Rectangle(cx + 5, 103, 80, 30), "", "Total combat bonus for units" + Chr(13) + Chr(10) + "under direct command of this officer." + Chr(13) + Chr(10) + "Base bonus for full staff complement: " + Trim(Str(CInt(100 * game.Data.RuleVar(140) * Min(1, staffpts / staffneeded)))) + "%." + Chr(13) + Chr(10) + "Staff bonus (based on staff XP) is: " + Trim(Str(x)) + "%. " + Chr(13) + Chr(10) + "Base bonus and modified staff bonus are added up. " + Chr(13) + Chr(10) + "And results in " + Trim(Str(playpossible)) + "% total bonus.", -1, -1)
                    End If
                    ' The political value and officer-to-staff boxes appear only while rule
                    ' variable 976 is below 1. They sit 50 pixels above the staff-to-troops box.
                    If game.Data.RuleVar(976) < 1 Then

                        DrawMod.DrawBlockGradient2(g, cx + 5, 190 - 50, 79, 20, game.BradatroCol1, game.BradatroCol2)
                        DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, cx + 5, 191 - 50, 80, 19, -1, -1)
                        ' The officer's PP value is printed as stored; the tooltip explains how
                        ' negative and positive values read.
                        txt = game.Data.HistoricalUnitObj(j).PP.ToString
                        DrawMod.DrawTextColouredBradatro(g, "POL = " + txt, game.BradatroFont5, cx + 10, 195 - 50, Color.White, False)
                        AddMouse(New Rectangle(cx + 10, 191 - 50, 80, 20), "POLITICAL VALUE", "A negative political value is the cost in PP to replace this officer." + Chr(13) + Chr(10) + "A positive political value is the cost to appoint the officer.", -1, -1)

                        DrawMod.DrawBlockGradient2(g, cx + 5, 215 - 50, 79, 20, game.BradatroCol1, game.BradatroCol2)
                        DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, cx + 5, 216 - 50, 80, 19, -1, -1)
                        ' The officer-to-staff ratio divides StaffSize by the current staff
                        ' points. For example, StaffSize 120 with 100 staff points shows "O:S =
                        ' 1.2".
                        txt = Trim(Str(Round(game.Data.HistoricalUnitObj(j).StaffSize / staffpts, 2)))
                        DrawMod.DrawTextColouredBradatro(g, "O:S = " + txt, game.BradatroFont5, cx + 10, 220 - 50, Color.White, False)
                        'staff points leidinggevenden
                        AddMouse(New Rectangle(cx + 10, 216 - 50, 80, 20), "OFFICER : STAFF RATIO", "If above 1 the officer can command more staff without penalty." + Chr(13) + Chr(10) + "If below 1 the officer has to much staff for his ability." + Chr(13) + Chr(10) + "Maximum staff points officer can command = " + Trim(Str(game.Data.HistoricalUnitObj(j).StaffSize)) + "." + Chr(13) + Chr(10) + "Current staff points under command = " + Trim(Str(staffpts)), -1, -1)

                    End If
                    ' The staff-to-troops box is drawn at the same spot and with the same ratio as
                    ' in the reduced panel above. Only its tooltip wording differs.
                    DrawBlockGradient2(g, cx + 5, 190, 79, 20, game.BradatroCol1, game.BradatroCol2)
                    DrawFrame(OwnBitmap, BackBitmap, g, cx + 5, 191, 80, 19, -1, -1)
                    txt = Trim(Str(Round(staffpts / staffneeded, 2)))
                    DrawTextColouredBradatro(g, "S:T = " + txt, game.BradatroFont5, cx + 10, 195, Color.White, False)
                    AddMouse(New Rectangle(cx + 10, 191, 80, 20), "STAFF : TROOPS RATIO", "If above 1.0 ratio the minimum staff complement is present." + Chr(13) + Chr(10) + "If below 1.0 there is not enough staff to command all troops. see details tab.", -1, -1)


                    ' The portrait fills the top-left 95 by 105 area. Its mouse region carries
                    ' code 50, which the rest of the class can match to open the full officer
                    ' stats.
                    DrawOfficer(g, j, cx, 5, 95, 105)
                    AddMouse(New Rectangle(cx, 5, 95, 105), "OFFICER PORTRAIT", "Click to get full stats and biography", 50, -1)

                    ' countt becomes True when at least one history variable would actually be
                    ' shown as an icon. The filter matches the icon loop below, so the icon row is
                    ' used only when it will not be empty.
                    Dim countt As Boolean
                    countt = False
                    For c = 0 To game.Data.HistoricalUnitObj(j).HisVarCount
                        If game.Data.HistoricalUnitObj(j).HisVarCount >= c Then
                            If game.Data.HistoricalUnitObj(j).HisVarNato(c) > 0 Or game.Data.HistoricalUnitObj(j).HisVarSmall(c) > -1 Then
                                Dim printokc As Boolean = True
                                ' A history-variable type of 99 or less is hidden when
                                ' TempString(1400 + type) is "1".
                                If game.Data.HistoricalUnitObj(j).HisVarType(c) <= 99 Then
                                    If game.Data.TempString(1400 + game.Data.HistoricalUnitObj(j).HisVarType(c)) = "1" Then printokc = False
                                End If
                                ' A variable whose small picture name contains "trans." is hidden
                                ' as well.
                                If game.Data.HistoricalUnitObj(j).HisVarSmall(c) > -1 Then
                                    If InStr(game.Data.SmallPicName(game.Data.HistoricalUnitObj(j).HisVarSmall(c)), "trans.") > 0 Then printokc = False
                                End If
                                If printokc = True Then
                                    countt = True
                                End If
                            End If
                        End If
                    Next
                    ' On products below 4, a nonzero visible history-variable count from
                    ' GetVisibleHisVar is enough to select the icon layout.
                    If game.Data.Product < 4 And game.HandyFunctionsObj.GetVisibleHisVar(j) Then countt = True

                    Dim mote As TextAreaClass2
                    ' The text description is used when rule variable 879 is below 1, when no
                    ' history variable is visible, or when none passes the filters. Otherwise an
                    ' empty text area becomes the backdrop for the icon row.
                    If game.Data.RuleVar(879) < 1 Or game.HandyFunctionsObj.GetVisibleHisVar(j) < 1 Or countt = False Then
                        ' Two leading line breaks push the description below the commander name,
                        ' which is drawn separately at y = 15 over the same text area.
                        txt = Chr(13) + Chr(10) + Chr(13) + Chr(10)
                        txt = txt & game.Data.HistoricalUnitObj(j).Descript
                        mote = New TextAreaClass2(game, 340, 5, game.BradatroFont13, txt, 12, BackBitmap, cx + 110, -7, True, False, 0, False, 0, 0, 0, 0, True, False, False, True, False)
                        Dim bm As Bitmap = mote.Paint()
                        DrawMod.DrawSimple(g, bm, cx + 110, -7)
                        AddMouse(New Rectangle(cx + 105, 5, 280, 95 + 5), "OFFICER INFO", "Click to get full stats and biography", 50, -1)
                        DrawMod.DrawTextColouredBradatro(g, game.Data.HistoricalUnitObj(j).CommanderName, game.BradatroFont6, cx + 125, 15, Color.White, False)
                    Else
                        mote = New TextAreaClass2(game, 340, 5, game.BradatroFont13, "", 12, BackBitmap, cx + 110, -7, True, False, 0, False, 0, 0, 0, 0, True, False, False, True, False)
                        Dim bm As Bitmap = mote.Paint()
                        DrawMod.DrawSimple(g, bm, cx + 110, -7)
                        ' The click region here is only 45 high, so the icon row below it keeps
                        ' its own per-icon tooltips.
                        AddMouse(New Rectangle(cx + 105, 5, 280, 45), "OFFICER INFO", "Click to get full stats and biography", 50, -1)
                        DrawMod.DrawTextColouredBradatro(g, game.Data.HistoricalUnitObj(j).CommanderName, game.BradatroFont6, cx + 125, 15, Color.White, False)


                        'nato logos
                        Dim t2 As Integer = 110 'x
                        Dim countb As Int32 = 0 'y
                        ' Icons are laid out 35 pixels apart starting at x offset 110, and the
                        ' loop stops at offset 425. That leaves room for at most nine icons. d
                        ' starts at 0 and walks the history-variable indexes.
                        Do Until t2 >= 75 + 200 + 150 'position
                            ' Once d passes HisVarCount, t2 jumps to the limit and the loop ends.
                            ' Skipped variables advance d but not t2, so the visible icons pack
                            ' together without gaps.
                            If game.Data.HistoricalUnitObj(j).HisVarCount >= d Then
                                Dim printok As Boolean = True
                                If game.Data.HistoricalUnitObj(j).HisVarType(d) <= 99 Then
                                    If game.Data.TempString(1400 + game.Data.HistoricalUnitObj(j).HisVarType(d)) = "1" Then printok = False
                                End If
                                If game.Data.HistoricalUnitObj(j).HisVarSmall(d) > -1 Then
                                    If InStr(game.Data.SmallPicName(game.Data.HistoricalUnitObj(j).HisVarSmall(d)), "trans.") > 0 Then printok = False
                                End If
                                If printok = True Then
                                    If game.Data.HistoricalUnitObj(j).HisVarNato(d) > 0 Or game.Data.HistoricalUnitObj(j).HisVarSmall(d) > -1 Then
                                        ' Each icon gets a thin vertical separator at its right
                                        ' edge. Its value is centred 18 pixels into the slot, and
                                        ' the icon is drawn from that same x.
                                        DrawBlockGradient2(g, cx + t2 + 35, 51, 2, 41, game.BradatroCol3, game.BradatroCol2)
                                        txt = Trim(Str(game.Data.HistoricalUnitObj(j).HisVarValue(d)))
                                        size = g.MeasureString(txt, game.BradatroFont8b)
                                        x = CInt(cx + t2 + 18 - size.Width / 2)
                                        DrawMod.DrawTextColouredBradatro(g, txt, game.BradatroFont8b, x, 73, Color.White, False)
                                        ' A small picture takes priority over a NATO symbol. The
                                        ' NATO symbol is drawn only when its index is below the
                                        ' upper bound of game.NATO.
                                        If game.Data.HistoricalUnitObj(j).HisVarSmall(d) > -1 Then
                                            bm = BitmapStore.GetBitmap(game.Data.SmallPicNr(game.Data.HistoricalUnitObj(j).HisVarSmall(d)), 0)
                                            DrawMod.DrawSimple(g, bm, x, 51 + 3)
                                        Else
                                            If game.Data.HistoricalUnitObj(j).HisVarNato(d) < game.NATO.GetUpperBound(0) Then
                                                bm = BitmapStore.GetBitmap(game.NATO(game.Data.HistoricalUnitObj(j).HisVarNato(d)), 0)
                                                DrawMod.DrawSimple(g, bm, x, 51 + 3)
                                            End If
                                        End If
                                        ' The per-icon tooltip text comes from TempString(1200 +
                                        ' type). It is registered only when the player whose turn
                                        ' it is owns the unit.
                                        If game.Data.Turn = game.Data.UnitObj(n).Regime Then
                                            AddMouse(New Rectangle(x, 54, 35, 50), "", game.Data.TempString(1200 + game.Data.HistoricalUnitObj(j).HisVarType(d)), -1, -1)
                                        End If
                                        t2 = t2 + 35
                                        countb = countb + 1
                                    End If
                                End If
                            Else
                                t2 = 75 + 200 + 150
                            End If
                            d = d + 1
                        Loop
                        'maak de lijn
                        t2 = 110 'x
                        ' The horizontal rule above the icons spans the drawn icons, 35 pixels
                        ' each, capped at 315, the width of nine slots.
                        DrawBlock(g, cx + t2, 51 - 1, Min(315, countb * 35) + 2, 2, game.BradatroCol3.R, game.BradatroCol3.G, game.BradatroCol3.B, 255)

                    End If

                    mote = Nothing


                    ' spok decides whether the cards may be shown. They are shown when fog of war
                    ' is off, when the unit belongs to the current player or an ally, when no unit
                    ' is selected, or during round 0.
                    Dim spok As Integer
                    spok = 0
                    If game.Data.FOWOn = False Then spok = 1
                    If Not n = -1 Then
                        If game.Data.Turn = game.Data.UnitObj(n).Regime Then spok = 1
                        If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.UnitObj(n).Regime, False) Then spok = 1
                    End If
                    If n = -1 Then spok = 1
                    If game.Data.Round = 0 Then spok = 1

                    If spok = 1 Then

                        'hand cards
                        x = 0
                        k = 0
                        ' HandCardCounter is the last hand index, and the loop runs To it
                        ' inclusive. Hand slots are capped at index 15, which gives at most 16
                        ' visible slots in two rows of eight.
                        k = Min(15, game.Data.HistoricalUnitObj(j).HandCardCounter)
                        For c = 0 To k
                            ' Slots 0 to 7 sit in the upper row at y = 110 and slots 8 to 15 in
                            ' the lower row at y = 160, each 37 pixels apart. For example, slot 9
                            ' lands at cx + 147, y = 160.
                            If c <= 7 Then
                                r2 = (c * (37)) + cx + 110
                                t = 110
                            End If
                            If c > 7 And k <= 15 Then
                                r2 = ((c - 8) * (37)) + cx + 110
                                t = 50 + 110
                            End If
                            Dim bm As Bitmap
                            ' The selected card is drawn darkened with 0.2 colour factors. A
                            ' hovered card is darkened only while nothing is selected.
                            If cardsel = 5000 + c Or (cardsel = -1 And cardhover = 5000 + c) Then
                                bm = game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.UnitObj(n).Regime, game.Data.HistoricalUnitObj(j).HandCard(c), -1, 3, False, 0)
                                DrawMod.Draw(g, bm, r2, t, 0.2, 0.2, 0.2, 1.0)
                            Else
                                bm = game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.UnitObj(n).Regime, game.Data.HistoricalUnitObj(j).HandCard(c), -1, 3, False, 0)
                                DrawMod.DrawSimple(g, bm, r2, t)
                            End If
                            ' Each hand card's mouse region carries 5000 + its hand index, the
                            ' value that cardsel and cardhover are compared against.
                            AddMouse(New Rectangle(r2, t, 33, 46), "HAND CARD", game.Data.ActionCardObj(game.Data.HistoricalUnitObj(j).HandCard(c)).Title + Chr(13) + Chr(10) + "Click it to select it.", 5000 + c, -1)
                        Next

                        'play deck
                        For count = 0 To game.Data.HistoricalUnitObj(j).DeckCardCounter
                            ' A deck card is left out when the same card is already in the hand,
                            ' so no card shows twice.
                            x = 0
                            For c = 0 To game.Data.HistoricalUnitObj(j).HandCardCounter
                                If game.Data.HistoricalUnitObj(j).DeckCard(count) = game.Data.HistoricalUnitObj(j).HandCard(c) Then x = 1
                            Next
                            ' LimitedShow 1 hides a card for officers of type 6 or above, and
                            ' LimitedShow 2 hides it for types below 6.
                            If game.Data.ActionCardObj(game.Data.HistoricalUnitObj(j).DeckCard(count)).LimitedShow = 1 And game.Data.HistoricalUnitObj(j).Type > 5 Then x = 1
                            If game.Data.ActionCardObj(game.Data.HistoricalUnitObj(j).DeckCard(count)).LimitedShow = 2 And game.Data.HistoricalUnitObj(j).Type < 6 Then x = 1
                            ' Shown deck cards continue the slot numbering after the last hand
                            ' slot. Slots past 15 are not drawn, so a full hand leaves no room for
                            ' deck cards.
                            If x = 0 Then
                                k = k + 1
                                If k <= 15 Then
                                    If k <= 7 Then
                                        r2 = (k * (37)) + cx + 110
                                        t = 110
                                    End If
                                    If k > 7 And k <= 15 Then
                                        r2 = ((k - 8) * (37)) + cx + 110
                                        t = 50 + 110
                                    End If
                                    Dim bm As Bitmap
                                    ' Deck cards are tagged 7000 + deck index, not slot number, so
                                    ' skipped deck entries do not shift the tags. They are drawn
                                    ' with their DeckChance percentage.
                                    If cardsel = 7000 + count Or (cardsel = -1 And cardhover = 7000 + count) Then
                                        bm = game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.UnitObj(n).Regime, game.Data.HistoricalUnitObj(j).DeckCard(count), -1, 3, True, game.Data.HistoricalUnitObj(j).DeckChance(count))
                                        DrawMod.Draw(g, bm, r2, t, 0.2, 0.2, 0.2, 1.0)

                                    Else
                                        bm = game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.UnitObj(n).Regime, game.Data.HistoricalUnitObj(j).DeckCard(count), -1, 3, True, game.Data.HistoricalUnitObj(j).DeckChance(count))
                                        DrawMod.DrawSimple(g, bm, r2, t)
                                    End If
                                    AddMouse(New Rectangle(r2, t, 33, 46), "DECK CARD", game.Data.ActionCardObj(game.Data.HistoricalUnitObj(j).DeckCard(count)).Title + Chr(13) + Chr(10) + Trim(Str(game.Data.HistoricalUnitObj(j).DeckChance(count))) + "% chance to get it as handcard.", 7000 + count, -1)
                                End If
                            End If
                        Next

                        ' A selected card, hand or deck, is previewed at 105 by 147 to the right
                        ' of the card grid, at cx + 457, y = 10. The preview comes with a VIEW
                        ' CARD button below it.
                        If cardsel >= 5000 Then
                            'maak kaart groot
                            r2 = cx + 397 + 60
                            t = 10
                            Dim card As Integer
                            Dim ignore As Boolean
                            If cardsel < 7000 Then
                                ' A selected hand index beyond the current hand is pulled back to
                                ' the last hand card, so a shrunken hand does not read past its
                                ' end.
                                If cardsel - 5000 > game.Data.HistoricalUnitObj(j).HandCardCounter Then
                                    cardsel = game.Data.HistoricalUnitObj(j).HandCardCounter + 5000
                                End If
                                If cardsel >= 5000 Then
                                    card = game.Data.HistoricalUnitObj(j).HandCard(cardsel - 5000)
                                    If Not IsNothing(game.Data.ActionCardObj(card).MouseOver) Then
                                        If game.Data.ActionCardObj(card).MouseOver.Length > 0 Then
                                            ' The preview region carries cardsel + 4000 (9000 and
                                            ' up for hand cards); that value is the code for
                                            ' zooming into the card.
                                            AddMouse(New Rectangle(r2, t, 105, 147), "HAND CARD", game.Data.ActionCardObj(card).MouseOver + Chr(13) + Chr(10) + "Click to zoom into card", cardsel + 4000, -1)

                                        Else
                                            AddMouse(New Rectangle(r2, t, 105, 147), "HAND CARD", "Click to zoom into card", cardsel + 4000, -1)
                                        End If
                                    End If
                                    ignore = False
                                Else
                                    Exit Sub
                                End If
                            Else
                                ' A selected deck card gets a preview and a tooltip but no
                                ' playable button; ignore = True is passed to the card painter as
                                ' well.
                                card = game.Data.HistoricalUnitObj(j).DeckCard(cardsel - 7000)
                                AddMouse(New Rectangle(r2, t, 105, 147), "DECK CARD", "This is a deck card. You cannot play it.", -1, -1)
                                ignore = True
                            End If
                            Dim bm As Bitmap
                            bm = game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.UnitObj(n).Regime, card, -1, 2, ignore, 0)
                            DrawMod.DrawSimple(g, bm, r2, t)

                            If ignore = False Then
                                ' A card is playable when the regime has enough resource points or
                                ' the card costs none, and when it either has no history-variable
                                ' cost (type -1) or the officer holds at least the required
                                ' quantity.
                                If (game.Data.RegimeObj(game.Data.Turn).ResPts >= game.Data.ActionCardObj(card).PPCost Or game.Data.ActionCardObj(card).PPCost = 0) And _
                                    (game.Data.ActionCardObj(card).HisVarCostType = -1 Or game.Data.HistoricalUnitObj(j).GiveHisVarValue(game.Data.ActionCardObj(card).HisVarCostType) >= game.Data.ActionCardObj(card).HisVarCostQty) Then
                                    ' The active button's part ID is kept in playcardid so the
                                    ' class can tell this button apart from the disabled variants
                                    ' stored in fakeid and playcard2id.
                                    playcardid = AddSubPart(New TextButtonPartClass("VIEW CARD", 105, "Click to play this actioncard", OwnBitmap, r2, t + 152, False, False, 40, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0), r2, t + 152, 105, 40, 1)
                                Else
                                    ' The disabled button's tooltip lists each failed condition,
                                    ' PP and commander points, on its own line.
                                    Dim text As String
                                    text = "You cannot play this card yet."
                                    If game.Data.RegimeObj(game.Data.Turn).ResPts < game.Data.ActionCardObj(card).PPCost Then
                                        text = text + Chr(13) + Chr(10) + "You do not have the PP to play card."
                                    End If
                                    If game.Data.HistoricalUnitObj(j).GiveHisVarValue(game.Data.ActionCardObj(card).HisVarCostType) < game.Data.ActionCardObj(card).HisVarCostQty Then
                                        text = text + Chr(13) + Chr(10) + "The commander is missing points to play card."
                                    End If

                                    fakeid = AddSubPart(New TextButtonPartClass("VIEW CARD", 105, text, OwnBitmap, r2, t + 152, True, False, 40, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0), r2, t + 152, 105, 40, 1)
                                End If
                            Else
                                ' For deck cards a disabled VIEW CARD button is still added, and a
                                ' separate tooltip region over it explains that the card cannot be
                                ' played.
                                playcard2id = AddSubPart(New TextButtonPartClass("VIEW CARD", 105, "", OwnBitmap, r2, t + 152, True, False, 40, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0), r2, t + 152, 105, 40, 1)
                                AddMouse(New Rectangle(r2, t + 152, 105, 40), "", "This is a deck card. You cannot play it.", -1, -1)
                            End If
                        ElseIf Not cardhover < 5000 Then
                            'kaart/vlagkeuze
                            r2 = cx + 397 + 60
                            t = 10
                            Dim card As Integer
                            Dim ignore As Boolean
                            ' Without a selection, a hovered card gets the same large preview but
                            ' no button. Its tooltip is the card's MouseOver text.
                            If cardhover < 7000 Then
                                If cardhover - 5000 > game.Data.HistoricalUnitObj(j).HandCardCounter Then
                                    cardhover = game.Data.HistoricalUnitObj(j).HandCardCounter + 5000
                                End If
                                If cardhover >= 5000 Then
                                    card = game.Data.HistoricalUnitObj(j).HandCard(cardhover - 5000)
                                    If Not IsNothing(game.Data.ActionCardObj(card).MouseOver) Then
                                        If game.Data.ActionCardObj(card).MouseOver.Length > 0 Then
                                            AddMouse(New Rectangle(r2, t, 105, 147), "DECK CARD", game.Data.ActionCardObj(card).MouseOver, -1, -1)
                                        Else
                                            AddMouse(New Rectangle(r2, t, 105, 147), "DECK CARD", "", -1, -1)
                                        End If
                                    End If
                                    ignore = False
                                Else
                                    Exit Sub
                                End If
                            Else
                                card = game.Data.HistoricalUnitObj(j).DeckCard(cardhover - 7000)
                                AddMouse(New Rectangle(r2, t, 105, 147), "DECK CARD", "This is a deck card. You cannot play it.", -1, -1)
                                ignore = True
                            End If
                            Dim bm As Bitmap
                            ' The preview is painted with the owning regime's card style, passing
                            ' ignore so that deck cards are drawn differently from playable hand
                            ' cards.
                            bm = game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.UnitObj(n).Regime, card, -1, 2, ignore, 0)
                            DrawMod.DrawSimple(g, bm, r2, t)
                        End If
                    End If
                End If '- small staff


            End If
        End If
    End Sub


End Class
