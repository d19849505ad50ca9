' Paints the detail panel for the selected unit: a row of up to four tabs along the top, then one
' of four content views picked by game.EditObj.SetSubViewMode (0 basic detail, 1 replacements
' received, 2 replacements sent out, 3 items). Tabs are drawn onto g and register mouse areas
' through AddMouse. Each view builds ListClass rows from the unit, its subformations, its log
' arrays and HandyFunctionsObj queries. View 0 wraps each list in a ListSubPartClass and paints it
' straight into g, while views 1 to 3 hand their lists to AddSubPart and keep the returned ids in
' rlistid, rlist2id and rlist4id. Content appears only when the unit's regime is allied or the
' player's own, or when fog of war is off.
Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass

    ''' <summary>
    ''' Everything is placed relative to a panel origin of x 650. Tabs, headers and view-0 lists go
    ''' to g, while the frame also draws through OwnBitmap and BackBitmap.
    ''' </summary>
    Sub DetailTab1280(ByVal g As Graphics)
        Dim cnt, cnt2, cnt3 As Integer
        Dim txt, txt2 As String
        Dim sfnr, textx, texty As Integer
        Dim TextSize As New SizeF

        ' Panel width grows from 580 to 708 when EmpireStyle is on; only the gradient, the frame
        ' and the items list use this extra width.
        Dim widthmod As Integer = 0
        If game.EmpireStyle = True Then widthmod = 128

        ' val1 to val11 are scratch totals reused across views, and their meaning changes from one
        ' block to the next.
        Dim val1, val2, val3, val4, val5, val6, val7, val8, val9, val10 As Integer
        Dim obscured As Coordinate
        Dim theunit As Single
        Dim xpos As Integer

        Dim unitsel As Integer
        ' UnitObj is indexed with this value directly throughout, so a valid unit must be selected
        ' before this is called.
        unitsel = game.EditObj.UnitSelected
        xpos = 650

        ' The gradient is drawn first and the frame second, so the frame's border sits over the
        ' gradient edge.
        DrawMod.DrawBlockGradient2(g, xpos, 35, 580 + widthmod, 175, game.MarcCol1, game.MarcCol2)
        DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, xpos, 35, 580 + widthmod, 174, -1, -1)

        Dim tlist As ListClass
        Dim tsub As ListSubPartClass
        Dim lowestap, supmod, supplyuse, val11, hqnr As Integer
        Dim listidval As Single
        Dim listnr, itemtype, itemsize, itemnr, zonedeliver, zonereq As Integer

        '#######################

        If game.EditObj.SetSubViewMode = 3 Then

            ' Mode 3 (items) tab layout. Each tab bitmap sits at xpos + 20 plus a multiple of 170
            ' and has a 182 by 24 hit box, so neighbouring tabs overlap by 12 pixels. In every
            ' mode the active tab is drawn last, with DrawSimple instead of the tinted Draw, so it
            ' lies on top of the overlap and appears untinted.
            DrawMod.Draw(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), xpos + 20, 11, -0.1F, -0.1F, -0.1F, 1.0F)
            txt = "BASIC DETAIL"
            TextSize = g.MeasureString(txt, game.MarcFont16)
            ' Centres the caption on the 182-wide tab: a caption 80 wide gives textx = 650 + 20 +
            ' 91 - 40 = 721.
            textx = CInt(xpos + 20 + 91 - TextSize.Width / 2)
            texty = 11
            DrawMod.DrawTextColouredMarc(g, txt, game.MarcFont16, textx, texty + 4, Color.White, False)
            ' In every mode hit-area id 101 belongs to the basic-detail tab, 102 to replacements
            ' received, 103 to replacements sent out and 104 to items.
            AddMouse(New Rectangle(xpos + 20, texty, 182, 24), "", "Click to inspect basic details like supply and carry statistics.", 101, -1)

            ' Both replacement tabs exist only when rule variable 337 is positive.
            If game.Data.RuleVar(337) > 0 Then
                DrawMod.Draw(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), xpos + 20 + 170, 11, -0.1F, -0.1F, -0.1F, 1.0F)
                txt = "REPL RECEIVED"
                TextSize = g.MeasureString(txt, game.MarcFont16)
                textx = CInt(xpos + 20 + 170 + 91 - TextSize.Width / 2)
                texty = 11
                DrawMod.DrawTextColouredMarc(g, txt, game.MarcFont16, textx, texty + 4, Color.White, False)
                AddMouse(New Rectangle(xpos + 20 + 170, texty, 182, 24), "", "Click to inspect the replacement logs.", 102, -1)

                ' And binds tighter than Or, so this reads (HQ and rule 887 = 0) or (HQ and rule
                ' 887 = 1 and the unit's own HQ field is -1). With rule 887 at any other value the
                ' sent-out tab is not drawn.
                If game.Data.UnitObj(unitsel).IsHQ = True And game.Data.RuleVar(887) = 0 Or game.Data.UnitObj(unitsel).IsHQ = True And game.Data.RuleVar(887) = 1 And game.Data.UnitObj(unitsel).HQ = -1 Then

                    DrawMod.Draw(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), xpos + 20 + 340, 11, -0.1F, -0.1F, -0.1F, 1.0F)
                    txt = "REPL SENT OUT"
                    TextSize = g.MeasureString(txt, game.MarcFont16)
                    textx = CInt(xpos + 20 + 340 + 91 - TextSize.Width / 2)
                    texty = 11
                    DrawMod.DrawTextColouredMarc(g, txt, game.MarcFont16, textx, texty + 4, Color.White, False)
                    AddMouse(New Rectangle(xpos + 20 + 340, texty, 182, 24), "", "Click to inspect the replacement logs.", 103, -1)

                End If

            End If

            ' The items tab depends only on rule variable 403, regardless of the replacement
            ' rules, and always takes the fourth slot at offset 510.
            If game.Data.RuleVar(403) > 0 Then
                DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), xpos + 20 + 510, 11)
                txt = "ITEMS"
                TextSize = g.MeasureString(txt, game.MarcFont16)
                textx = CInt(xpos + 20 + 510 + 91 - TextSize.Width / 2)
                texty = 11
                DrawMod.DrawTextColouredMarc(g, txt, game.MarcFont16, textx, texty + 4, Color.White, False)
                AddMouse(New Rectangle(xpos + 20 + 510, texty, 182, 24), "", "Click to inspect the items and item logs.", 104, -1)
            End If

        ElseIf game.EditObj.SetSubViewMode = 2 Then

            ' Mode 2 (replacements sent): the sent-out tab at offset 340 is the one painted last,
            ' with DrawSimple.
            If game.Data.RuleVar(403) > 0 Then
                DrawMod.Draw(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), xpos + 20 + 510, 11, -0.1F, -0.1F, -0.1F, 1.0F)
                txt = "ITEMS"
                TextSize = g.MeasureString(txt, game.MarcFont16)
                textx = CInt(xpos + 20 + 510 + 91 - TextSize.Width / 2)
                texty = 11
                DrawMod.DrawTextColouredMarc(g, txt, game.MarcFont16, textx, texty + 4, Color.White, False)
                AddMouse(New Rectangle(xpos + 20 + 510, texty, 182, 24), "", "Click to inspect the items and item logs.", 104, -1)
            End If

            DrawMod.Draw(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), xpos + 20, 11, -0.1F, -0.1F, -0.1F, 1.0F)
            txt = "BASIC DETAIL"
            TextSize = g.MeasureString(txt, game.MarcFont16)
            textx = CInt(xpos + 20 + 91 - TextSize.Width / 2)
            texty = 11
            DrawMod.DrawTextColouredMarc(g, txt, game.MarcFont16, textx, texty + 4, Color.White, False)
            AddMouse(New Rectangle(xpos + 20, texty, 182, 24), "", "Click to inspect basic details like supply and carry statistics.", 101, -1)

            If game.Data.RuleVar(337) > 0 Then
                DrawMod.Draw(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), xpos + 20 + 170, 11, -0.1F, -0.1F, -0.1F, 1.0F)
                txt = "REPL RECEIVED"
                TextSize = g.MeasureString(txt, game.MarcFont16)
                textx = CInt(xpos + 20 + 170 + 91 - TextSize.Width / 2)
                texty = 11
                DrawMod.DrawTextColouredMarc(g, txt, game.MarcFont16, textx, texty + 4, Color.White, False)
                AddMouse(New Rectangle(xpos + 20 + 170, texty, 182, 24), "", "Click to inspect the replacement logs.", 102, -1)

                If game.Data.UnitObj(unitsel).IsHQ = True And game.Data.RuleVar(887) = 0 Or game.Data.UnitObj(unitsel).IsHQ = True And game.Data.RuleVar(887) = 1 And game.Data.UnitObj(unitsel).HQ = -1 Then
                    DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), xpos + 20 + 340, 11)
                    txt = "REPL SENT OUT"
                    TextSize = g.MeasureString(txt, game.MarcFont16)
                    textx = CInt(xpos + 20 + 340 + 91 - TextSize.Width / 2)
                    texty = 11
                    DrawMod.DrawTextColouredMarc(g, txt, game.MarcFont16, textx, texty + 4, Color.White, False)
                    AddMouse(New Rectangle(xpos + 20 + 340, texty, 182, 24), "", "Click to inspect the replacement logs.", 103, -1)
                End If

            End If

        ElseIf game.EditObj.SetSubViewMode = 1 Then

            ' Mode 1 (replacements received): inside the rule-337 block the sent-out tab is drawn
            ' before the received tab, so the received tab, drawn with DrawSimple, overlays it.
            If game.Data.RuleVar(403) > 0 Then
                DrawMod.Draw(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), xpos + 20 + 510, 11, -0.1F, -0.1F, -0.1F, 1.0F)
                txt = "ITEMS"
                TextSize = g.MeasureString(txt, game.MarcFont16)
                textx = CInt(xpos + 20 + 510 + 91 - TextSize.Width / 2)
                texty = 11
                DrawMod.DrawTextColouredMarc(g, txt, game.MarcFont16, textx, texty + 4, Color.White, False)
                AddMouse(New Rectangle(xpos + 20 + 510, texty, 182, 24), "", "Click to inspect the items and item logs.", 104, -1)
            End If

            DrawMod.Draw(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), xpos + 20, 11, -0.1F, -0.1F, -0.1F, 1.0F)
            txt = "BASIC DETAIL"
            TextSize = g.MeasureString(txt, game.MarcFont16)
            textx = CInt(xpos + 20 + 91 - TextSize.Width / 2)
            texty = 11
            DrawMod.DrawTextColouredMarc(g, txt, game.MarcFont16, textx, texty + 4, Color.White, False)
            AddMouse(New Rectangle(xpos + 20, texty, 182, 24), "", "Click to inspect basic details like supply and carry statistics.", 101, -1)

            If game.Data.RuleVar(337) > 0 Then

                If game.Data.UnitObj(unitsel).IsHQ = True And game.Data.RuleVar(887) = 0 Or game.Data.UnitObj(unitsel).IsHQ = True And game.Data.RuleVar(887) = 1 And game.Data.UnitObj(unitsel).HQ = -1 Then
                    DrawMod.Draw(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), xpos + 20 + 340, 11, -0.1F, -0.1F, -0.1F, 1.0F)
                    txt = "REPL SENT OUT"
                    TextSize = g.MeasureString(txt, game.MarcFont16)
                    textx = CInt(xpos + 20 + 340 + 91 - TextSize.Width / 2)
                    texty = 11
                    DrawMod.DrawTextColouredMarc(g, txt, game.MarcFont16, textx, texty + 4, Color.White, False)
                    AddMouse(New Rectangle(xpos + 20 + 340, texty, 182, 24), "", "Click to inspect the replacement logs.", 103, -1)
                End If

                ' The received tab at offset 170 is drawn after the sent-out tab at 340, so it
                ' covers the 12-pixel overlap on its right edge.
                DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), xpos + 20 + 170, 11)
                txt = "REPL RECEIVED"
                TextSize = g.MeasureString(txt, game.MarcFont16)
                textx = CInt(xpos + 20 + 170 + 91 - TextSize.Width / 2)
                texty = 11
                DrawMod.DrawTextColouredMarc(g, txt, game.MarcFont16, textx, texty + 4, Color.White, False)
                AddMouse(New Rectangle(xpos + 20 + 170, texty, 182, 24), "", "Click to inspect the replacement logs.", 102, -1)

            End If
        ElseIf game.EditObj.SetSubViewMode = 0 Then

            ' Mode 0 (basic detail): the other tabs are drawn first, from right to left, and the
            ' basic-detail tab at offset 0 comes last.
            If game.Data.RuleVar(403) > 0 Then
                DrawMod.Draw(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), xpos + 20 + 510, 11, -0.1F, -0.1F, -0.1F, 1.0F)
                txt = "ITEMS"
                TextSize = g.MeasureString(txt, game.MarcFont16)
                textx = CInt(xpos + 20 + 510 + 91 - TextSize.Width / 2)
                texty = 11
                DrawMod.DrawTextColouredMarc(g, txt, game.MarcFont16, textx, texty + 4, Color.White, False)
                AddMouse(New Rectangle(xpos + 20 + 510, texty, 182, 24), "", "Click to inspect the items and item logs.", 104, -1)
            End If

            If game.Data.RuleVar(337) > 0 Then

                If game.Data.UnitObj(unitsel).IsHQ = True And game.Data.RuleVar(887) = 0 Or game.Data.UnitObj(unitsel).IsHQ = True And game.Data.RuleVar(887) = 1 And game.Data.UnitObj(unitsel).HQ = -1 Then
                    DrawMod.Draw(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), xpos + 20 + 340, 11, -0.1F, -0.1F, -0.1F, 1.0F)
                    txt = "REPL SENT OUT"
                    TextSize = g.MeasureString(txt, game.MarcFont16)
                    textx = CInt(xpos + 20 + 340 + 91 - TextSize.Width / 2)
                    texty = 11
                    DrawMod.DrawTextColouredMarc(g, txt, game.MarcFont16, textx, texty + 4, Color.White, False)
                    AddMouse(New Rectangle(xpos + 20 + 340, texty, 182, 24), "", "Click to inspect the replacement logs.", 103, -1)
                End If

                ' The received tab is tinted here because basic detail is the active tab in this
                ' mode.
                DrawMod.Draw(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), xpos + 20 + 170, 11, -0.1F, -0.1F, -0.1F, 1.0F)
                txt = "REPL RECEIVED"
                TextSize = g.MeasureString(txt, game.MarcFont16)
                textx = CInt(xpos + 20 + 170 + 91 - TextSize.Width / 2)
                texty = 11
                DrawMod.DrawTextColouredMarc(g, txt, game.MarcFont16, textx, texty + 4, Color.White, False)
                AddMouse(New Rectangle(xpos + 20 + 170, texty, 182, 24), "", "Click to inspect the replacement logs.", 102, -1)

            End If

            DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), xpos + 20, 11)
            txt = "BASIC DETAIL"
            TextSize = g.MeasureString(txt, game.MarcFont16)
            textx = CInt(xpos + 20 + 91 - TextSize.Width / 2)
            texty = 11
            DrawMod.DrawTextColouredMarc(g, txt, game.MarcFont16, textx, texty + 4, Color.White, False)
            AddMouse(New Rectangle(xpos + 20, texty, 182, 24), "", "Click to inspect basic details like supply and carry statistics.", 101, -1)
        End If

        '#########################

        unitsel = game.EditObj.UnitSelected
        ' obscured.x is 3 when the unit belongs to the regime whose turn it is, in round 0, or
        ' with fog of war off. Otherwise it comes from GetReconMinusHide for the current turn's
        ' regime.
        If game.Data.UnitObj(unitsel).Regime = game.Data.Turn Or game.Data.Round = 0 Or game.Data.FOWOn = False Then
            obscured.x = 3
        Else
            obscured = game.HandyFunctionsObj.GetReconMinusHide(unitsel, game.Data.Turn, False)
        End If

        ' Content columns start 16 pixels right of the panel edge, so lists begin at x 666.
        xpos = xpos + 16


        ' Units of non-allied regimes under fog of war get only the tabs and frame, and none of
        ' the four views below is built.
        If (game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(unitsel).Regime, game.Data.Turn, False) = True Or game.Data.FOWOn = False) Then


            ' Mode 0 builds three side-by-side lists at x offsets 0, 175 and 350, plus a movement
            ' list under the third. Each is painted into g as soon as it is built.
            If game.EditObj.SetSubViewMode = 0 Then

                '#FIRST SUBPART: supply

                tlist = New ListClass

                ' Rule variable 434 selects between two layouts of the supply list. This one shows
                ' stock/store pairs and attack and defence modifiers for non-HQ units. The Else
                ' branch lists request, received and lost supply on separate lines and adds a
                ' stockpile row.
                If game.Data.RuleVar(434) > 0 Then

                    If game.Data.UnitObj(unitsel).IsHQ Then
                        txt = Trim(Str(game.HandyFunctionsObj.GetRealHQSupplyPts(unitsel)))
                    Else
                        txt = Trim(Str(game.Data.UnitObj(unitsel).Supply))
                    End If

                    txt = Trim(Str(game.Data.UnitObj(unitsel).Supply))
                    ' The stock line reads supply/store, for example 250/400 when Supply is 250
                    ' and UnitSupplyStore returns 400. Trim strips the leading space that Str puts
                    ' before non-negative numbers.
                    txt2 = Trim(Str(game.HandyFunctionsObj.UnitSupplyStore(unitsel, -1)))
                    tlist.add("Supply Stock", -1, txt & "/" & txt2, "", "", "", -1, Nothing, -1)

                    If game.Data.UnitObj(unitsel).IsHQ = False Then

                        If game.HandyFunctionsObj.UnitSupplyUse(unitsel, False, -1) > 0 Then
                            ' Rounds of upkeep is Supply divided by per-round use, rounded to one
                            ' decimal and capped at 99: Supply 250 with use 30 gives 8.333, shown
                            ' as 8.3. When use is zero the division is skipped and >99 is shown
                            ' instead.
                            theunit = game.Data.UnitObj(unitsel).Supply / (game.HandyFunctionsObj.UnitSupplyUse(unitsel, False, -1))
                            theunit = System.Math.Round(theunit, 1)
                            If theunit > 99 Then theunit = 99
                            txt = Trim(Str(theunit))
                        Else
                            txt = ">99"
                        End If
                        tlist.add("Rounds of Upkeep", -1, txt, "", "", "", -1, Nothing, -1)

                    End If

                    ' Shown as received/requested. An HQ also gets a line with what it sent out
                    ' against what was asked of it.
                    txt = Trim(Str(game.Data.UnitObj(unitsel).SupplyIn)) & "/" & Trim(Str(game.Data.UnitObj(unitsel).SupplyInReq))
                    tlist.add("Supply In/Req", -1, txt, "", "", "", -1, Nothing, -1)

                    If game.Data.UnitObj(unitsel).IsHQ = True Then
                        txt = Trim(Str(game.Data.UnitObj(unitsel).SupplyOut)) & "/" & Trim(Str(game.Data.UnitObj(unitsel).SupplyReq))
                        tlist.add("Supply Out/Req", -1, txt, "", "", "", -1, Nothing, -1)
                    End If

                    If game.Data.RuleVar(435) > 0 Then

                        ' Fuel lines appear only when rule variable 435 is positive and the unit
                        ' can hold some fuel at all.
                        If game.HandyFunctionsObj.UnitMaximumFuelReserve(unitsel) > 0 Then
                            txt = Trim(Str(game.Data.UnitObj(unitsel).Fuel))
                            txt2 = Trim(Str(game.HandyFunctionsObj.UnitMaximumFuelReserve(unitsel)))
                            tlist.add("Fuel Stock", -1, txt & "/" & txt2, "", "", "", -1, Nothing, -1)
                            txt = Trim(Str(game.Data.UnitObj(unitsel).FuelReceived)) & "/" & Trim(Str(game.Data.UnitObj(unitsel).FuelRequested))
                            tlist.add("Fuel In/Req", -1, txt, "", "", "", -1, Nothing, -1)
                        End If
                    End If


                    ' Supply-base inflows of supply and fuel are listed when rule variable 462 is
                    ' positive.
                    If game.Data.RuleVar(462) > 0 Then
                        txt = Trim(Str(game.Data.UnitObj(unitsel).supplyBaseSupplyIn))
                        tlist.add("SupBase Supply", -1, txt, "", "", "", -1, Nothing, -1)

                        txt = Trim(Str(game.Data.UnitObj(unitsel).supplyBaseFuelIn))
                        tlist.add("SupBase Fuel", -1, txt, "", "", "", -1, Nothing, -1)
                    End If


                    If game.Data.UnitObj(unitsel).IsHQ = False Then

                        val1 = 0
                        val2 = 0
                        val3 = 0
                        val4 = 0
                        val7 = 0
                        val8 = 0
                        val9 = 0
                        val10 = 0


                        ' supplyuse scales attack costs by available action points. It stays 10 at
                        ' 100 AP or more; below that it is lowest AP divided by 10, floored, with
                        ' a minimum of 1. Lowest AP 45 gives 4, and lowest AP 5 gives 0, which is
                        ' raised to 1.
                        supplyuse = 10
                        lowestap = game.HandyFunctionsObj.GetLowestAp(unitsel, False)
                        If lowestap < 100 Then
                            supplyuse = System.Math.Floor(lowestap / 10)
                            If supplyuse < 1 Then supplyuse = 1
                        End If


                        ' SFList is walked from 0 to SFCount inclusive. Each total multiplies a
                        ' per-type cost by the subformation quantity, and since the sums are
                        ' Integers each step is rounded to a whole number on assignment. For
                        ' example, SupplyForAttack 3 with supplyuse 4 and Qty 5 adds 3 * 4 / 10 *
                        ' 5 = 6 to val1.
                        For cnt = 0 To game.Data.UnitObj(unitsel).SFCount
                            sfnr = game.Data.UnitObj(unitsel).SFList(cnt)
                            val1 = val1 + game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).SupplyForAttack * supplyuse / 10 * game.Data.SFObj(sfnr).Qty
                            val2 = val2 + game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).FuelForAttack * supplyuse * game.Data.SFObj(sfnr).Qty
                            val3 = val3 + game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).SupplyForAttackDef * 2 * game.Data.SFObj(sfnr).Qty
                            val4 = val4 + game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).FuelForAttackDef * 10 * game.Data.SFObj(sfnr).Qty

                            val7 = val7 + game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).SupplyForAttack * 1 * game.Data.SFObj(sfnr).Qty
                            val8 = val8 + game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).FuelForAttack * 10 * game.Data.SFObj(sfnr).Qty
                            val9 = val9 + game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).SupplyCarry * game.Data.SFObj(sfnr).Qty
                            val10 = val10 + game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).FuelCarry * game.Data.SFObj(sfnr).Qty
                        Next cnt

                        ' With val7 positive, the modifier is the fraction of full-attack supply
                        ' on hand, capped at 100: Supply 50 against a need of 200 gives 25.
                        supmod = 100
                        If val7 > 0 Then
                            supmod = 100 * System.Math.Min(1, game.Data.UnitObj(unitsel).Supply / (val7))
                        Else
                            val7 = 100
                        End If
                        ' When rule 435 is on, the fuel fraction scales it further: 25 with Fuel
                        ' 30 against 60 gives 25 * 50 / 100 = 12.5, stored as 12.
                        If game.Data.RuleVar(435) > 0 And val8 > 0 Then supmod = supmod * CInt(100 * System.Math.Min(1, game.Data.UnitObj(unitsel).Fuel / (val8))) / 100

                        ' The percentage printed below is the value returned by
                        ' GetAverageOffensiveMod_SupplyOnly, called with both flags True.
                        supmod = game.HandyFunctionsObj.GetAverageOffensiveMod_SupplyOnly(unitsel, True, True)

                        txt = supmod.ToString & "%"
                        tlist.add("100 AP Att. Mod", -1, txt, "", "", "", -1, Nothing, -1)

                        If val3 > 0 Then
                            ' The defence modifier keeps a floor of 33. No supply gives 33, half
                            ' the needed supply gives CInt(33.5) + 33 = 34 + 33 = 67, and full
                            ' supply gives 100.
                            supmod = CInt(67 * System.Math.Min(1, game.Data.UnitObj(unitsel).Supply / (val3))) + 33
                        Else
                            supmod = 100
                        End If
                        If game.Data.RuleVar(435) > 0 And val4 > 0 Then supmod = supmod * CInt(100 * System.Math.Min(1, game.Data.UnitObj(unitsel).Fuel / (val4))) / 100

                        ' As with attack, the defence percentage shown is the one
                        ' GetAverageDefensiveMod_SupplyOnly returns for the unit.
                        supmod = game.HandyFunctionsObj.GetAverageDefensiveMod_SupplyOnly(unitsel)

                        txt = supmod.ToString & "%"
                        tlist.add("100 AP Def. Mod", -1, txt, "", "", "", -1, Nothing, -1)

                    End If


                    ' Eight visible rows at width 150, placed in the panel's first column at y 59.
                    ' It is painted into g after the header below.
                    tsub = New ListSubPartClass(tlist, 8, 150, -1, game, False, "", False, False, 0, True, 60, False, OwnBitmap, xpos, 59, True, Nothing, 16)

                Else

                    If game.Data.UnitObj(unitsel).IsHQ Then

                        txt = Trim(Str(game.HandyFunctionsObj.GetRealHQSupplyPts(unitsel)))

                    Else
                        txt = Trim(Str(game.Data.UnitObj(unitsel).Supply))
                    End If
                    txt = Trim(Str(game.Data.UnitObj(unitsel).Supply))
                    ' In this layout the stock line shows Supply alone, without the store
                    ' capacity.
                    tlist.add("Supply Stock", -1, txt, "", "", "", -1, Nothing, -1)

                    If game.Data.UnitObj(unitsel).IsHQ = False Then
                        If game.HandyFunctionsObj.UnitSupplyUse(unitsel, False, -1) > 0 Then
                            ' This is the same supply-over-use ratio as Rounds of Upkeep in the
                            ' other layout, with the same 99 cap, labelled Rounds of Stock.
                            theunit = (game.Data.UnitObj(unitsel).Supply) / (game.HandyFunctionsObj.UnitSupplyUse(unitsel, False, -1))
                            theunit = System.Math.Round(theunit, 1)
                            If theunit > 99 Then theunit = 99
                            txt = Trim(Str(theunit))
                        Else
                            txt = ">99"
                        End If
                        tlist.add("Rounds of Stock", -1, txt, "", "", "", -1, Nothing, -1)

                    End If

                    ' Stockpile shows current/max and, in brackets, whole rounds left: current 75
                    ' at 20 per round shows (3), since Int truncates 3.75. The guard keeps the
                    ' division away from a zero use rate.
                    If game.HandyFunctionsObj.GetStockpileUsePerRound(unitsel) > 0 Then
                        txt = Trim(Str(Int(game.Data.UnitObj(unitsel).StockpileCurrent))) & "/" & game.HandyFunctionsObj.GetMaxStockpile(unitsel).ToString()
                        txt &= " ("
                        txt &= Trim(Str(Int(game.Data.UnitObj(unitsel).StockpileCurrent / game.HandyFunctionsObj.GetStockpileUsePerRound(unitsel))))
                        txt &= ")"
                        tlist.add("Stockpile", -1, txt, "", "", "", -1, Nothing, -1)
                    End If

                    ' Requested, received and lost supply each get their own line here instead of
                    ' a combined pair.
                    txt = Trim(Str(game.Data.UnitObj(unitsel).SupplyInReq))
                    tlist.add("Supply In Req", -1, txt, "", "", "", -1, Nothing, -1)

                    txt = Trim(Str(game.Data.UnitObj(unitsel).SupplyIn))
                    tlist.add("Supply In", -1, txt, "", "", "", -1, Nothing, -1)

                    txt = Trim(Str(game.Data.UnitObj(unitsel).SupplyLost))
                    tlist.add("Supply Lost", -1, txt, "", "", "", -1, Nothing, -1)

                    If game.Data.UnitObj(unitsel).IsHQ = True Then

                        txt = Trim(Str(game.Data.UnitObj(unitsel).SupplyReq))
                        tlist.add("Supply Out Req", -1, txt, "", "", "", -1, Nothing, -1)

                        txt = Trim(Str(game.Data.UnitObj(unitsel).SupplyOut))
                        tlist.add("Supply Out", -1, txt, "", "", "", -1, Nothing, -1)

                    End If

                    If game.Data.RuleVar(435) > 0 Then

                        ' In this layout fuel stock is shown without its maximum, followed by the
                        ' requested amount and then the received amount.
                        If game.HandyFunctionsObj.UnitMaximumFuelReserve(unitsel) > 0 Then
                            txt = Trim(Str(game.Data.UnitObj(unitsel).Fuel))
                            tlist.add("Fuel Stock", -1, txt, "", "", "", -1, Nothing, -1)
                            txt = Trim(Str(game.Data.UnitObj(unitsel).FuelRequested))
                            tlist.add("Fuel In Req", -1, txt, "", "", "", -1, Nothing, -1)
                            txt = Trim(Str(game.Data.UnitObj(unitsel).FuelReceived))
                            tlist.add("Fuel In", -1, txt, "", "", "", -1, Nothing, -1)
                        End If
                    End If

                    ' Seven visible rows in this layout, one fewer than in the compact one.
                    tsub = New ListSubPartClass(tlist, 7, 150, -1, game, False, "", False, False, 0, True, 60, False, OwnBitmap, xpos, 59, True, Nothing, 16)

                End If
                ' The header goes at y 41 and the list is painted from tsub.Paint() at the same x
                ' and y 59, just under it.
                DrawMod.DrawTextColouredMarc(g, "SUPPLY STATS", game.MarcFont8b, xpos + 7, 41, Color.White, False)
                DrawMod.DrawSimple(g, tsub.Paint(), xpos, 59)


                tlist = New ListClass
                ' The second column covers power, weight, stack points, HQ effects, subunit count,
                ' naval carry and staff; which rows appear depends on the unit.
                txt = Trim(Str(game.HandyFunctionsObj.GetPowerPtsAbsolute(unitsel, False, True)))
                tlist.add("Power points", -1, txt, "", "", "", -1, Nothing, -1)

                ' Weight is the non-sea weight plus any excess weight, summed before conversion to
                ' text.
                txt = Trim(Str(game.HandyFunctionsObj.GetUnitNonSeaWeight(unitsel, True) + game.HandyFunctionsObj.GetUnitExcessWeight(unitsel)))
                tlist.add("Weight", -1, txt, "", "", "", -1, Nothing, -1)

                txt = Trim(Str(game.HandyFunctionsObj.GetUnitStackPts(unitsel)))
                tlist.add("Stack points", -1, txt, "", "", "", -1, Nothing, -1)

                If game.Data.UnitObj(unitsel).IsHQ = False Then

                    txt = Trim(Str(game.HandyFunctionsObj.Gethqpow(unitsel, False))) & "%"
                    tlist.add("HQ Power", -1, txt, "", "", "", -1, Nothing, -1)


                    ' hqnr is the superior HQ of the selected unit. It is read through
                    ' EditObj.UnitSelected, which equals unitsel here.
                    hqnr = game.Data.UnitObj(game.EditObj.UnitSelected).HQ

                    ' Four staff percentages are fetched, two with the flag True and two with
                    ' False, and each is capped at 100 before use.
                    val1 = game.HandyFunctionsObj.GetStaffPercent(hqnr, True, 0, 0)
                    val2 = game.HandyFunctionsObj.GetStaffPercent(hqnr, True, 0, 0)
                    val5 = game.HandyFunctionsObj.GetStaffPercent(hqnr, False, 0, 0)
                    val11 = game.HandyFunctionsObj.GetStaffPercent(hqnr, False, 0, 0)

                    If val1 > 100 Then val1 = 100
                    If val2 > 100 Then val2 = 100
                    If val5 > 100 Then val5 = 100
                    If val11 > 100 Then val11 = 100

                    ' Combat mod is the capped staff percentage times GetStaffCombatMod times HQ
                    ' power / 100, plus the False-flag staff percentage times rule variable 140
                    ' times HQ power / 100. With staff 80, HQ power 50, a combat factor of 0.5 and
                    ' rule 140 at 0.2, this gives 20 + 8 = 28%.
                    val1 = val1 * game.HandyFunctionsObj.GetStaffCombatMod(hqnr) * (game.HandyFunctionsObj.Gethqpow(game.EditObj.UnitSelected, False) / 100)
                    val1 = val1 + val5 * game.Data.RuleVar(140) * (game.HandyFunctionsObj.Gethqpow(game.EditObj.UnitSelected, False) / 100)

                    ' Morale mod follows the same pattern, using GetStaffMoraleMod and rule
                    ' variable 141.
                    val2 = val2 * game.HandyFunctionsObj.GetStaffMoraleMod(hqnr) * (game.HandyFunctionsObj.Gethqpow(game.EditObj.UnitSelected, False) / 100)
                    val2 = val2 + val11 * game.Data.RuleVar(141) * (game.HandyFunctionsObj.Gethqpow(game.EditObj.UnitSelected, False) / 100)

                    txt = Trim(Str(val1)) & "%"
                    tlist.add("HQ Combat mod", -1, txt, "", "", "", -1, Nothing, -1)

                    txt = Trim(Str(val2)) & "%"
                    tlist.add("HQ Morale mod", -1, txt, "", "", "", -1, Nothing, -1)

                End If

                ' Only units linked to a historical entry (index above -1) show that entry's
                ' starting size.
                If game.Data.UnitObj(unitsel).Historical > -1 Then
                    txt = Trim(Str(game.Data.HistoricalUnitObj(game.Data.UnitObj(unitsel).Historical).StartSize))
                    tlist.add("Div Subunits", -1, txt, "", "", "", -1, Nothing, -1)
                End If


                If game.HandyFunctionsObj.HasUnitNavySF(unitsel) = True Then

                    txt = Trim(Str(game.HandyFunctionsObj.GetUnitCarryCap(unitsel, 1, False)))
                    tlist.add("Nav.carry", -1, txt, "", "", "", -1, Nothing, -1)

                    ' The used figure is total capacity minus the capacity returned with the flag
                    ' True: 10 total and 4 returned shows 6.
                    txt = Trim(Str(game.HandyFunctionsObj.GetUnitCarryCap(unitsel, 1, False) - game.HandyFunctionsObj.GetUnitCarryCap(unitsel, 1, True)))
                    tlist.add("Nav.carry used ", -1, txt, "", "", "", -1, Nothing, -1)

                End If


                ' Staff needed and staff points available are listed only for HQs.
                If game.Data.UnitObj(unitsel).IsHQ = True Then

                    txt = Trim(Str(game.HandyFunctionsObj.GetStaffNeeded(unitsel)))
                    tlist.add("Staff pts needed", -1, txt, "", "", "", -1, Nothing, -1)

                    txt = Trim(Str(game.HandyFunctionsObj.GetStaffPoints(unitsel)))
                    tlist.add("Staff points", -1, txt, "", "", "", -1, Nothing, -1)

                End If


                ' Second list at x + 175 with seven visible rows. Its header is padded with three
                ' leading spaces.
                tsub = New ListSubPartClass(tlist, 7, 150, -1, game, False, "", False, False, 0, True, 60, False, OwnBitmap, xpos + 175, 59, True, Nothing, 16)
                DrawMod.DrawTextColouredMarc(g, "   STATS", game.MarcFont8b, xpos + 7 + 175, 41, Color.White, False)
                DrawMod.DrawSimple(g, tsub.Paint(), xpos + 175, 59)


                tlist = New ListClass
                ' The regime name comes from the unit's own regime and the people name from
                ' GetUnitPeople.
                txt = game.Data.RegimeObj(game.Data.UnitObj(unitsel).Regime).Name
                tlist.add("Regime", -1, txt, "", "", "", -1, Nothing, -1)
                txt = game.Data.PeopleObj(game.HandyFunctionsObj.GetUnitPeople(unitsel)).Name
                tlist.add("People", -1, txt, "", "", "", -1, Nothing, -1)


                ' These are two rows, widened to 200 so regime and people names fit.
                tsub = New ListSubPartClass(tlist, 2, 200, -1, game, False, "", False, False, 0, True, 130, False, OwnBitmap, xpos + 350, 59, True, Nothing, 16)
                DrawMod.DrawTextColouredMarc(g, "REGIME & PEOPLE", game.MarcFont8b, xpos + 7 + 350, 41, Color.White, False)
                DrawMod.DrawSimple(g, tsub.Paint(), xpos + 350, 59)


                'SECOND SUBPART
                tlist = New ListClass
                ' Weight and carry capacity are summed per move type into fixed arrays of 100
                ' slots, indexed by the subformation type's MoveType, so move types must lie in 0
                ' to 99.
                Dim movetypeweight(99) As Integer
                Dim movetypecarry(99) As Integer
                ' The first row holds the column captions MOVETYPE, WEIGHT and CARRY.
                tlist.add("MOVETYPE", -1, "WEIGHT", "CARRY", "", "", -1, Nothing, -1)
                For cnt = 0 To game.Data.UnitObj(unitsel).SFCount
                    val1 = game.Data.UnitObj(unitsel).SFList(cnt)
                    val2 = game.Data.SFObj(val1).Type
                    movetypeweight(game.Data.SFTypeObj(val2).MoveType) = movetypeweight(game.Data.SFTypeObj(val2).MoveType) + game.Data.SFObj(val1).Qty * game.Data.SFTypeObj(val2).Weight
                    movetypecarry(game.Data.SFTypeObj(val2).MoveType) = movetypecarry(game.Data.SFTypeObj(val2).MoveType) + game.Data.SFObj(val1).Qty * game.Data.SFTypeObj(val2).CarryCap
                Next cnt
                ' val3 counts move types with positive weight. Only those get a row, labelled from
                ' TempString at the move-type index, so a type with carry but zero weight is left
                ' out.
                val3 = 0
                For cnt = 0 To 99
                    If movetypeweight(cnt) > 0 Then
                        val3 += 1
                        tlist.add(game.Data.TempString(cnt), -1, Trim(Str(movetypeweight(cnt))), Trim(Str(movetypecarry(cnt))), "", "", -1, Nothing, -1)
                    End If
                Next cnt

                'FINALLY
                If val3 > 0 Then
                    ' The box is sized for at most three data rows plus the caption row, so five
                    ' weighted move types still give a four-row box. It sits at y 123, under the
                    ' regime list in the third column.
                    If val3 > 3 Then val3 = 3
                    tsub = New ListSubPartClass(tlist, val3 + 1, 200, -1, game, False, "", False, False, 0, True, 100, False, OwnBitmap, xpos + 350, 123, True, Nothing, 16)
                    DrawMod.DrawTextColouredMarc(g, "MOVEMENT DETAILS", game.MarcFont8b, xpos + 7 + 350, 105, Color.White, False)
                    DrawMod.DrawSimple(g, tsub.Paint(), xpos + 350, 123)
                End If

            ElseIf game.EditObj.SetSubViewMode = 1 Then

                '#FIRST SUBPART: replacements requested subpart

                rlistobj = New ListClass

                ' Caption row for the received view. The REQ column also carries the type-9 total
                ' in brackets.
                rlistobj.add("REPLACEMENT TYPE", -1, "REQ", "IN", "RET", "D-RET", -1, Nothing, -1)

                ' Every people and replacement-type pair rescans the whole unit log, so the work
                ' is (PeopleCounter + 1) x (ReinfCounter + 1) x (LogCounter + 1) log reads. An
                ' entry counts when LogData1 equals the replacement type and LogData2 the people
                ' index.
                For cnt2 = 0 To game.Data.PeopleCounter
                    For cnt3 = 0 To game.Data.ReinfCounter
                        val1 = 0 : val2 = 0 : val3 = 0 : val4 = 0 : val5 = 0 : val6 = 0
                        ' The label is the replacement name followed by the first three characters
                        ' of the people name, so a replacement named Rifles for people named
                        ' Northland gives Rifles (Nor).
                        txt = game.Data.ReinfName(cnt3) & " (" & Left(game.Data.PeopleObj(cnt2).Name, 3) & ")"
                        For cnt = 0 To game.Data.UnitObj(unitsel).LogCounter
                            If game.Data.UnitObj(unitsel).LogData1(cnt) = cnt3 And game.Data.UnitObj(unitsel).LogData2(cnt) = cnt2 Then
                                ' Log types 1, 2, 3 and 4 fill REQ, IN, RET and D-RET, and type 9
                                ' fills the bracketed REQ figure. Each LogData3 amount is
                                ' multiplied by the type's ReinfRatio, so two type-1 entries of 3
                                ' and 1 with ratio 5 give REQ 20.
                                If game.Data.UnitObj(unitsel).LogType(cnt) = 1 Then val1 = val1 + game.Data.UnitObj(unitsel).LogData3(cnt) * game.Data.ReinfRatio(cnt3)
                                If game.Data.UnitObj(unitsel).LogType(cnt) = 2 Then val2 = val2 + game.Data.UnitObj(unitsel).LogData3(cnt) * game.Data.ReinfRatio(cnt3)
                                If game.Data.UnitObj(unitsel).LogType(cnt) = 3 Then val3 = val3 + game.Data.UnitObj(unitsel).LogData3(cnt) * game.Data.ReinfRatio(cnt3)
                                If game.Data.UnitObj(unitsel).LogType(cnt) = 4 Then val4 = val4 + game.Data.UnitObj(unitsel).LogData3(cnt) * game.Data.ReinfRatio(cnt3)
                                If game.Data.UnitObj(unitsel).LogType(cnt) = 9 Then val5 = val5 + game.Data.UnitObj(unitsel).LogData3(cnt) * game.Data.ReinfRatio(cnt3)
                                If game.Data.UnitObj(unitsel).LogType(cnt) = 10 Then val6 = val6 + game.Data.UnitObj(unitsel).LogData3(cnt) * game.Data.ReinfRatio(cnt3)
                            End If
                        Next cnt

                        ' A row is added only when one of the first five totals is positive. Pairs
                        ' with no matching log entries produce nothing, so the list may hold only
                        ' the caption.
                        If val1 > 0 Or val2 > 0 Or val3 > 0 Or val4 > 0 Or val5 > 0 Then
                            ' The REQ text is val1 followed by val5 in brackets, for example
                            ' 20(10).
                            rlistobj.add(txt, -1, val1.ToString & "(" & val5.ToString & ")", val2.ToString, val3.ToString, val4.ToString, -1, Nothing, -1)
                        End If

                    Next cnt3
                Next cnt2


                ' Unlike view 0, this list is not painted into g. It is registered with AddSubPart
                ' at x, y 59, sized 540 by 144, and its id is kept in rlistid.
                rlistid = AddSubPart(New ListSubPartClass(rlistobj, 8, 540, -1, game, False, "", False, False, 0, True, 360, False, OwnBitmap, xpos, 59, True, Nothing, 16), xpos, 59, 540, 144, 0)
                DrawMod.DrawTextColouredMarc(g, "REPLACEMENTS REQUESTED", game.MarcFont8b, xpos + 7, 41, Color.White, False)


            ElseIf game.EditObj.SetSubViewMode = 2 Then

                '#FIRST SUBPART: replacements sent subpart
                rlist2obj = New ListClass

                ' Sent-view columns: log types 5, 6, 7 and 8 fill REQ, OUT, D-OUT and RET, each
                ' scaled by ReinfRatio as in the received view.
                rlist2obj.add("REPLACEMENT TYPE", -1, "REQ", "OUT", "D-OUT", "RET", -1, Nothing, -1)

                For cnt2 = 0 To game.Data.PeopleCounter
                    For cnt3 = 0 To game.Data.ReinfCounter
                        val1 = 0 : val2 = 0 : val3 = 0 : val4 = 0
                        txt = game.Data.ReinfName(cnt3) & " (" & Left(game.Data.PeopleObj(cnt2).Name, 3) & ")"
                        For cnt = 0 To game.Data.UnitObj(unitsel).LogCounter
                            If game.Data.UnitObj(unitsel).LogData1(cnt) = cnt3 And game.Data.UnitObj(unitsel).LogData2(cnt) = cnt2 Then
                                If game.Data.UnitObj(unitsel).LogType(cnt) = 5 Then val1 = val1 + game.Data.UnitObj(unitsel).LogData3(cnt) * game.Data.ReinfRatio(cnt3)
                                If game.Data.UnitObj(unitsel).LogType(cnt) = 6 Then val2 = val2 + game.Data.UnitObj(unitsel).LogData3(cnt) * game.Data.ReinfRatio(cnt3)
                                If game.Data.UnitObj(unitsel).LogType(cnt) = 7 Then val3 = val3 + game.Data.UnitObj(unitsel).LogData3(cnt) * game.Data.ReinfRatio(cnt3)
                                If game.Data.UnitObj(unitsel).LogType(cnt) = 8 Then val4 = val4 + game.Data.UnitObj(unitsel).LogData3(cnt) * game.Data.ReinfRatio(cnt3)
                            End If
                        Next cnt

                        ' A row appears when any of the four totals is positive.
                        If val1 > 0 Or val2 > 0 Or val3 > 0 Or val4 > 0 Then
                            rlist2obj.add(txt, -1, val1.ToString, val2.ToString, val3.ToString, val4.ToString, -1, Nothing, -1)
                        End If

                    Next cnt3
                Next cnt2

                ' Registered the same way as the received list, with its id kept in rlist2id.
                rlist2id = AddSubPart(New ListSubPartClass(rlist2obj, 8, 540, -1, game, False, "", False, False, 0, True, 360, False, OwnBitmap, xpos, 59, True, Nothing, 16), xpos, 59, 540, 144, 0)
                DrawMod.DrawTextColouredMarc(g, "REPLACEMENTS SENT", game.MarcFont8b, xpos + 7, 41, Color.White, False)

            ElseIf game.EditObj.SetSubViewMode = 3 Then


                '#FIRST SUBPART: items subpart
                listidval = game.Data.RuleVar(404)
                ' Rule variable 404 holds the ID of the string list of item types.
                ' GetStringListByID turns that ID into the index used with StringListObj.
                listnr = game.HandyFunctionsObj.GetStringListByID(CInt(listidval))

                rlist4obj = New ListClass

                rlist4obj.add("ITEM TYPE", -1, "PRESENT", "ZONE REQ", "ZONE DELIVER", "CONSUMED", -1, Nothing, -1)

                ' Rows run from 0 to Length inclusive. Column 0 of each row is parsed with Val as
                ' the item type, so text that is not numeric gives type 0.
                For cnt2 = 0 To game.Data.StringListObj(listnr).Length
                    itemtype = Val(game.Data.StringListObj(listnr).Data(cnt2, 0))

                    'first current items

                    If IsNothing(game.Data.UnitObj(unitsel).items) = True Then game.Data.UnitObj(unitsel).items = New ItemList


                    ' The unit's item list is created empty when missing, so FindNr always has a
                    ' list to search. A result of -1 means the unit holds none of this type, and
                    ' PRESENT stays 0.
                    itemnr = game.Data.UnitObj(unitsel).items.list.FindNr(itemtype, -1, -1, -1, -1, -1)

                    itemsize = 0
                    If itemnr > -1 Then itemsize = game.Data.UnitObj(unitsel).items.list.Weight(itemnr)

                    zonedeliver = 0 : zonereq = 0
                    ' Log type 101 entries add to the delivered total and type 102 to the
                    ' requested total, matched on LogData1 equal to the item type. Unlike the
                    ' replacement views, no ratio is applied.
                    For cnt3 = 0 To game.Data.UnitObj(unitsel).LogCounter
                        If game.Data.UnitObj(unitsel).LogType(cnt3) = 101 And game.Data.UnitObj(unitsel).LogData1(cnt3) = itemtype Then
                            zonedeliver = zonedeliver + game.Data.UnitObj(unitsel).LogData3(cnt3)
                        End If
                        If game.Data.UnitObj(unitsel).LogType(cnt3) = 102 And game.Data.UnitObj(unitsel).LogData1(cnt3) = itemtype Then
                            zonereq = zonereq + game.Data.UnitObj(unitsel).LogData3(cnt3)
                        End If
                    Next cnt3

                    ' The display name comes from GetData(0, itemtype, 1) on the same string list.
                    txt = game.Data.StringListObj(listnr).GetData(0, itemtype, 1)
                    ' The counts pass through ToString into Integer variables, which convert them
                    ' straight back. val2 takes the requested total and val3 the delivered total,
                    ' so they land in the ZONE REQ and ZONE DELIVER columns, and CONSUMED is
                    ' always 0.
                    val1 = itemsize.ToString
                    val3 = zonedeliver.ToString
                    val2 = zonereq.ToString
                    val4 = 0
                    ' Item types with nothing present, requested or delivered get no row.
                    If val1 > 0 Or val2 > 0 Or val3 > 0 Or val4 > 0 Then
                        rlist4obj.add(txt, -1, val1.ToString, val2.ToString, val3.ToString, val4.ToString, -1, Nothing, -1)
                    End If
                Next

                ' Only this list widens with widthmod: from 540 to 668 wide, with its inner width
                ' going from 360 to 488. Its id is kept in rlist4id.
                rlist4id = AddSubPart(New ListSubPartClass(rlist4obj, 8, 540 + widthmod, -1, game, False, "", False, False, 0, True, 360 + widthmod, False, OwnBitmap, xpos, 59, True, Nothing, 16), xpos, 59, 540 + widthmod, 144, 0)
                DrawMod.DrawTextColouredMarc(g, "ITEMS", game.MarcFont8b, xpos + 7, 41, Color.White, False)


            End If

        End If

    End Sub


End Class
