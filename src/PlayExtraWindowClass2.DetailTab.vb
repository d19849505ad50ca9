' Draws the unit detail panel of this window for the unit in game.EditObj.UnitSelected: a gradient
' box with a frame, up to four clickable tabs along its top edge, and a body that depends on
' game.EditObj.SetSubViewMode (0 basic supply and stats lists, 1 replacements received, 2
' replacements sent, 3 items). When rule variable 701 is positive and left/right click mode is on,
' DetailTab1280 does all the drawing instead. Each tab is registered with AddMouse under an id
' from 101 to 104. Which tabs appear depends on rule variables 337, 403 and 887 and on whether the
' unit is an HQ. The basic tab paints fixed lists straight onto g, while the other three register
' their lists through AddSubPart and keep the list objects and ids in class fields.
Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass

    ''' <summary>
    ''' Draws onto g using the window width w. game.EditObj.UnitSelected must be a valid index into
    ''' game.Data.UnitObj, because every section below reads it directly.
    ''' </summary>
    Public Sub DetailTab(ByVal g As Drawing.Graphics)

        ' VB's And evaluates both operands. When the wide-screen variant takes over, nothing
        ' further in this method runs.
        If game.Data.RuleVar(701) > 0 And game.EditObj.UseLeftRightClickMode = True Then
            DetailTab1280(g)
            Exit Sub
        End If

        Dim TempSize As SizeF = New SizeF()
        Dim T1 As String
        Dim losx As Integer
        Dim losy As Integer

        Dim i As Integer
        Dim j As Integer
        Dim Nr As Integer
        Dim HqUnit As Integer
        Dim Unitno As Integer
        Dim d As String
        Dim d2 As String
        Dim DupRace As Integer
        Dim DupTotal As Integer
        Dim TotalUse As Integer
        Dim TotalFuelUse As Integer
        Dim ArtyType As Integer
        ' Several of these locals hold unrelated values in different sections below. SupplyBase,
        ' for example, holds a supply sum, then a staff percentage, then a subformation index, so
        ' read each one within its own section only.
        Dim SupplyBase As Integer
        Dim FuelBase As Integer
        Dim up As Coordinate
        Dim x As Integer

        ' In empire style the panel background, frame and item list are widened by 128 pixels
        ' through ox. The other lists keep their fixed widths.
        Dim ox As Integer = 0
        If game.EmpireStyle = True Then ox = 128

        Unitno = game.EditObj.UnitSelected

        ' Centres a 1024-wide layout in the window, then moves 440 pixels into it. For w = 1280,
        ' (1280 - 1024) / 2 = 128, so x = 568. CInt rounds half to even, so w = 1025 gives 0
        ' rather than 1 before the 440 is added.
        x = CInt((w - 1024) / 2)
        x = x + 440

        DrawMod.DrawBlockGradient2(g, x, 35, 580 + ox, 175, game.BradatroCol1, game.BradatroCol2)


        ' The frame is drawn after the gradient so it sits on top of the filled background.
        DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, x, 35, 580 + ox, 174, -1, -1)


        ' Every branch draws the same possible tabs. They are 182 pixels wide but placed 170
        ' apart, so neighbours overlap by 12 pixels. Each branch draws its selected tab last with
        ' DrawSimple so it lies on top, and draws the others with DrawMod.Draw and the -0.1 colour
        ' arguments. Tabs sit at y 11, and their 24-pixel hit regions end at y 35, where the panel
        ' begins.
        If game.EditObj.SetSubViewMode = 3 Then

            DrawMod.Draw(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), x + 20, 11, -0.1F, -0.1F, -0.1F, 1.0F)
            T1 = "BASIC DETAIL"
            TempSize = g.MeasureString(T1, game.BradatroFont16)
            ' Centres the label inside the 182-wide tab, since 91 is half the tab width. A label
            ' measuring 80 pixels starts at x + 20 + 91 - 40 = x + 71.
            losx = CInt(x + 20 + 91 - TempSize.Width / 2)
            losy = 11
            DrawMod.DrawTextColouredBradatro(g, T1, game.BradatroFont16, losx, losy + 4, System.Drawing.Color.White, False)

            ' The hit region ids are 101 basic, 102 received, 103 sent out and 104 items. This
            ' matches the order of the SetSubViewMode values 0 to 3, whose branches draw those
            ' tabs as selected.
            AddMouse(New Rectangle(x + 20, losy, 182, 24), "", "Click to inspect basic details like supply and carry statistics.", 101, -1)

            ' Both replacement tabs appear only when rule variable 337 is positive. The sent-out
            ' tab has the further HQ condition below.
            If game.Data.RuleVar(337) > 0 Then

                DrawMod.Draw(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), x + 20 + 170, 11, -0.1F, -0.1F, -0.1F, 1.0F)
                T1 = "REPL RECEIVED"
                TempSize = g.MeasureString(T1, game.BradatroFont16)
                losx = CInt(x + 20 + 170 + 91 - TempSize.Width / 2)
                losy = 11
                DrawMod.DrawTextColouredBradatro(g, T1, game.BradatroFont16, losx, losy + 4, System.Drawing.Color.White, False)
                AddMouse(New Rectangle(x + 20 + 170, losy, 182, 24), "", "Click to inspect the replacement logs.", 102, -1)

                ' And binds tighter than Or, so this reads (HQ and rule 887 is 0) or (HQ and rule
                ' 887 is 1 and the unit's own HQ field is -1). Non-HQ units never get this tab,
                ' and neither does any unit when rule 887 has another value.
                If game.Data.UnitObj(Unitno).IsHQ = True And game.Data.RuleVar(887) = 0 Or game.Data.UnitObj(Unitno).IsHQ = True And game.Data.RuleVar(887) = 1 And game.Data.UnitObj(Unitno).HQ = -1 Then
                    DrawMod.Draw(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), x + 20 + 340, 11, -0.1F, -0.1F, -0.1F, 1.0F)
                    T1 = "REPL SENT OUT"
                    TempSize = g.MeasureString(T1, game.BradatroFont16)
                    losx = CInt(x + 20 + 340 + 91 - TempSize.Width / 2)
                    losy = 11
                    DrawMod.DrawTextColouredBradatro(g, T1, game.BradatroFont16, losx, losy + 4, System.Drawing.Color.White, False)
                    AddMouse(New Rectangle(x + 20 + 340, losy, 182, 24), "", "Click to inspect the replacement logs.", 103, -1)
                End If

            End If


            ' The ITEMS tab at x + 530 appears only when rule variable 403 is positive. In this
            ' branch it is the selected tab and is drawn last.
            If game.Data.RuleVar(403) > 0 Then
                DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), x + 20 + 510, 11)
                T1 = "ITEMS"
                TempSize = g.MeasureString(T1, game.BradatroFont16)
                losx = CInt(x + 20 + 510 + 91 - TempSize.Width / 2)
                losy = 11
                DrawMod.DrawTextColouredBradatro(g, T1, game.BradatroFont16, losx, losy + 4, System.Drawing.Color.White, False)
                AddMouse(New Rectangle(x + 20 + 510, losy, 182, 24), "", "Click to inspect the items and item logs.", 104, -1)
            End If

        ElseIf game.EditObj.SetSubViewMode = 2 Then
            ' The ITEMS tab is drawn first here. That lets the selected REPL SENT OUT tab, which
            ' reaches x + 542, overlap its left 12 pixels.
            If game.Data.RuleVar(403) > 0 Then
                DrawMod.Draw(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), x + 20 + 510, 11, -0.1F, -0.1F, -0.1F, 1.0F)
                T1 = "ITEMS"
                TempSize = g.MeasureString(T1, game.BradatroFont16)
                losx = CInt(x + 20 + 510 + 91 - TempSize.Width / 2)
                losy = 11
                DrawMod.DrawTextColouredBradatro(g, T1, game.BradatroFont16, losx, losy + 4, System.Drawing.Color.White, False)
                AddMouse(New Rectangle(x + 20 + 510, losy, 182, 24), "", "Click to inspect the items and item logs.", 104, -1)
            End If

            DrawMod.Draw(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), x + 20, 11, -0.1F, -0.1F, -0.1F, 1.0F)
            T1 = "BASIC DETAIL"
            TempSize = g.MeasureString(T1, game.BradatroFont16)
            losx = CInt(x + 20 + 91 - TempSize.Width / 2)
            losy = 11
            DrawMod.DrawTextColouredBradatro(g, T1, game.BradatroFont16, losx, losy + 4, System.Drawing.Color.White, False)
            AddMouse(New Rectangle(x + 20, losy, 182, 24), "", "Click to inspect basic details like supply and carry statistics.", 101, -1)

            If game.Data.RuleVar(337) > 0 Then

                DrawMod.Draw(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), x + 20 + 170, 11, -0.1F, -0.1F, -0.1F, 1.0F)
                T1 = "REPL RECEIVED"
                TempSize = g.MeasureString(T1, game.BradatroFont16)
                losx = CInt(x + 20 + 170 + 91 - TempSize.Width / 2)
                losy = 11
                DrawMod.DrawTextColouredBradatro(g, T1, game.BradatroFont16, losx, losy + 4, System.Drawing.Color.White, False)
                AddMouse(New Rectangle(x + 20 + 170, losy, 182, 24), "", "Click to inspect the replacement logs.", 102, -1)

                If game.Data.UnitObj(Unitno).IsHQ = True And game.Data.RuleVar(887) = 0 Or game.Data.UnitObj(Unitno).IsHQ = True And game.Data.RuleVar(887) = 1 And game.Data.UnitObj(Unitno).HQ = -1 Then
                    ' The selected sent-out tab is drawn after its left neighbour and after ITEMS,
                    ' so it covers both overlaps.
                    DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), x + 20 + 340, 11)
                    T1 = "REPL SENT OUT"
                    TempSize = g.MeasureString(T1, game.BradatroFont16)
                    losx = CInt(x + 20 + 340 + 91 - TempSize.Width / 2)
                    losy = 11
                    DrawMod.DrawTextColouredBradatro(g, T1, game.BradatroFont16, losx, losy + 4, System.Drawing.Color.White, False)
                    AddMouse(New Rectangle(x + 20 + 340, losy, 182, 24), "", "Click to inspect the replacement logs.", 103, -1)
                End If

            End If
        ElseIf game.EditObj.SetSubViewMode = 1 Then

            ' As in mode 2, ITEMS goes down first so that the tabs to its left can overlap it.
            If game.Data.RuleVar(403) > 0 Then
                DrawMod.Draw(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), x + 20 + 510, 11, -0.1F, -0.1F, -0.1F, 1.0F)
                T1 = "ITEMS"
                TempSize = g.MeasureString(T1, game.BradatroFont16)
                losx = CInt(x + 20 + 510 + 91 - TempSize.Width / 2)
                losy = 11
                DrawMod.DrawTextColouredBradatro(g, T1, game.BradatroFont16, losx, losy + 4, System.Drawing.Color.White, False)
                AddMouse(New Rectangle(x + 20 + 510, losy, 182, 24), "", "Click to inspect the items and item logs.", 104, -1)
            End If
            DrawMod.Draw(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), x + 20, 11, -0.1F, -0.1F, -0.1F, 1.0F)
            T1 = "BASIC DETAIL"
            TempSize = g.MeasureString(T1, game.BradatroFont16)
            losx = CInt(x + 20 + 91 - TempSize.Width / 2)
            losy = 11
            DrawMod.DrawTextColouredBradatro(g, T1, game.BradatroFont16, losx, losy + 4, System.Drawing.Color.White, False)
            AddMouse(New Rectangle(x + 20, losy, 182, 24), "", "Click to inspect basic details like supply and carry statistics.", 101, -1)

            If game.Data.RuleVar(337) > 0 Then

                ' REPL SENT OUT is drawn before REPL RECEIVED here. That lets the selected
                ' received tab cover the 12-pixel overlap on its right.
                If game.Data.UnitObj(Unitno).IsHQ = True And game.Data.RuleVar(887) = 0 Or game.Data.UnitObj(Unitno).IsHQ = True And game.Data.RuleVar(887) = 1 And game.Data.UnitObj(Unitno).HQ = -1 Then
                    DrawMod.Draw(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), x + 20 + 340, 11, -0.1F, -0.1F, -0.1F, 1.0F)
                    T1 = "REPL SENT OUT"
                    TempSize = g.MeasureString(T1, game.BradatroFont16)
                    losx = CInt(x + 20 + 340 + 91 - TempSize.Width / 2)
                    losy = 11
                    DrawMod.DrawTextColouredBradatro(g, T1, game.BradatroFont16, losx, losy + 4, System.Drawing.Color.White, False)
                    AddMouse(New Rectangle(x + 20 + 340, losy, 182, 24), "", "Click to inspect the replacement logs.", 103, -1)
                End If

                ' The selected REPL RECEIVED tab overlaps BASIC DETAIL on its left and REPL SENT
                ' OUT on its right.
                DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), x + 20 + 170, 11)
                T1 = "REPL RECEIVED"
                TempSize = g.MeasureString(T1, game.BradatroFont16)
                losx = CInt(x + 20 + 170 + 91 - TempSize.Width / 2)
                losy = 11
                DrawMod.DrawTextColouredBradatro(g, T1, game.BradatroFont16, losx, losy + 4, System.Drawing.Color.White, False)
                AddMouse(New Rectangle(x + 20 + 170, losy, 182, 24), "", "Click to inspect the replacement logs.", 102, -1)
            End If
        ElseIf game.EditObj.SetSubViewMode = 0 Then
            ' In mode 0 the order runs right to left, ending with the selected BASIC DETAIL tab.
            If game.Data.RuleVar(403) > 0 Then
                DrawMod.Draw(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), x + 20 + 510, 11, -0.1F, -0.1F, -0.1F, 1.0F)
                T1 = "ITEMS"
                TempSize = g.MeasureString(T1, game.BradatroFont16)
                losx = CInt(x + 20 + 510 + 91 - TempSize.Width / 2)
                losy = 11
                DrawMod.DrawTextColouredBradatro(g, T1, game.BradatroFont16, losx, losy + 4, System.Drawing.Color.White, False)
                AddMouse(New Rectangle(x + 20 + 510, losy, 182, 24), "", "Click to inspect the items and item logs.", 104, -1)
            End If

            If game.Data.RuleVar(337) > 0 Then


                If game.Data.UnitObj(Unitno).IsHQ = True And game.Data.RuleVar(887) = 0 Or game.Data.UnitObj(Unitno).IsHQ = True And game.Data.RuleVar(887) = 1 And game.Data.UnitObj(Unitno).HQ = -1 Then
                    DrawMod.Draw(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), x + 20 + 340, 11, -0.1F, -0.1F, -0.1F, 1.0F)
                    T1 = "REPL SENT OUT"
                    TempSize = g.MeasureString(T1, game.BradatroFont16)
                    losx = CInt(x + 20 + 340 + 91 - TempSize.Width / 2)
                    losy = 11
                    DrawMod.DrawTextColouredBradatro(g, T1, game.BradatroFont16, losx, losy + 4, System.Drawing.Color.White, False)
                    AddMouse(New Rectangle(x + 20 + 340, losy, 182, 24), "", "Click to inspect the replacement logs.", 103, -1)
                End If


                DrawMod.Draw(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), x + 20 + 170, 11, -0.1F, -0.1F, -0.1F, 1.0F)

                T1 = "REPL RECEIVED"
                TempSize = g.MeasureString(T1, game.BradatroFont16)
                losx = CInt(x + 20 + 170 + 91 - TempSize.Width / 2)
                losy = 11
                DrawMod.DrawTextColouredBradatro(g, T1, game.BradatroFont16, losx, losy + 4, System.Drawing.Color.White, False)
                AddMouse(New Rectangle(x + 20 + 170, losy, 182, 24), "", "Click to inspect the replacement logs.", 102, -1)
            End If

            ' The selected basic tab is drawn last, over the left edge of REPL RECEIVED.
            DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.MARCLARGETAB, 0), x + 20, 11)
            T1 = "BASIC DETAIL"
            TempSize = g.MeasureString(T1, game.BradatroFont16)
            losx = CInt(x + 20 + 91 - TempSize.Width / 2)
            losy = 11
            DrawMod.DrawTextColouredBradatro(g, T1, game.BradatroFont16, losx, losy + 4, System.Drawing.Color.White, False)
            AddMouse(New Rectangle(x + 20, losy, 182, 24), "", "Click to inspect basic details like supply and carry statistics.", 101, -1)
        End If

        ' Reads the same selected unit again before the body is drawn.
        Unitno = game.EditObj.UnitSelected

        ' For units of the current regime, in round 0, or with fog of war off, only up.x is set,
        ' to 3. Otherwise the whole coordinate comes from GetReconMinusHide for the current turn.
        If game.Data.UnitObj(Unitno).Regime = game.Data.Turn Or game.Data.Round = 0 Or Not game.Data.FOWOn Then
            up.x = 3
        Else
            up = game.HandyFunctionsObj.GetReconMinusHide(Unitno, game.Data.Turn, False)
        End If

        ' Body content starts 16 pixels inside the panel. Every list position below is relative to
        ' this shifted x.
        x = x + 16

        ' Units that are neither the current regime nor an ally under fog of war get only the
        ' frame and tabs. No statistics are drawn for them.
        If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(Unitno).Regime, game.Data.Turn, False) Or game.Data.FOWOn = False Then

            Dim listobj As ListClass
            Dim listpart As ListSubPartClass
            Dim t As Single
            Dim Comm As Integer
            If game.EditObj.SetSubViewMode = 0 Then

                listobj = New ListClass()

                ' A positive rule 434 selects the compact layout with paired values such as
                ' stock/capacity. Otherwise each figure gets a row of its own.
                If game.Data.RuleVar(434) > 0 Then

                    If game.Data.UnitObj(Unitno).IsHQ Then
                        d = Trim(Str(game.HandyFunctionsObj.GetRealHQSupplyPts(Unitno)))
                    Else
                        d = Trim(Str(game.Data.UnitObj(Unitno).Supply))
                    End If

                    ' The Supply Stock row pairs the unit's own Supply with its capacity from
                    ' UnitSupplyStore(Unitno, -1). Str puts a space before non-negative numbers,
                    ' which Trim removes.
                    d = Trim(Str(game.Data.UnitObj(Unitno).Supply))
                    d2 = Trim(Str(game.HandyFunctionsObj.UnitSupplyStore(Unitno, -1)))
                    listobj.add("Supply Stock", -1, d & "/" & d2, "", "", "", -1, Nothing, -1)


                    If game.Data.UnitObj(Unitno).IsHQ = False Then
                        If game.HandyFunctionsObj.UnitSupplyUse(Unitno, False, -1) > 0 Then
                            ' Rounds of upkeep is Supply divided by the per-round use, rounded to
                            ' one decimal with banker's rounding and capped at 99. Supply 250 with
                            ' a use of 40 gives 6.25, shown as 6.2. A use of zero or less shows
                            ' ">99", so the division never sees zero.
                            t = CSng((game.Data.UnitObj(Unitno).Supply) / (game.HandyFunctionsObj.UnitSupplyUse(Unitno, False, -1)))
                            t = CSng(Math.Round(t, 1))
                            If t > 99 Then t = 99
                            d = Trim(Str(t))
                        Else
                            d = ">99"
                        End If
                        listobj.add("Rounds of Upkeep", -1, d, "", "", "", -1, Nothing, -1)
                    End If

                    ' Shown as received/requested, for example 40 received of 60 requested reads
                    ' "40/60".
                    d = Trim(Str(game.Data.UnitObj(Unitno).SupplyIn)) & "/" & Trim(Str(game.Data.UnitObj(Unitno).SupplyInReq))
                    listobj.add("Supply In/Req", -1, d, "", "", "", -1, Nothing, -1)

                    ' Only HQs pass supply on to other units, so only they get the outgoing pair.
                    If game.Data.UnitObj(Unitno).IsHQ = True Then
                        d = Trim(Str(game.Data.UnitObj(Unitno).SupplyOut)) & "/" & Trim(Str(game.Data.UnitObj(Unitno).SupplyReq))
                        listobj.add("Supply Out/Req", -1, d, "", "", "", -1, Nothing, -1)
                    End If

                    If game.Data.RuleVar(435) > 0 Then

                        ' Fuel rows appear only when rule 435 is positive and the unit can hold
                        ' some fuel at all.
                        If game.HandyFunctionsObj.UnitMaximumFuelReserve(Unitno) > 0 Then
                            d = Trim(Str(game.Data.UnitObj(Unitno).Fuel))
                            d2 = Trim(Str(game.HandyFunctionsObj.UnitMaximumFuelReserve(Unitno)))
                            listobj.add("Fuel Stock", -1, d & "/" & d2, "", "", "", -1, Nothing, -1)
                            d = Trim(Str(game.Data.UnitObj(Unitno).FuelReceived)) & "/" & Trim(Str(game.Data.UnitObj(Unitno).FuelRequested))
                            listobj.add("Fuel In/Req", -1, d, "", "", "", -1, Nothing, -1)
                        End If
                    End If


                    ' Supply-base receipts appear as two rows only when rule 462 is positive.
                    If game.Data.RuleVar(462) > 0 Then
                        d = Trim(Str(game.Data.UnitObj(Unitno).supplyBaseSupplyIn))
                        listobj.add("SupBase Supply", -1, d, "", "", "", -1, Nothing, -1)
                        d = Trim(Str(game.Data.UnitObj(Unitno).supplyBaseFuelIn))
                        listobj.add("SupBase Fuel", -1, d, "", "", "", -1, Nothing, -1)
                    End If


                    ' The attack and defence modifier rows are built for non-HQ units only.
                    If game.Data.UnitObj(Unitno).IsHQ = False Then
                        SupplyBase = 0
                        FuelBase = 0
                        TotalUse = 0
                        TotalFuelUse = 0
                        Dim nfx As Integer = 0
                        Dim fuelcarrybase As Integer = 0
                        Dim carrybase As Integer = 0
                        Dim fuelcarry As Integer = 0
                        Dim mulmod As Integer = 10
                        ' mulmod scales by the unit's lowest action points. It is 10 at 100 AP or
                        ' more, otherwise AP / 10 rounded down with a floor of 1, so 45 AP gives 4
                        ' and 5 AP gives 1.
                        DupTotal = game.HandyFunctionsObj.GetLowestAp(Unitno, False)
                        If DupTotal < 100 Then
                            mulmod = CInt(Math.Floor(DupTotal / 10))
                            If mulmod < 1 Then mulmod = 1
                        End If

                        ' Sums each subformation type's per-unit figures times its quantity over
                        ' SFList(0) through SFList(SFCount). The bound is inclusive, so SFCount
                        ' acts as the last used index, and -1 skips the loop.
                        For i = 0 To game.Data.UnitObj(Unitno).SFCount
                            j = game.Data.UnitObj(Unitno).SFList(i)
                            SupplyBase = SupplyBase + game.Data.SFTypeObj(game.Data.SFObj(j).Type).SupplyForAttack * mulmod / 10 * game.Data.SFObj(j).Qty
                            FuelBase = FuelBase + (game.Data.SFTypeObj(game.Data.SFObj(j).Type).FuelForAttack * mulmod) * game.Data.SFObj(j).Qty

                            TotalUse = TotalUse + game.Data.SFTypeObj(game.Data.SFObj(j).Type).SupplyForAttackDef * 2 * game.Data.SFObj(j).Qty
                            TotalFuelUse = TotalFuelUse + (game.Data.SFTypeObj(game.Data.SFObj(j).Type).FuelForAttackDef * 10) * game.Data.SFObj(j).Qty

                            nfx = nfx + game.Data.SFTypeObj(game.Data.SFObj(j).Type).SupplyForAttack * 1 * game.Data.SFObj(j).Qty


                            fuelcarrybase = fuelcarrybase + (game.Data.SFTypeObj(game.Data.SFObj(j).Type).FuelForAttack * 10) * game.Data.SFObj(j).Qty

                            carrybase = carrybase + game.Data.SFTypeObj(game.Data.SFObj(j).Type).SupplyCarry * game.Data.SFObj(j).Qty
                            fuelcarry = fuelcarry + game.Data.SFTypeObj(game.Data.SFObj(j).Type).FuelCarry * game.Data.SFObj(j).Qty
                        Next i
                        Dim AmmCapPer As Integer = 100


                        If nfx > 0 Then
                            AmmCapPer = CInt(100 * Math.Min(1, game.Data.UnitObj(Unitno).Supply / nfx))
                        Else
                            nfx = 100
                        End If


                        If game.Data.RuleVar(435) > 0 And fuelcarrybase > 0 Then
                            AmmCapPer = CInt(AmmCapPer * CInt(100 * Math.Min(1, game.Data.UnitObj(Unitno).Fuel / fuelcarrybase)) / 100)
                        End If

                        ' The displayed attack percentage is the unit's average offensive modifier
                        ' as returned by GetAverageOffensiveMod.
                        AmmCapPer = game.HandyFunctionsObj.GetAverageOffensiveMod(Unitno)
                        d = AmmCapPer.ToString & "%"
                        listobj.add("100 AP Att. Mod", -1, d, "", "", "", -1, Nothing, -1)




                        If TotalUse > 0 Then


                            AmmCapPer = CInt(67 * Math.Min(1, game.Data.UnitObj(Unitno).Supply / TotalUse)) + 33

                        Else
                            AmmCapPer = 100
                        End If

                        If game.Data.RuleVar(435) > 0 And TotalFuelUse > 0 Then
                            AmmCapPer = CInt(AmmCapPer * CInt(100 * Math.Min(1, game.Data.UnitObj(Unitno).Fuel / TotalFuelUse)) / 100)
                        End If
                        ' The defence row likewise shows GetAverageDefensiveMod.
                        AmmCapPer = game.HandyFunctionsObj.GetAverageDefensiveMod(Unitno)


                        d = AmmCapPer.ToString & "%"
                        listobj.add("100 AP Def. Mod", -1, d, "", "", "", -1, Nothing, -1)

                    End If

                    ' The list is built at (x, 59), the same origin at which its painted bitmap is
                    ' drawn below.
                    listpart = New ListSubPartClass(listobj, 8, 150, -1, game, False, "", False, False, 0, True, 60, False, OwnBitmap, x, 59, True, Nothing, 16)

                Else

                    If game.Data.UnitObj(Unitno).IsHQ Then
                        d = Trim(Str(game.HandyFunctionsObj.GetRealHQSupplyPts(Unitno)))
                    Else
                        d = Trim(Str(game.Data.UnitObj(Unitno).Supply))
                    End If

                    d = Trim(Str(game.Data.UnitObj(Unitno).Supply))
                    listobj.add("Supply Stock", -1, d, "", "", "", -1, Nothing, -1)


                    ' Uses the same rounds calculation as the compact layout, including the 99 cap
                    ' and the ">99" case, under a different label.
                    If game.Data.UnitObj(Unitno).IsHQ = False Then
                        If game.HandyFunctionsObj.UnitSupplyUse(Unitno, False, -1) > 0 Then
                            t = CSng((game.Data.UnitObj(Unitno).Supply) / (game.HandyFunctionsObj.UnitSupplyUse(Unitno, False, -1)))
                            t = CSng(Math.Round(t, 1))
                            If t > 99 Then t = 99
                            d = Trim(Str(t))
                        Else
                            d = ">99"
                        End If
                        listobj.add("Rounds of Stock", -1, d, "", "", "", -1, Nothing, -1)
                    End If


                    ' The stockpile row appears only when the unit uses some stockpile each round,
                    ' which also keeps the division safe. It shows current/max and whole rounds
                    ' left, with Int truncating. 120 current, 200 max and 25 per round gives
                    ' "120/200 (4)".
                    If game.HandyFunctionsObj.GetStockpileUsePerRound(Unitno) > 0 Then
                        d = Trim(Str(Int(game.Data.UnitObj(Unitno).StockpileCurrent))) & "/" & game.HandyFunctionsObj.GetMaxStockpile(Unitno).ToString
                        d &= " ("
                        d &= Trim(Str(Int(game.Data.UnitObj(Unitno).StockpileCurrent / game.HandyFunctionsObj.GetStockpileUsePerRound(Unitno))))
                        d &= ")"
                        listobj.add("Stockpile", -1, d, "", "", "", -1, Nothing, -1)
                    End If


                    d = Trim(Str(game.Data.UnitObj(Unitno).SupplyInReq))
                    listobj.add("Supply In Req", -1, d, "", "", "", -1, Nothing, -1)

                    d = Trim(Str(game.Data.UnitObj(Unitno).SupplyIn))
                    listobj.add("Supply In", -1, d, "", "", "", -1, Nothing, -1)

                    d = Trim(Str(game.Data.UnitObj(Unitno).SupplyLost))
                    listobj.add("Supply Lost", -1, d, "", "", "", -1, Nothing, -1)


                    If game.Data.UnitObj(Unitno).IsHQ = True Then
                        d = Trim(Str(game.Data.UnitObj(Unitno).SupplyReq))
                        listobj.add("Supply Out Req", -1, d, "", "", "", -1, Nothing, -1)
                        d = Trim(Str(game.Data.UnitObj(Unitno).SupplyOut))
                        listobj.add("Supply Out", -1, d, "", "", "", -1, Nothing, -1)
                    End If


                    ' The detailed layout splits the fuel pair into separate stock, requested and
                    ' received rows, under the same two fuel conditions.
                    If game.Data.RuleVar(435) > 0 Then
                        If game.HandyFunctionsObj.UnitMaximumFuelReserve(Unitno) > 0 Then
                            d = Trim(Str(game.Data.UnitObj(Unitno).Fuel))
                            listobj.add("Fuel Stock", -1, d, "", "", "", -1, Nothing, -1)
                            d = Trim(Str(game.Data.UnitObj(Unitno).FuelRequested))
                            listobj.add("Fuel In Req", -1, d, "", "", "", -1, Nothing, -1)
                            d = Trim(Str(game.Data.UnitObj(Unitno).FuelReceived))
                            listobj.add("Fuel In", -1, d, "", "", "", -1, Nothing, -1)
                        End If
                    End If

                    listpart = New ListSubPartClass(listobj, 7, 150, -1, game, False, "", False, False, 0, True, 60, False, OwnBitmap, x, 59, True, Nothing, 16)

                End If
                ' Section headings sit at y 41, and the lists start 18 pixels lower at y 59.
                DrawMod.DrawTextColouredBradatro(g, "SUPPLY STATS", game.BradatroFont8b, x + 7, 41, System.Drawing.Color.White, False)

                ' Each basic-tab list is painted once as a bitmap rather than registered through
                ' AddSubPart, so it is not a separate subpart of the window.
                DrawMod.DrawSimple(g, listpart.Paint(), x, 59)


                ' The second column starts 175 pixels to the right of the supply column.
                listobj = New ListClass()


                d = Trim(Str(game.HandyFunctionsObj.GetPowerPtsAbsolute(Unitno, False, True)))
                listobj.add("Power points", -1, d, "", "", "", -1, Nothing, -1)

                ' Weight is the unit's non-sea weight plus its excess weight.
                d = Trim(Str(game.HandyFunctionsObj.GetUnitNonSeaWeight(Unitno, True) + game.HandyFunctionsObj.GetUnitExcessWeight(Unitno)))
                listobj.add("Weight", -1, d, "", "", "", -1, Nothing, -1)

                d = Trim(Str(game.HandyFunctionsObj.GetUnitStackPts(Unitno)))
                listobj.add("Stack points", -1, d, "", "", "", -1, Nothing, -1)

                If game.Data.UnitObj(Unitno).IsHQ = False Then

                    d = Trim(Str(game.HandyFunctionsObj.Gethqpow(Unitno, False))) & "%"
                    listobj.add("HQ Power", -1, d, "", "", "", -1, Nothing, -1)


                    ' Staff figures come from the HQ of the selected unit, not from the unit
                    ' itself.
                    HqUnit = game.Data.UnitObj(game.EditObj.UnitSelected).HQ
                    ' Both the combat and morale figures start from the same two staff
                    ' percentages, and each percentage is clamped to 100 below.
                    SupplyBase = game.HandyFunctionsObj.GetStaffPercent(HqUnit, True, 0, 0)
                    FuelBase = game.HandyFunctionsObj.GetStaffPercent(HqUnit, True, 0, 0)

                    ArtyType = game.HandyFunctionsObj.GetStaffPercent(HqUnit, False, 0, 0)
                    TotalFuelUse = game.HandyFunctionsObj.GetStaffPercent(HqUnit, False, 0, 0)



                    If SupplyBase > 100 Then SupplyBase = 100
                    If FuelBase > 100 Then FuelBase = 100
                    If ArtyType > 100 Then ArtyType = 100
                    If TotalFuelUse > 100 Then TotalFuelUse = 100

                    ' Combat mod = staff% × GetStaffCombatMod × HQ power / 100, plus the second
                    ' staff percentage × RuleVar(140) × HQ power / 100, rounded with CInt at each
                    ' step. With 80%, a combat mod of 1.2 and HQ power 50, the first term is 48. A
                    ' second percentage of 60 then adds 60 × RuleVar(140) × 0.5.
                    SupplyBase = CInt(SupplyBase * game.HandyFunctionsObj.GetStaffCombatMod(HqUnit) * (game.HandyFunctionsObj.Gethqpow(game.EditObj.UnitSelected, False) / 100))
                    SupplyBase = CInt(SupplyBase + ArtyType * game.Data.RuleVar(140) * (game.HandyFunctionsObj.Gethqpow(game.EditObj.UnitSelected, False) / 100))

                    ' The morale figure follows the same two-step formula, using GetStaffMoraleMod
                    ' and RuleVar(141).
                    FuelBase = CInt(FuelBase * game.HandyFunctionsObj.GetStaffMoraleMod(HqUnit) * (game.HandyFunctionsObj.Gethqpow(game.EditObj.UnitSelected, False) / 100))
                    FuelBase = CInt(FuelBase + TotalFuelUse * game.Data.RuleVar(141) * (game.HandyFunctionsObj.Gethqpow(game.EditObj.UnitSelected, False) / 100))


                    d = Trim(Str(SupplyBase)) & "%"
                    listobj.add("HQ Combat mod", -1, d, "", "", "", -1, Nothing, -1)

                    d = Trim(Str(FuelBase)) & "%"
                    listobj.add("HQ Morale mod", -1, d, "", "", "", -1, Nothing, -1)

                End If

                ' Historical is -1 when the unit has no historical unit, and then the subunit row
                ' is left out.
                If game.Data.UnitObj(Unitno).Historical > -1 Then
                    d = Trim(Str(game.Data.HistoricalUnitObj(game.Data.UnitObj(Unitno).Historical).StartSize))
                    listobj.add("Div Subunits", -1, d, "", "", "", -1, Nothing, -1)
                End If

                If game.HandyFunctionsObj.HasUnitNavySF(Unitno) Then
                    d = Trim(Str(game.HandyFunctionsObj.GetUnitCarryCap(Unitno, 1, False)))
                    listobj.add("Nav.carry", -1, d, "", "", "", -1, Nothing, -1)

                    ' Carry used is the difference between GetUnitCarryCap called with False and
                    ' called with True.
                    d = Trim(Str(game.HandyFunctionsObj.GetUnitCarryCap(Unitno, 1, False) - game.HandyFunctionsObj.GetUnitCarryCap(Unitno, 1, True)))
                    listobj.add("Nav.carry used ", -1, d, "", "", "", -1, Nothing, -1)
                End If


                ' Staff needs and staff points are listed only for HQs.
                If game.Data.UnitObj(Unitno).IsHQ = True Then
                    d = Trim(Str(game.HandyFunctionsObj.GetStaffNeeded(Unitno)))
                    listobj.add("Staff pts needed", -1, d, "", "", "", -1, Nothing, -1)


                    d = Trim(Str(game.HandyFunctionsObj.GetStaffPoints(Unitno)))
                    listobj.add("Staff points", -1, d, "", "", "", -1, Nothing, -1)
                End If


                listpart = New ListSubPartClass(listobj, 7, 150, -1, game, False, "", False, False, 0, True, 60, False, OwnBitmap, x + 175, 59, True, Nothing, 16)
                DrawMod.DrawTextColouredBradatro(g, "   STATS", game.BradatroFont8b, x + 7 + 175, 41, System.Drawing.Color.White, False)

                DrawMod.DrawSimple(g, listpart.Paint(), x + 175, 59)


                listobj = New ListClass()
                d = game.Data.RegimeObj(game.Data.UnitObj(Unitno).Regime).Name
                listobj.add("Regime", -1, d, "", "", "", -1, Nothing, -1)


                ' GetUnitPeople's result is converted with CInt and used as an index into
                ' PeopleObj.
                d = game.Data.PeopleObj(CInt(game.HandyFunctionsObj.GetUnitPeople(Unitno))).Name
                listobj.add("People", -1, d, "", "", "", -1, Nothing, -1)


                listpart = New ListSubPartClass(listobj, 1, 200, -1, game, False, "", False, False, 0, True, 130, False, OwnBitmap, x + 350, 59, True, Nothing, 16)

                DrawMod.DrawTextColouredBradatro(g, "REGIME & PEOPLE", game.BradatroFont8b, x + 7 + 350, 41, System.Drawing.Color.White, False)

                DrawMod.DrawSimple(g, listpart.Paint(), x + 350, 59)


                listobj = New ListClass()

                ' Weight and carry capacity are bucketed by move type. The move type index must
                ' lie in 0 to 99 to fit these arrays, and each bucket adds quantity × per-type
                ' value.
                Dim movetypelist(99) As Integer
                Dim carrylist(99) As Integer
                ' The first row is a column header, which is why the list height below adds one.
                listobj.add("MOVETYPE", -1, "WEIGHT", "CARRY", "", "", -1, Nothing, -1)

                For i = 0 To game.Data.UnitObj(Unitno).SFCount
                    ' SupplyBase and FuelBase are reused here as the subformation index and its
                    ' type index.
                    SupplyBase = game.Data.UnitObj(Unitno).SFList(i)
                    FuelBase = game.Data.SFObj(SupplyBase).Type

                    movetypelist(game.Data.SFTypeObj(FuelBase).MoveType) += game.Data.SFObj(SupplyBase).Qty * game.Data.SFTypeObj(FuelBase).Weight
                    carrylist(game.Data.SFTypeObj(FuelBase).MoveType) += game.Data.SFObj(SupplyBase).Qty * game.Data.SFTypeObj(FuelBase).CarryCap
                Next

                ' TotalUse now counts move-type rows. A move type with carry capacity but zero
                ' weight gets no row.
                TotalUse = 0
                For i = 0 To 99
                    If movetypelist(i) > 0 Then
                        TotalUse += 1
                        listobj.add(game.Data.TempString(i), -1, Trim(Str(movetypelist(i))), Trim(Str(carrylist(i))), "", "", -1, Nothing, -1)
                    End If
                Next i


                ' The list height is the row count capped at 3, plus the header row, so two move
                ' types give 3. The section is skipped entirely when no move type has weight.
                If TotalUse > 0 Then
                    If TotalUse > 3 Then TotalUse = 3
                    listpart = New ListSubPartClass(listobj, TotalUse + 1, 200, -1, game, False, "", False, False, 0, True, 100, False, OwnBitmap, x + 350, 123, True, Nothing, 16)
                    DrawMod.DrawTextColouredBradatro(g, "MOVEMENT DETAILS", game.BradatroFont8b, x + 7 + 350, 105, System.Drawing.Color.White, False)

                    DrawMod.DrawSimple(g, listpart.Paint(), x + 350, 123)
                End If
            ElseIf game.EditObj.SetSubViewMode = 1 Then


                rlistobj = New ListClass()


                ' The header gives the column order REQ, IN, RET and D-RET used for every row
                ' below.
                rlistobj.add("REPLACEMENT TYPE", -1, "REQ", "IN", "RET", "D-RET", -1, Nothing, -1)
                ' Each pair of people and reinforcement type is tried, with both counters
                ' inclusive. Every pair scans the unit's whole log, so the work grows with people
                ' × types × log entries.
                For Nr = 0 To game.Data.PeopleCounter
                    For Comm = 0 To game.Data.ReinfCounter
                        SupplyBase = 0
                        FuelBase = 0
                        TotalUse = 0
                        TotalFuelUse = 0
                        ArtyType = 0
                        DupRace = 0
                        ' The row label is the reinforcement type name plus the first three
                        ' characters of the people's name.
                        d = game.Data.ReinfName(Comm) & " (" & Left(game.Data.PeopleObj(Nr).Name, 3) & ")"

                        For i = 0 To game.Data.UnitObj(Unitno).LogCounter
                            ' Log entries match on LogData1 = reinforcement type and LogData2 =
                            ' people, and LogData3 is scaled by that type's ReinfRatio. Types 1 to
                            ' 4 feed REQ, IN, RET and D-RET, and type 9 appears in brackets after
                            ' REQ. A type-1 entry of 3 and a type-9 entry of 1 with ratio 10 give
                            ' "30(10)".
                            If game.Data.UnitObj(Unitno).LogData1(i) = Comm And game.Data.UnitObj(Unitno).LogData2(i) = Nr Then
                                If game.Data.UnitObj(Unitno).LogType(i) = 1 Then SupplyBase = SupplyBase + game.Data.UnitObj(Unitno).LogData3(i) * game.Data.ReinfRatio(Comm)
                                If game.Data.UnitObj(Unitno).LogType(i) = 2 Then FuelBase = FuelBase + game.Data.UnitObj(Unitno).LogData3(i) * game.Data.ReinfRatio(Comm)
                                If game.Data.UnitObj(Unitno).LogType(i) = 3 Then TotalUse = TotalUse + game.Data.UnitObj(Unitno).LogData3(i) * game.Data.ReinfRatio(Comm)
                                If game.Data.UnitObj(Unitno).LogType(i) = 4 Then TotalFuelUse = TotalFuelUse + game.Data.UnitObj(Unitno).LogData3(i) * game.Data.ReinfRatio(Comm)
                                If game.Data.UnitObj(Unitno).LogType(i) = 9 Then ArtyType = ArtyType + game.Data.UnitObj(Unitno).LogData3(i) * game.Data.ReinfRatio(Comm)
                                If game.Data.UnitObj(Unitno).LogType(i) = 10 Then DupRace = DupRace + game.Data.UnitObj(Unitno).LogData3(i) * game.Data.ReinfRatio(Comm)
                            End If
                        Next i
                        ' Pairs whose shown totals are all zero get no row.
                        If SupplyBase > 0 Or FuelBase > 0 Or TotalUse > 0 Or TotalFuelUse > 0 Or ArtyType > 0 Then rlistobj.add(d, -1, SupplyBase.ToString & "(" & ArtyType.ToString & ")", FuelBase.ToString, TotalUse.ToString, TotalFuelUse.ToString, -1, Nothing, -1)
                    Next Comm
                Next Nr

                ' The list is registered as a window subpart at (x, 59), 540 by 144. The list
                ' object and the returned id are kept in the class fields rlistobj and rlistid.
                rlistid = AddSubPart(New ListSubPartClass(rlistobj, 8, 540, -1, game, False, "", False, False, 0, True, 360, False, OwnBitmap, x, 59, True, Nothing, 16), x, 59, 540, 144, 0)

                DrawMod.DrawTextColouredBradatro(g, "REPLACEMENTS REQUESTED", game.BradatroFont8b, x + 7, 41, System.Drawing.Color.White, False)

            ElseIf game.EditObj.SetSubViewMode = 2 Then

                rlist2obj = New ListClass()


                ' The header gives the column order REQ, OUT, D-OUT and RET, filled from log types
                ' 5, 6, 7 and 8 in that order.
                rlist2obj.add("REPLACEMENT TYPE", -1, "REQ", "OUT", "D-OUT", "RET", -1, Nothing, -1)
                For Nr = 0 To game.Data.PeopleCounter
                    For Comm = 0 To game.Data.ReinfCounter
                        SupplyBase = 0
                        FuelBase = 0
                        TotalUse = 0
                        TotalFuelUse = 0

                        d = game.Data.ReinfName(Comm) & " (" & Left(game.Data.PeopleObj(Nr).Name, 3) & ")"

                        For i = 0 To game.Data.UnitObj(Unitno).LogCounter
                            ' Matching uses the same rule as the received tab: reinforcement type
                            ' in LogData1, people in LogData2, and LogData3 scaled by ReinfRatio.
                            If game.Data.UnitObj(Unitno).LogData1(i) = Comm And game.Data.UnitObj(Unitno).LogData2(i) = Nr Then
                                If game.Data.UnitObj(Unitno).LogType(i) = 5 Then SupplyBase = SupplyBase + game.Data.UnitObj(Unitno).LogData3(i) * game.Data.ReinfRatio(Comm)
                                If game.Data.UnitObj(Unitno).LogType(i) = 6 Then FuelBase = FuelBase + game.Data.UnitObj(Unitno).LogData3(i) * game.Data.ReinfRatio(Comm)
                                If game.Data.UnitObj(Unitno).LogType(i) = 7 Then TotalUse = TotalUse + game.Data.UnitObj(Unitno).LogData3(i) * game.Data.ReinfRatio(Comm)
                                If game.Data.UnitObj(Unitno).LogType(i) = 8 Then TotalFuelUse = TotalFuelUse + game.Data.UnitObj(Unitno).LogData3(i) * game.Data.ReinfRatio(Comm)
                            End If
                        Next i
                        ' As on the received tab, a pair gets a row only when at least one of its
                        ' totals is positive.
                        If SupplyBase > 0 Or FuelBase > 0 Or TotalUse > 0 Or TotalFuelUse > 0 Then rlist2obj.add(d, -1, SupplyBase.ToString, FuelBase.ToString, TotalUse.ToString, TotalFuelUse.ToString, -1, Nothing, -1)
                    Next Comm
                Next Nr
                ' Registered like the received list, with the list object and id kept in rlist2obj
                ' and rlist2id.
                rlist2id = AddSubPart(New ListSubPartClass(rlist2obj, 8, 540, -1, game, False, "", False, False, 0, True, 360, False, OwnBitmap, x, 59, True, Nothing, 16), x, 59, 540, 144, 0)
                DrawMod.DrawTextColouredBradatro(g, "REPLACEMENTS SENT", game.BradatroFont8b, x + 7, 41, System.Drawing.Color.White, False)

            ElseIf game.EditObj.SetSubViewMode = 3 Then

                ' Item rows come from the string list whose ID is rule variable 404.
                ' GetStringListByID turns that ID into an index into StringListObj.
                Dim temp As Single = game.Data.RuleVar(404)
                Dim temp2 As Integer = game.HandyFunctionsObj.GetStringListByID(CInt(temp))
                rlist4obj = New ListClass()


                rlist4obj.add("ITEM TYPE", -1, "PRESENT", "ZONE REQ", "ZONE DELIVER", "CONSUMED", -1, Nothing, -1)
                ' Rows 0 through Length inclusive are visited. Column 0 of each row is parsed with
                ' Val as the item id, so a non-numeric cell yields 0.
                For Nr = 0 To game.Data.StringListObj(temp2).Length
                    Dim itemid As Integer = CInt(Val(game.Data.StringListObj(temp2).Data(Nr, 0)))
                    ' A unit with no item list gets an empty ItemList here, so drawing this tab
                    ' changes the unit's data.
                    If IsNothing(game.Data.UnitObj(Unitno).items) Then
                        game.Data.UnitObj(Unitno).items = New ItemList
                    End If
                    ' FindNr returns -1 when the unit holds none of this item, which leaves the
                    ' PRESENT amount at 0.
                    Dim index As Integer = game.Data.UnitObj(Unitno).items.list.FindNr(itemid, -1, -1, -1, -1, -1)
                    Dim Weight As Integer = 0
                    If index > -1 Then
                        Weight = game.Data.UnitObj(Unitno).items.list.Weight(index)
                    End If


                    Dim Del As Integer = 0
                    Dim Req As Integer = 0

                    ' Log type 101 adds into Del and type 102 into Req, for entries whose LogData1
                    ' is this item id.
                    For Comm = 0 To game.Data.UnitObj(Unitno).LogCounter
                        If game.Data.UnitObj(Unitno).LogType(Comm) = 101 And game.Data.UnitObj(Unitno).LogData1(Comm) = itemid Then
                            Del += game.Data.UnitObj(Unitno).LogData3(Comm)
                        End If
                        If game.Data.UnitObj(Unitno).LogType(Comm) = 102 And game.Data.UnitObj(Unitno).LogData1(Comm) = itemid Then
                            Req += game.Data.UnitObj(Unitno).LogData3(Comm)
                        End If
                    Next


                    ' The display name is looked up by item id. The columns are PRESENT = Weight,
                    ' ZONE REQ = Req, ZONE DELIVER = Del, and CONSUMED, which is always 0.
                    d = game.Data.StringListObj(temp2).GetData(0, CInt(itemid), 1)
                    SupplyBase = CInt(Weight.ToString)
                    TotalUse = CInt(Del.ToString)
                    FuelBase = CInt(Req.ToString)
                    TotalFuelUse = 0
                    ' Items with no stock, requests or deliveries get no row.
                    If SupplyBase > 0 Or FuelBase > 0 Or TotalUse > 0 Or TotalFuelUse > 0 Then
                        rlist4obj.add(d, -1, SupplyBase.ToString, FuelBase.ToString, TotalUse.ToString, TotalFuelUse.ToString, -1, Nothing, -1)
                    End If
                Next Nr

                ' The item list widens by ox along with the panel. Its list object and id are kept
                ' in rlist4obj and rlist4id.
                rlist4id = AddSubPart(New ListSubPartClass(rlist4obj, 8, 540 + ox, -1, game, False, "", False, False, 0, True, 360 + ox, False, OwnBitmap, x, 59, True, Nothing, 16), x, 59, 540 + ox, 144, 0)

                DrawMod.DrawTextColouredBradatro(g, "ITEMS", game.BradatroFont8b, x + 7, 41, System.Drawing.Color.White, False)

            End If


        End If

    End Sub

End Class
