Option Explicit On

Imports System.Drawing.Drawing2D

Partial Public Class CustomBitmapClass

    ''' <summary>
    ''' Returns the finished bitmap when toG is Nothing, and Nothing when toG is given, because
    ''' those paths leave through Exit Function. nr is a unit index, or -1 when only the Overrule
    ''' arguments describe the counter. tx and ty offset every drawing call and only matter when
    ''' drawing into toG, since the private bitmaps are drawn at tx = ty = 0 by callers that pass no
    ''' target. hideRectangles suppresses only the two white group outlines near the end.
    ''' </summary>
    Public Function DrawUnit_DC4(ByVal nr As Integer, ByVal useZoom As Integer, Optional ByVal forcehighlight As Boolean = False, Optional ByVal toG As Graphics = Nothing, Optional ByVal tx As Integer = 0, Optional ByVal ty As Integer = 0, Optional ByVal ShowAttacker As Boolean = False, Optional ByVal FullRecon As Boolean = False, Optional ByVal OverruleHis As Integer = -1, Optional ByVal OverrulePower As Integer = -1, Optional OverruleRegime As Integer = -1, Optional overruleSfType As Integer = -1, Optional hideRectangles As Boolean = False) As Bitmap
        ' Many locals are reused for unrelated values. reg2 holds a people index, then a
        ' subformation's people, then a historical index. fr/fc/ja hold historical colour offsets,
        ' HQ colours, text colours and AP text colour. i is a loop index, then the power value,
        ' then percentages, then an HQ unit index. Check which section last wrote a variable
        ' before reading it.
        Dim i As Integer, kj As Integer, text As String, text2 As String, lt As Integer, xcount As Integer
        Dim TempRegimeList As Integer, fc As Integer, ja As Integer, ty2 As Integer, tx2 As Integer, xy As Integer
        Dim MaxSymbolScore As Integer, MaxSymbolSf As Integer, mySymbol As Integer
        Dim mySymbolScore As Integer, reg2 As Integer, speciality As Integer
        Dim fr As Integer, mycounter As Integer
        Dim barfb As Single, bargb As Single, barbb As Single
        Dim ctp As Coordinate = New Coordinate
        Dim ctp2 As Coordinate
        Dim boo1 As Boolean
        Dim isTempUnit As Boolean
        Dim reachant As Boolean
        Dim hisSymbolUsed As Boolean
        Dim sizef2 As New Drawing.SizeF
        Dim sizef3 As New Drawing.SizeF
        Dim transparenz As Single
        Dim reg As Integer
        Dim dorendercountertrans As Boolean
        Dim as2 As Integer
        Dim ar As Integer
        Dim s As Integer
        Dim q As Integer, s1 As Integer
        Dim kk As Integer, u As Integer, ktp As Integer
        Dim q1 As Integer, q2 As Integer
        Dim symi As Integer, symj As Integer
        Dim m As Matrix
        Dim textOffset As Integer
        Dim apFrame As Integer
        Dim w As Integer, w2 As Integer

        ' SymbolArray is indexed first by SymbolGroup and later, after clearing, by SF type index,
        ' so it gets at least 101 slots and never fewer than SFTypeCounter + 1. ReDim without
        ' Preserve starts every slot at zero, which the first weighting pass depends on.
        Dim SymbolArray(0) As Integer
        If game.Data.SFTypeCounter < 101 Then
            ReDim SymbolArray(100)
        Else
            ReDim SymbolArray(game.Data.SFTypeCounter)
        End If

        ' With RuleVar(344) at 0, HideUnit mode 2 is lowered to mode 1 on the shared EditObj, so
        ' the change holds for every later draw and not only for this call.
        If game.Data.RuleVar(344) = 0 Then
            If game.EditObj.HideUnit = 2 Then
                game.EditObj.HideUnit = 1
            End If
        End If

        ' A caller-supplied toG is used as is: it is never cleared or disposed here. Otherwise g2
        ' is opened over tmpbmp2b for the big size or tmpbmp2 for both other sizes and cleared to
        ' fully transparent, so nothing from the previous counter remains.
        If Not IsNothing(toG) Then
            g2 = toG
        Else
            If useZoom = 1 Then
                g2 = Graphics.FromImage(tmpbmp2b)
            Else
                g2 = Graphics.FromImage(tmpbmp2)
            End If
            g2.Clear(Color.FromArgb(0, 0, 0, 0))
        End If

        ' ctp.x is the recon level used throughout. Previews and nr = -1 get 0. The unit's own
        ' regime, a round below 1, fog of war off or FullRecon give 3, which shows everything.
        ' Otherwise GetReconMinusHide decides, and its ctp.y is passed on to GetPower when the
        ' level is exactly 2. Later thresholds: above 1 shows symbol, name and power; 3 or more
        ' adds the supply, fuel and AP indicators.
        If OverruleHis > -1 Or overruleSfType > -1 Or nr = -1 Then
            ctp.x = 0
        ElseIf game.Data.UnitObj(nr).Regime = game.Data.Turn Or game.Data.Round < 1 Or Not game.Data.FOWOn Or FullRecon Then
            ctp.x = 3
        Else
            ctp = game.HandyFunctionsObj.GetReconMinusHide(nr, game.Data.Turn, False)
        End If

        ' kj is the unit whose colours tint the overlay: the unit itself when it is an HQ,
        ' otherwise its HQ. It can be -1 for a unit with no HQ, and the overlay test at the next
        ' section then skips the tint.
        If OverruleHis = -1 And overruleSfType = -1 And nr > -1 Then
            If game.Data.UnitObj(nr).IsHQ Then
                kj = nr
            Else
                kj = game.Data.UnitObj(nr).HQ
            End If
            boo1 = False
            dorendercountertrans = False
            ' TempUnitList is created on demand so the CheckIfPresent calls below never run
            ' against Nothing.
            If IsNothing(game.EditObj.TempUnitList) Then
                game.EditObj.TempUnitList = New UnitList
            End If
            ' Order types 2, 11, 12, 13, 14 and 15 all set dorendercountertrans, and membership in
            ' TempUnitList marks isTempUnit. Only types 2 and 11 also consult
            ' TempPossibleUnitList, and only for units not already in TempUnitList, to set
            ' reachant. These flags choose the coloured order outlines drawn at the very end.
            If game.EditObj.OrderType = 2 Then
                dorendercountertrans = True
                If game.EditObj.TempUnitList.CheckIfPresent(nr) Then
                    boo1 = False
                    isTempUnit = True
                End If
                If Not IsNothing(game.EditObj.TempPossibleUnitList) And Not isTempUnit Then
                    If game.EditObj.TempPossibleUnitList.CheckIfPresent(nr) Then reachant = True
                End If
            End If
            If game.EditObj.OrderType = 12 Then
                dorendercountertrans = True
                If game.EditObj.TempUnitList.CheckIfPresent(nr) Then
                    boo1 = False
                    isTempUnit = True
                End If
            End If
            If game.EditObj.OrderType = 11 Then
                dorendercountertrans = True
                If game.EditObj.TempUnitList.CheckIfPresent(nr) Then
                    boo1 = False
                    isTempUnit = True
                End If
                If Not IsNothing(game.EditObj.TempPossibleUnitList) And Not isTempUnit Then
                    If game.EditObj.TempPossibleUnitList.CheckIfPresent(nr) Then reachant = True
                End If
            End If
            If game.EditObj.OrderType = 13 Then
                dorendercountertrans = True
                If game.EditObj.TempUnitList.CheckIfPresent(nr) Then
                    boo1 = False
                    isTempUnit = True
                End If
            End If
            If game.EditObj.OrderType = 14 Then
                dorendercountertrans = True
                If game.EditObj.TempUnitList.CheckIfPresent(nr) Then
                    boo1 = False
                    isTempUnit = True
                End If
            End If
            If game.EditObj.OrderType = 15 Then
                dorendercountertrans = True
                If game.EditObj.TempUnitList.CheckIfPresent(nr) Then
                    boo1 = False
                    isTempUnit = True
                End If
            End If

            ' boo1 is the highlight flag that picks the brighter background. Types 9 and 19
            ' highlight both OrderUnit and OrderTarget, and types 3 and 33 only OrderUnit.
            If game.EditObj.OrderType = 9 Then
                If game.EditObj.OrderUnit = nr Then boo1 = True
                If game.EditObj.OrderTarget = nr Then boo1 = True
            End If
            If game.EditObj.OrderType = 3 Then
                If game.EditObj.OrderUnit = nr Then boo1 = True
            End If
            If game.EditObj.OrderType = 19 Then
                If game.EditObj.OrderUnit = nr Then boo1 = True
                If game.EditObj.OrderTarget = nr Then boo1 = True
            End If
            If game.EditObj.OrderType = 33 Then
                If game.EditObj.OrderUnit = nr Then boo1 = True
            End If

            ' forcehighlight lights up a counter only if it is the selected unit. With the supply
            ' layer on, every unit whose HQ equals LayerSupplyHQ is highlighted too.
            If forcehighlight AndAlso game.EditObj.UnitSelected = nr Then
                boo1 = True
            End If
            If game.EditObj.LayerSupplyOn AndAlso game.EditObj.LayerSupplyHQ = game.Data.UnitObj(nr).HQ Then
                boo1 = True
            End If

            '+++ select between small and big symbols +++
            reg = game.Data.UnitObj(nr).Regime
            ' The background colours come from the unit's people when that people has a RegCol:
            ' TempRegimeList then names the regime whose cached counters, icon and text colours
            ' are used in place of the owning regime. The owning regime stays in reg.
            reg2 = game.HandyFunctionsObj.GetUnitPeople(nr)
            TempRegimeList = reg
            If game.Data.PeopleObj(reg2).RegCol > -1 Then
                TempRegimeList = game.Data.PeopleObj(reg2).RegCol
            End If

            ' The three cached counter bitmaps are built per regime on first use. Only these three
            ' are checked, not the High variants that the highlighted branch draws later.
            If IsNothing(game.Data.RegimeObj(TempRegimeList).TempCounterBig) Then
                game.Data.RegimeObj(TempRegimeList).DoTempCounterBig()
            End If
            If IsNothing(game.Data.RegimeObj(TempRegimeList).TempCounter) Then
                game.Data.RegimeObj(TempRegimeList).DoTempCounter()
            End If
            If IsNothing(game.Data.RegimeObj(TempRegimeList).TempCountersmall) Then
                game.Data.RegimeObj(TempRegimeList).DoTempCounterSmall()
            End If

            ' A unit with no regime gets the plain default counter for its size, untinted and
            ' never highlighted.
            If game.Data.UnitObj(nr).Regime = -1 Then
                If useZoom = 1 Then
                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERBIG, 0), tx, ty)
                ElseIf useZoom = 0 Then
                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty)
                ElseIf useZoom = -1 Then
                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERSMALL, 0), tx, ty)
                End If
            Else
                fr = 0
                fc = 0
                ja = 0
                ' fr/fc/ja start as per-historical colour offsets, applied only when the unit has
                ' a historical and RuleVar(344) is 1; otherwise they stay 0 and change nothing.
                If game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1 Then
                    fr = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Red
                    fc = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Green
                    ja = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Blue
                End If

                ' When the people has its own colour (Red > -1), the counter is coloured from it.
                ' Each channel is (people value + offset) / 256, clamped to 0..1, and passed to
                ' DrawMod.Draw minus one. Example: Red 200 with offset 20 gives 220/256 ≈ 0.859
                ' and is passed as about -0.141; a sum of 300 clamps to 1 and is passed as 0.
                If game.Data.PeopleObj(reg2).Red > -1 Then
                    If Not boo1 Then
                        barfb = (game.Data.PeopleObj(reg2).Red + fr) / 256
                        bargb = (game.Data.PeopleObj(reg2).Green + fc) / 256
                        barbb = (game.Data.PeopleObj(reg2).Blue + ja) / 256
                        If barfb > 1 Then barfb = 1
                        If bargb > 1 Then bargb = 1
                        If barbb > 1 Then barbb = 1
                        If 0 > barfb Then barfb = 0
                        If 0 > bargb Then bargb = 0
                        If 0 > barbb Then barbb = 0
                        If useZoom = 1 Then
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERBIG, 0), tx, ty, -1 + barfb, -1 + bargb, -1 + barbb, 1)
                        ElseIf useZoom = 0 Then
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty, -1 + barfb, -1 + bargb, -1 + barbb, 1)
                        ElseIf useZoom = -1 Then
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERSMALL, 0), tx, ty, -1 + barfb, -1 + bargb, -1 + barbb, 1)
                        End If
                    Else
                        ' The highlighted variant adds 0.4 to each channel before dividing, which
                        ' raises it by 0.4/256 ≈ 0.0016 on the 0..1 scale.
                        barfb = (0.4 + game.Data.PeopleObj(reg2).Red + fr) / 256
                        bargb = (0.4 + game.Data.PeopleObj(reg2).Green + fc) / 256
                        barbb = (0.4 + game.Data.PeopleObj(reg2).Blue + ja) / 256
                        If barfb > 1 Then barfb = 1
                        If bargb > 1 Then bargb = 1
                        If barbb > 1 Then barbb = 1
                        If 0 > barfb Then barfb = 0
                        If 0 > bargb Then bargb = 0
                        If 0 > barbb Then barbb = 0
                        If useZoom = 1 Then
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERBIG, 0), tx, ty, -1 + barfb, -1 + bargb, -1 + barbb, 1)
                        ElseIf useZoom = 0 Then
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty, -1 + barfb, -1 + bargb, -1 + barbb, 1)
                        ElseIf useZoom = -1 Then
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERSMALL, 0), tx, ty, -1 + barfb, -1 + bargb, -1 + barbb, 1)
                        End If
                    End If
                Else
                    ' With no people colour, the regime colour is tinted the same way, but only
                    ' when the historical offsets are non-zero. With all offsets 0, the cached
                    ' regime counters are drawn as they are.
                    If fr <> 0 Or fc <> 0 Or ja <> 0 Then
                        If Not boo1 Then
                            barfb = (game.Data.RegimeObj(reg).Red + fr) / 256
                            bargb = (game.Data.RegimeObj(reg).Green + fc) / 256
                            barbb = (game.Data.RegimeObj(reg).Blue + ja) / 256
                            If barfb > 1 Then barfb = 1
                            If bargb > 1 Then bargb = 1
                            If barbb > 1 Then barbb = 1
                            If 0 > barfb Then barfb = 0
                            If 0 > bargb Then bargb = 0
                            If 0 > barbb Then barbb = 0
                            If useZoom = 1 Then
                                DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERBIG, 0), tx, ty, -1 + barfb, -1 + bargb, -1 + barbb, 1)
                            ElseIf useZoom = 0 Then
                                DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty, -1 + barfb, -1 + bargb, -1 + barbb, 1)
                            ElseIf useZoom = -1 Then
                                DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERSMALL, 0), tx, ty, -1 + barfb, -1 + bargb, -1 + barbb, 1)
                            End If
                        Else
                            barfb = (0.4 + game.Data.RegimeObj(reg).Red + fr) / 256
                            bargb = (0.4 + game.Data.RegimeObj(reg).Green + fc) / 256
                            barbb = (0.4 + game.Data.RegimeObj(reg).Blue + ja) / 256
                            If barfb > 1 Then barfb = 1
                            If bargb > 1 Then bargb = 1
                            If barbb > 1 Then barbb = 1
                            If 0 > barfb Then barfb = 0
                            If 0 > bargb Then bargb = 0
                            If 0 > barbb Then barbb = 0
                            If useZoom = 1 Then
                                DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERBIG, 0), tx, ty, -1 + barfb, -1 + bargb, -1 + barbb, 1)
                            ElseIf useZoom = 0 Then
                                DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty, -1 + barfb, -1 + bargb, -1 + barbb, 1)
                            ElseIf useZoom = -1 Then
                                DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERSMALL, 0), tx, ty, -1 + barfb, -1 + bargb, -1 + barbb, 1)
                            End If
                        End If
                    Else
                        ' The small size has no High bitmap, so both branches draw
                        ' TempCountersmall and highlighting never changes a small counter.
                        If Not boo1 Then
                            If useZoom = 1 Then
                                DrawMod.DrawSimple(g2, game.Data.RegimeObj(TempRegimeList).TempCounterBig, tx, ty)
                            ElseIf useZoom = 0 Then
                                DrawMod.DrawSimple(g2, game.Data.RegimeObj(TempRegimeList).TempCounter, tx, ty)
                            ElseIf useZoom = -1 Then
                                DrawMod.DrawSimple(g2, game.Data.RegimeObj(TempRegimeList).TempCountersmall, tx, ty)
                            End If
                        Else
                            If useZoom = 1 Then
                                DrawMod.DrawSimple(g2, game.Data.RegimeObj(TempRegimeList).TempCounterBigHigh, tx, ty)
                            ElseIf useZoom = 0 Then
                                DrawMod.DrawSimple(g2, game.Data.RegimeObj(TempRegimeList).TempCounterHigh, tx, ty)
                            ElseIf useZoom = -1 Then
                                DrawMod.DrawSimple(g2, game.Data.RegimeObj(TempRegimeList).TempCountersmall, tx, ty)
                            End If
                        End If
                    End If
                End If
            End If 'end select between small and big symbols

        ElseIf OverruleRegime > -1 Then
            ' Reached only when nr is -1 or an Overrule argument is set. This draws the bare
            ' counter of OverruleRegime at the requested size and builds that regime's cache on
            ' demand, just as for real units.
            If useZoom = 1 Then
                If IsNothing(game.Data.RegimeObj(OverruleRegime).TempCounterBig) Then
                    game.Data.RegimeObj(OverruleRegime).DoTempCounterBig()
                End If

                DrawMod.DrawSimple(g2, game.Data.RegimeObj(OverruleRegime).TempCounterBig, tx, ty)
            End If
            If useZoom = 0 Then
                If IsNothing(game.Data.RegimeObj(OverruleRegime).TempCounter) Then
                    game.Data.RegimeObj(OverruleRegime).DoTempCounter()
                End If

                DrawMod.DrawSimple(g2, game.Data.RegimeObj(OverruleRegime).TempCounter, tx, ty)
            End If
            If useZoom = -1 Then
                If IsNothing(game.Data.RegimeObj(OverruleRegime).TempCountersmall) Then
                    game.Data.RegimeObj(OverruleRegime).DoTempCounterSmall()
                End If

                DrawMod.DrawSimple(g2, game.Data.RegimeObj(OverruleRegime).TempCountersmall, tx, ty)
            End If
        End If

        ' The HQ-coloured overlay is taken from the DC4COUNTER sheet: the left cell for ordinary
        ' units and the next cell (x 76 big, x 38 normal) for HQs. It is scaled to the 76 or 38 px
        ' counter and drawn with the HQ's colours divided by 255. transparenz is 0.8 for units of
        ' the regime whose turn it is and 0.2 for all others. The small size and recon levels of 1
        ' or below skip the overlay.
        If (OverruleHis = -1 And overruleSfType = -1) AndAlso useZoom > -1 AndAlso (ctp.x > 1 And reg > -1) AndAlso kj > -1 Then
            fr = game.Data.UnitObj(kj).Red
            fc = game.Data.UnitObj(kj).Green
            ja = game.Data.UnitObj(kj).Blue
            transparenz = 0.8
            If game.Data.UnitObj(nr).Regime <> game.Data.Turn Then
                transparenz = 0.2
            End If
            If useZoom = 1 Then
                If game.Data.UnitObj(nr).IsHQ Then
                    DrawMod.DrawSimplePart2ColouredNew(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 1), New Rectangle(76, 0, 76, 76), New Rectangle(tx, ty, 76, 76), fr / 255, fc / 255, ja / 255, transparenz)
                Else
                    DrawMod.DrawSimplePart2ColouredNew(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 1), New Rectangle(0, 0, 76, 76), New Rectangle(tx, ty, 76, 76), fr / 255, fc / 255, ja / 255, transparenz)
                End If
            ElseIf useZoom = 0 Then
                If game.Data.UnitObj(nr).IsHQ Then
                    DrawMod.DrawSimplePart2ColouredNew(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 0), New Rectangle(38, 0, 38, 38), New Rectangle(tx, ty, 38, 38), fr / 255, fc / 255, ja / 255, transparenz)
                Else
                    DrawMod.DrawSimplePart2ColouredNew(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 0), New Rectangle(0, 0, 38, 38), New Rectangle(tx, ty, 38, 38), fr / 255, fc / 255, ja / 255, transparenz)
                End If
            End If
        End If

        ' The symbol section runs only for real units. as2 and ar track the best candidate found
        ' so far and start at -1.
        If OverruleHis = -1 And overruleSfType = -1 Then
            s = -1
            ar = -1
            as2 = -1
            fr = 255
            fc = 255
            ja = 255

            If ctp.x > 1 Then
                ' For a non-HQ unit the symbol is chosen in two passes. Pass 1 adds SymbolWeight ×
                ' Qty into SymbolArray per SymbolGroup and keeps the group whose running total is
                ' highest. Since the test runs after each addition, a group that only equals the
                ' leader never takes over. Example: group 2 weight 1 qty 10 gives 10, group 5
                ' weight 3 qty 4 gives 12, so group 5 wins. SFCount is the last index, since the
                ' loop includes it.
                If Not game.Data.UnitObj(nr).IsHQ Then

                    For i = 0 To game.Data.UnitObj(nr).SFCount
                        kk = game.Data.UnitObj(nr).SFList(i)
                        u = game.Data.SFObj(kk).Type
                        ktp = game.Data.SFObj(kk).Qty
                        ' For a placed unit (X > -1) on a sea hex, subformations whose type has a
                        ' Theater other than 1 are left out of the weighting, so only Theater 1
                        ' types can choose the symbol there.
                        If game.Data.UnitObj(nr).X > -1 AndAlso u > -1 AndAlso (Not game.Data.SFTypeObj(u).Theater = 1 And game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.UnitObj(nr).X, game.Data.UnitObj(nr).Y).LandscapeType).IsSea) Then
                            u = -1
                        End If

                        If u > -1 Then
                            q1 = game.Data.SFTypeObj(u).SymbolGroup
                            q2 = game.Data.SFTypeObj(u).SymbolWeight
                            If q1 > -1 Then
                                SymbolArray(q1) = SymbolArray(q1) + q2 * ktp
                                If SymbolArray(q1) > ar Then
                                    ar = SymbolArray(q1)
                                    as2 = q1
                                End If
                            End If
                        End If
                    Next

                    ' And binds tighter than Or, so this reads: a group was found, or (historical
                    ' unit with HideUnit 2), or RuleVar(344) is 0. MaxSymbolScore keeps the
                    ' winning group index, not a score, and the trackers are reset for pass 2.
                    If as2 > -1 Or (game.Data.UnitObj(nr).Historical > -1 And game.EditObj.HideUnit = 2 Or game.Data.RuleVar(344) = 0) Then
                        MaxSymbolScore = as2
                        as2 = -1
                        ar = 0
                        xy = -1
                        MaxSymbolSf = -1

                        ' Clears the slots that pass 2 uses, since they now count per SF type
                        ' rather than per group.
                        For s1 = 0 To game.Data.SFTypeCounter
                            SymbolArray(s1) = 0
                        Next

                        ' Pass 2 weighs only subformations in the winning group, adding
                        ' SymbolWeight × Qty per SF type. The type with the highest running total
                        ' becomes as2 and xy. MaxSymbolSf takes the people of the subformation
                        ' that last raised the lead, and both are passed to DrawWithArtCode.
                        For q = 0 To game.Data.UnitObj(nr).SFCount
                            kk = game.Data.UnitObj(nr).SFList(q)
                            u = game.Data.SFObj(kk).Type
                            reg2 = game.Data.SFObj(kk).People

                            ktp = game.Data.SFObj(kk).Qty
                            q1 = game.Data.SFTypeObj(u).SymbolGroup
                            q2 = game.Data.SFTypeObj(u).SymbolWeight
                            If q1 = MaxSymbolScore Then
                                SymbolArray(u) = SymbolArray(u) + q2 * ktp
                                If SymbolArray(u) > ar Then
                                    ar = SymbolArray(u)
                                    as2 = u
                                    xy = u
                                    MaxSymbolSf = reg2
                                End If
                            End If
                        Next

                        ' Same precedence as above: a winning type exists, or the unit is
                        ' historical with HideUnit 2. The first symbol defaults to the winning
                        ' type's SymbolSpriteID, or -1 when none exists.
                        If as2 > -1 Or game.Data.UnitObj(nr).Historical > -1 And game.EditObj.HideUnit = 2 Then
                            symi = -1
                            symj = -1
                            If as2 > -1 Then symi = game.Data.SFTypeObj(as2).SymbolSpriteID
                            mySymbol = symi

                            ' In HideUnit mode 2 with RuleVar(344) at 1, a historical unit shows
                            ' its own art. SmallGfx through SmallPicNr comes first, then the NATO
                            ' entry for Counter, but only when Counter lies within NATO's bounds.
                            ' symj is an optional second sprite for the unit's HistoricalSubPart:
                            ' DesignationSmall is preferred, and Designation is used through NATO.
                            If game.EditObj.HideUnit = 2 Then
                                If game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1 Then
                                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx > -1 Then
                                        symi = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx)
                                    Else
                                        symi = -1
                                    End If
                                    If symi = -1 And game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter > 0 Then
                                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter <= game.NATO.GetUpperBound(0) Then
                                            symi = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter)
                                        End If
                                    End If
                                    hisSymbolUsed = True
                                    If game.Data.UnitObj(nr).HistoricalSubPart > -1 Then
                                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).DesignationSmall(game.Data.UnitObj(nr).HistoricalSubPart) > 0 Then
                                            symj = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).DesignationSmall(game.Data.UnitObj(nr).HistoricalSubPart))
                                        ElseIf game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Designation(game.Data.UnitObj(nr).HistoricalSubPart) > 0 Then
                                            symj = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Designation(game.Data.UnitObj(nr).HistoricalSubPart))
                                        End If
                                    End If
                                End If
                            End If

                            s = symi
                            reg = game.Data.UnitObj(nr).Regime
                            tx2 = 0
                            ty2 = 0
                            ' Nothing is drawn unless the regime is known, a winning SF type
                            ' exists and symi is positive. A historical unit whose subformations
                            ' give no type therefore shows no symbol, even in mode 2.
                            If reg > -1 And as2 > -1 And symi > 0 Then
                                ' The mirror flips the symbol horizontally. Matrix.Translate
                                ' prepends by default, so a point maps to x' = W - x, or to 2·tx +
                                ' W - x when drawing into toG. Example: tx 100, W 76 maps 100 to
                                ' 176 and 176 to 100, keeping the counter's span. The widths used
                                ' are 76, 34 and 18. The flip is skipped for historical units in
                                ' HideUnit mode 2, which show their art unflipped.
                                If game.Data.RegimeObj(reg).Mirror And Not (game.EditObj.HideUnit = 2 And game.Data.UnitObj(nr).Historical > -1) Then
                                    m = New Matrix
                                    m.Scale(-1, 1)
                                    If useZoom = 1 Then
                                        If IsNothing(toG) Then
                                            m.Translate(-76, 0)
                                        Else
                                            m.Translate(-(2 * tx + 76), 0)
                                        End If
                                    ElseIf useZoom = 0 Then
                                        If IsNothing(toG) Then
                                            m.Translate(-34, 0)
                                        Else
                                            m.Translate(-(2 * tx + 34), 0)
                                        End If
                                    ElseIf useZoom = -1 Then
                                        If IsNothing(toG) Then
                                            m.Translate(-18, 0)
                                        Else
                                            m.Translate(-(2 * tx + 18), 0)
                                        End If
                                    End If
                                    g2.Transform = m
                                End If

                                ' In HideUnit mode 1 the SF type sprite goes through
                                ' DrawWithArtCode with the winning type and people. Target sizes
                                ' are 76×38, 34×17 and 18×9, placed 19, 11 and 2 px down.
                                If game.EditObj.HideUnit = 1 Then
                                    If useZoom = 1 Then
                                        DrawMod.DrawWithArtCode(g2, BitmapStore.GetBitmap(symi, 1), 76, 38, xy, MaxSymbolSf, 0 + tx, 19 + ty, -1, -1)
                                    ElseIf useZoom = 0 Then
                                        DrawMod.DrawWithArtCode(g2, BitmapStore.GetBitmap(symi, 0), 34, 17, xy, MaxSymbolSf, 0 + tx, 11 + ty, -1, -1)
                                    ElseIf useZoom = -1 Then
                                        DrawMod.DrawWithArtCode(g2, BitmapStore.GetBitmap(symi, -1), 18, 9, xy, MaxSymbolSf, 0 + tx, 2 + ty, -1, -1)
                                    End If

                                    ' Big size only. GetMoveTypeLogo returns an SF index in
                                    ' ctp2.y. If that subformation's MoveType is -1 and its type's
                                    ' MoveType differs from the winning type's, that type's
                                    ' normal-size sprite is drawn as a second, smaller symbol at
                                    ' (2, 40), under the same mirror transform.
                                    If useZoom = 1 Then
                                        ctp2 = game.HandyFunctionsObj.GetMoveTypeLogo(nr, ctp, True)
                                        If ctp2.y > -1 Then
                                            If game.Data.SFObj(ctp2.y).MoveType = -1 Then
                                                If game.Data.SFTypeObj(as2).MoveType <> game.Data.SFTypeObj(game.Data.SFObj(ctp2.y).Type).MoveType Then
                                                    symi = game.Data.SFTypeObj(game.Data.SFObj(ctp2.y).Type).SymbolSpriteID
                                                    DrawMod.DrawWithArtCode(g2, BitmapStore.GetBitmap(symi, 0), 34, 17, game.Data.SFObj(ctp2.y).Type, game.Data.SFObj(ctp2.y).People, 2 + tx, 40 + ty, -1, -1)
                                                End If
                                            End If
                                        End If
                                    End If

                                    ' Resets the mirror so it cannot carry into the icon, text and
                                    ' indicator layers. In mode 2 the reset below does the same.
                                    g2.ResetTransform()
                                End If


                                ' In HideUnit mode 2, symi is drawn plainly at fixed offsets per
                                ' size. symj gets its own mirror transform whenever the regime
                                ' mirrors, even though the first sprite was left unflipped. At
                                ' normal size the mirrored symj sits at x -1 and the unmirrored
                                ' one at x 3. The small size never draws symj.
                                If game.EditObj.HideUnit = 2 Then
                                    If useZoom = 1 Then
                                        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(symi, 1), -7 + tx, 13 + ty)
                                        If symj > -1 Then
                                            If game.Data.RegimeObj(reg).Mirror Then
                                                m = New Matrix
                                                m.Scale(-1, 1)
                                                If IsNothing(toG) Then
                                                    m.Translate(-76, 0)
                                                Else
                                                    m.Translate(-(2 * tx + 76), 0)
                                                End If
                                                g2.Transform = m
                                                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(symj, 1), -7 + tx, 13 + ty)
                                                g2.ResetTransform()
                                            Else
                                                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(symj, 1), -7 + tx, 13 + ty)
                                            End If
                                        End If
                                    ElseIf useZoom = 0 Then
                                        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(symi, 0), -3 + tx, -4 + ty)
                                        If symj > -1 Then
                                            If game.Data.RegimeObj(reg).Mirror Then
                                                m = New Matrix
                                                m.Scale(-1, 1)
                                                If IsNothing(toG) Then
                                                    m.Translate(-34, 0)
                                                Else
                                                    m.Translate(-(2 * tx + 34), 0)
                                                End If
                                                g2.Transform = m
                                                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(symj, 0), -1 + tx, -4 + ty)
                                                g2.ResetTransform()
                                            Else
                                                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(symj, 0), 3 + tx, -4 + ty)
                                            End If
                                        End If
                                    ElseIf useZoom = -1 Then
                                        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(symi, -1), tx - 2, ty - 6)
                                    End If

                                    g2.ResetTransform()
                                End If
                            End If
                        End If
                    End If

                Else

                    ' An HQ counter shows the colour regime's HQSpriteNr, or the historical's
                    ' SmallGfx, or failing that its NATO Counter entry. The normal size uses the
                    ' small sprite set, offset by 9,9 to centre it in the 38 px counter.
                    ty2 = 0
                    tx2 = 0

                    as2 = -1
                    reg = game.Data.UnitObj(nr).Regime
                    If reg > -1 Then
                        symi = game.Data.RegimeObj(TempRegimeList).HQSpriteNr

                        If game.Data.UnitObj(nr).Historical > -1 Then
                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx > -1 Then
                                symi = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx)
                            ElseIf game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter > 0 Then
                                symi = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter)
                            End If
                        End If

                        If useZoom = 1 Then
                            DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(symi, 1), tx, ty)
                        ElseIf useZoom = 0 Then
                            DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(symi, -1), 9 + tx, ty + 9)
                        ElseIf useZoom = -1 Then
                            DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(symi, -1), tx, ty)
                        End If
                    End If
                End If
            End If

        End If

        ' The preview symbol is drawn only when both OverruleHis and OverrulePower are given. A
        ' historical Type below 5 gets a combat-unit symbol and any higher Type an HQ symbol,
        ' mirroring how real units split on IsHQ.
        If OverruleHis > -1 And OverrulePower >= 0 Then
            If game.Data.HistoricalUnitObj(OverruleHis).Type < 5 Then
                ' With an SF type and HideUnit 1, the preview draws that type's sprite like a real
                ' unit. The people comes from the historical, or from OverruleRegime's people when
                ' no historical applies. The mirror widths here are 76, 34 and 17.
                If overruleSfType > -1 And game.EditObj.HideUnit = 1 Then

                    xy = overruleSfType
                    symi = game.Data.SFTypeObj(xy).SymbolSpriteID
                    speciality = game.Data.RegimeObj(OverruleRegime).People
                    If OverruleHis > -1 Then
                        speciality = game.Data.HistoricalUnitObj(OverruleHis).People
                    End If
                    reg = OverruleRegime
                    If game.Data.RegimeObj(reg).Mirror Then
                        m = New Matrix
                        m.Scale(-1, 1)
                        If useZoom = 1 Then
                            If IsNothing(toG) Then
                                m.Translate(-76, 0)
                            Else
                                m.Translate(-(2 * tx + 76), 0)
                            End If
                        End If
                        If useZoom = 0 Then
                            If IsNothing(toG) Then
                                m.Translate(-34, 0)
                            Else
                                m.Translate(-(2 * tx + 34), 0)
                            End If
                        End If
                        If useZoom = -1 Then
                            If IsNothing(toG) Then
                                m.Translate(-17, 0)
                            Else
                                m.Translate(-(2 * tx + 17), 0)
                            End If
                        End If

                        g2.Transform = m
                    End If

                    If useZoom = 1 Then
                        DrawMod.DrawWithArtCode(g2, BitmapStore.GetBitmap(symi, 1), 76, 38, xy, speciality, 0 + tx, 19 + ty, -1, -1)
                    ElseIf useZoom = 0 Then
                        DrawMod.DrawWithArtCode(g2, BitmapStore.GetBitmap(symi, 0), 34, 17, xy, speciality, 0 + tx, 11 + ty, -1, -1)
                    ElseIf useZoom = -1 Then
                        DrawMod.DrawWithArtCode(g2, BitmapStore.GetBitmap(symi, -1), 18, 9, xy, speciality, 0 + tx, 2 + ty, -1, -1)
                    End If

                    g2.ResetTransform()

                Else
                    ' Otherwise the preview uses the historical's own art: SmallGfx through
                    ' SmallPicNr first, then a bounds-checked NATO Counter entry, at the same
                    ' offsets as the HideUnit 2 path for real units.
                    If game.Data.HistoricalUnitObj(OverruleHis).SmallGfx > -1 Then
                        symi = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(OverruleHis).SmallGfx)
                    Else
                        symi = -1
                    End If
                    If symi = -1 And game.Data.HistoricalUnitObj(OverruleHis).Counter > 0 Then
                        If game.Data.HistoricalUnitObj(OverruleHis).Counter <= game.NATO.GetUpperBound(0) Then
                            symi = game.NATO(game.Data.HistoricalUnitObj(OverruleHis).Counter)
                        End If
                    End If

                    If useZoom = 1 Then
                        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(symi, 1), -7 + tx, 13 + ty)
                    ElseIf useZoom = 0 Then
                        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(symi, 0), -3 + tx, -4 + ty)
                    ElseIf useZoom = -1 Then
                        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(symi, -1), tx - 2, ty - 6)
                    End If
                End If
            Else

                ' An HQ-type preview starts from OverruleRegime's HQSpriteNr, and the historical's
                ' SmallGfx or NATO Counter takes precedence when present. Placement matches real
                ' HQ counters.
                ty2 = 0
                tx2 = 0
                as2 = -1
                reg = OverruleRegime
                If reg > -1 Then
                    symi = game.Data.RegimeObj(reg).HQSpriteNr

                    If OverruleHis > -1 Then
                        If game.Data.HistoricalUnitObj(OverruleHis).SmallGfx > -1 Then
                            symi = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(OverruleHis).SmallGfx)
                        ElseIf game.Data.HistoricalUnitObj(OverruleHis).Counter > 0 Then
                            symi = game.NATO(game.Data.HistoricalUnitObj(OverruleHis).Counter)
                        End If
                    End If


                    If useZoom = 1 Then
                        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(symi, 1), tx, ty)
                    ElseIf useZoom = 0 Then
                        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(symi, -1), 9 + tx, ty + 9)
                    ElseIf useZoom = -1 Then
                        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(symi, -1), tx, ty)
                    End If
                End If
            End If
        End If

        ' The national icon is drawn only at big and normal sizes. Mirroring regimes place it on
        ' the right (x 56 big, 28 normal) and others on the left. A preview with OverruleHis uses
        ' OverruleRegime's icon, and only for historical Types below 9; a real unit uses the
        ' colour regime's icon.
        If useZoom >= 0 Then
            If OverruleHis > -1 Then
                If game.Data.HistoricalUnitObj(OverruleHis).Type < 9 Then
                    If game.Data.RegimeObj(OverruleRegime).Mirror Then
                        If useZoom = 1 Then
                            DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(OverruleRegime).NationalIconSprite, 1), tx + 56, ty + 3)
                        ElseIf useZoom = 0 Then
                            DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(OverruleRegime).NationalIconSprite, 0), tx + 28, ty + 0)
                        End If
                    Else
                        If useZoom = 1 Then
                            DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(OverruleRegime).NationalIconSprite, 1), tx + 2, ty + 3)
                        ElseIf useZoom = 0 Then
                            DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(OverruleRegime).NationalIconSprite, 0), tx + 0, ty + 0)
                        End If
                    End If
                End If
            Else
                If game.Data.RegimeObj(TempRegimeList).Mirror Then
                    If useZoom = 1 Then
                        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(TempRegimeList).NationalIconSprite, 1), tx + 56, ty + 3)
                    ElseIf useZoom = 0 Then
                        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(TempRegimeList).NationalIconSprite, 0), tx + 28, ty + 0)
                    End If
                Else
                    If useZoom = 1 Then
                        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(TempRegimeList).NationalIconSprite, 1), tx + 2, ty + 3)
                    ElseIf useZoom = 0 Then
                        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(TempRegimeList).NationalIconSprite, 0), tx + 0, ty + 0)
                    End If
                End If
            End If
        End If

        ' For Product 6, a unit with a txtLog longer than one character gets a warning triangle
        ' just below the national icon, on the same side. A Nothing txtLog is stored as an empty
        ' string first so that .Length can be read.
        If game.Data.Product = 6 And nr > -1 And OverruleHis = -1 Then
            If IsNothing(game.Data.UnitObj(nr).txtLog) Then
                game.Data.UnitObj(nr).txtLog = ""
            End If

            If game.Data.UnitObj(nr).txtLog.Length > 1 Then
                If game.Data.RegimeObj(TempRegimeList).Mirror Then
                    If useZoom = 1 Then
                        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.WARNINGTRIANGLE, 0), tx + 56, ty + 3 + 16)
                    ElseIf useZoom = 0 Then
                        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.WARNINGTRIANGLE, -1), tx + 28, ty + 0 + 8)
                    End If
                Else
                    If useZoom = 1 Then
                        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.WARNINGTRIANGLE, 0), tx + 2, ty + 3 + 16)
                    ElseIf useZoom = 0 Then
                        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.WARNINGTRIANGLE, -1), tx + 0, ty + 0 + 8)
                    End If
                End If
            End If
        End If

        'rest 
        tx2 = 16
        ' From here reg is the regime for text colours: OverruleRegime for previews, otherwise the
        ' unit regime set earlier.
        lt = 0
        If OverruleRegime > -1 Then reg = OverruleRegime
        ' The name is drawn when recon is above 1, or for a preview that has both a historical and
        ' a power: And binds before Or. Text uses the regime's second colour set,
        ' Red2/Green2/Blue2.
        If (ctp.x > 1 Or OverruleHis > -1 And OverrulePower >= 0) And reg > -1 And useZoom >= 0 Then
            If OverruleHis > -1 Then
                reg2 = OverruleHis
            Else
                reg2 = game.Data.UnitObj(nr).Historical
            End If

            fr = game.Data.RegimeObj(reg).Red2
            fc = game.Data.RegimeObj(reg).Green2
            ja = game.Data.RegimeObj(reg).Blue2

            ' reg2 now holds the historical index, whose CounterString is the name; its first
            ' letter is upper-cased.
            If reg2 > -1 And Not i = -9999 Then
                text = game.Data.HistoricalUnitObj(reg2).CounterString
                text = UCase(Left(text, 1)) + Mid(text, 2)
                ' Str puts a leading space before non-negative numbers, so trimmed equality means
                ' the whole name is a number. "21" gives " 21" and matches; "21 Corps" gives Val
                ' 21 and does not. Numeric names get an English ordinal suffix: 1, 21 and 101 take
                ' st; 11, 12 and 13 take th, because of the Mod 100 checks; 22 takes nd; 112 takes
                ' th. Adding 10 or 100 keeps Mod non-negative for values down to -10 and -100.
                text2 = Str(Val(text))
                textOffset = 0

                If Trim(text) = Trim(text2) Then
                    text = Trim(text)
                    xcount = Val(text)
                    text2 = ""

                    If (xcount + 10) Mod 10 = 1 And (xcount + 100) Mod 100 <> 11 Then
                        text2 = text2 + "st"
                    ElseIf (xcount + 10) Mod 10 = 2 And (xcount + 100) Mod 100 <> 12 Then
                        text2 = text2 + "nd"
                    ElseIf (xcount + 10) Mod 10 = 3 And (xcount + 100) Mod 100 <> 13 Then
                        text2 = text2 + "rd"
                    Else
                        text2 = text2 + "th"
                    End If


                    ' The number and its suffix use different fonts, so both widths are measured
                    ' and the pair is centred as one block. Big example: number 30 px plus suffix
                    ' 14 px gives 44, so the start is (76 - 44) / 2 + 3 = 19 and the suffix starts
                    ' at 19 + 30 - 2 = 47.
                    If useZoom = 1 Then
                        sizef2 = g2.MeasureString(text2, stdFont2)
                        xcount = sizef2.Width
                        sizef2 = g2.MeasureString(text, stdFont1)
                        xcount = xcount + sizef2.Width
                        tx2 = CInt((76 - xcount) / 2) + 3

                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(text), stdFont1, tx + tx2, ty + 3 + textOffset, Color.FromArgb(255, fr, fc, ja), False)
                        tx2 = tx2 + (sizef2.Width - 2)
                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(text2), stdFont2, tx + tx2, ty + 3 + textOffset, Color.FromArgb(255, fr, fc, ja), False)
                    ElseIf useZoom = 0 Then
                        ' At normal size the number uses stdFont1b and the pair is centred in 38
                        ' px plus 1, with the suffix placed directly after the number's measured
                        ' width.
                        sizef2 = g2.MeasureString(text2, stdFont2)
                        xcount = sizef2.Width
                        sizef2 = g2.MeasureString(text, stdFont1b)
                        xcount = xcount + sizef2.Width
                        tx2 = CInt((38 - xcount) / 2) + 1

                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(text), stdFont1b, tx + tx2, ty - 0 + textOffset, Color.FromArgb(255, fr, fc, ja), False)
                        tx2 = tx2 + sizef2.Width
                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(text2), stdFont2, tx + tx2, ty - 0 + textOffset, Color.FromArgb(255, fr, fc, ja), False)
                    End If
                Else
                    ' Other names are centred at big size. At normal size they are shortened one
                    ' character at a time until they measure 28 px or less, then centred in 38 px
                    ' less 1.
                    If useZoom = 1 Then
                        sizef2 = g2.MeasureString(text, stdFont1)
                        xcount = sizef2.Width
                        tx2 = CInt((76 - xcount) / 2) + 1

                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(text), stdFont1, tx + tx2, ty + 3 + textOffset, Color.FromArgb(255, fr, fc, ja), False)
                    ElseIf useZoom = 0 Then
                        sizef2 = g2.MeasureString(text, stdFont2)
                        While sizef2.Width > 28
                            text = Left(text, text.Length - 1)
                            sizef2 = g2.MeasureString(text, stdFont2)
                        End While
                        xcount = sizef2.Width
                        tx2 = CInt((38 - xcount) / 2) - 1

                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(text), stdFont2, tx + tx2, ty - 0 + textOffset, Color.FromArgb(255, fr, fc, ja), False)
                    End If
                End If
            End If

        Else
            ' Too little recon, or no regime: big and normal counters show a "?" centred at alpha
            ' 205 in the regime text colour. The function then returns at once, so no power
            ' number, indicators or outlines reveal anything. The small size falls through.
            If useZoom >= 0 Then
                fr = game.Data.RegimeObj(reg).Red2
                fc = game.Data.RegimeObj(reg).Green2
                ja = game.Data.RegimeObj(reg).Blue2
                If useZoom = 1 Then
                    sizef2 = g2.MeasureString("?", game.BradatroFont2)
                    tx2 = 38 - (sizef2.Width / 2)
                    DrawMod.DrawTextColouredBradatro(g2, "?", game.BradatroFont2, tx + tx2, ty + 22, Color.FromArgb(205, fr, fc, ja), False)
                ElseIf useZoom = 0 Then
                    sizef2 = g2.MeasureString("?", game.BradatroFont4)
                    tx2 = 19 - (sizef2.Width / 2)
                    DrawMod.DrawTextColouredBradatro(g2, "?", game.BradatroFont4, tx + tx2, ty + 11, Color.FromArgb(205, fr, fc, ja), False)
                End If

                If IsNothing(toG) Then
                    g2.Dispose()
                    If useZoom = 1 Then
                        Return tmpbmp2b
                    Else
                        Return tmpbmp2
                    End If
                Else
                    Exit Function
                End If
            End If
        End If

        ' With no override, power comes from GetPower. Recon level exactly 2 passes the ctp.y
        ' value from GetReconMinusHide; other levels pass -1 and FullRecon. RuleVar(847) = 1
        ' switches the last argument to True. An OverrulePower of 0 or more is used as is, and
        ' text colour comes from the colour regime.
        If OverrulePower = -1 Then
            reg = game.Data.UnitObj(nr).Regime
            fr = game.Data.RegimeObj(TempRegimeList).Red2
            fc = game.Data.RegimeObj(TempRegimeList).Green2
            ja = game.Data.RegimeObj(TempRegimeList).Blue2
            If ctp.x = 2 Then
                If game.Data.RuleVar(847) = 1 Then
                    i = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, ctp.y, False, True)
                Else
                    i = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, ctp.y, False, False)
                End If
            Else
                If game.Data.RuleVar(847) = 1 Then
                    i = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, -1, FullRecon, True)
                Else
                    i = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, -1, FullRecon, False)
                End If
            End If
        ElseIf OverrulePower >= 0 Then
            i = OverrulePower
            fr = game.Data.RegimeObj(TempRegimeList).Red2
            fc = game.Data.RegimeObj(TempRegimeList).Green2
            ja = game.Data.RegimeObj(TempRegimeList).Blue2
        End If

        mycounter = i
        ' Power is shown in fifths. Values 1 to 4 are raised to 5 so a weak unit never shows 0.
        ' The Integer assignment of i / 5 rounds to nearest: 12 gives 2.4 and shows 2, 13 gives
        ' 2.6 and shows 3. Any result above 99 shows 99. A negative power skips the number
        ' entirely.
        If i >= 0 Then
            If i > 0 And i < 5 Then i = 5
            i = i / 5
            If i > 99 Then i = 99

            ' The preview power starts from a base x per size (9, 18, 12) and is centred around
            ' it. The small size shows it only for historical Types below 5, matching the
            ' combat-unit symbol split above.
            If OverrulePower >= 0 Then
                If useZoom = 1 Then tx2 = 9
                If useZoom = 0 Then tx2 = 18
                If useZoom = -1 Then tx2 = 12

                If useZoom = 1 Then
                    sizef2 = g2.MeasureString(Trim(Str(i)), game.BradatroFont16)
                    tx2 = tx2 + (30 - sizef2.Width / 2)
                    lt = tx2
                    DrawMod.DrawTextColouredBradatro(g2, Trim(Str(i)), game.BradatroFont16, tx + tx2, ty + 56, Color.FromArgb(255, fr, fc, ja), False)
                ElseIf useZoom = 0 Then
                    sizef2 = g2.MeasureString(Trim(Str(i)), stdFont1)
                    tx2 = tx2 - sizef2.Width / 2
                    lt = tx2
                    DrawMod.DrawTextColouredBradatro(g2, Trim(Str(i)), stdFont1, tx + tx2, ty + 26, Color.FromArgb(255, fr, fc, ja), False)
                ElseIf useZoom = -1 And game.Data.HistoricalUnitObj(OverruleHis).Type < 5 Then
                    sizef2 = g2.MeasureString(Trim(Str(i)), game.BradatroFont15)
                    tx2 = tx2 - (sizef2.Width / 2 + 2)
                    lt = tx2
                    DrawMod.DrawTextColouredBradatro(g2, Trim(Str(i)), game.BradatroFont15, tx + tx2, ty + 9, Color.FromArgb(255, fr, fc, ja), True)
                End If
            Else
                ' An OverrulePower of -9999 suppresses all bottom-row text for a real unit.
                If OverrulePower <> -9999 Then
                    ' For the player's own units with TransportCounter > -1, the transport number,
                    ' shown 1-based, is drawn in white in a box filled and outlined with the
                    ' regime's first colour, in the middle band (y 28 big, y 10 normal). This is
                    ' an extra label; the chain below still draws the bottom row.
                    If game.Data.UnitObj(nr).Regime = game.Data.Turn And game.Data.UnitObj(nr).TransportCounter > -1 And useZoom = 1 Then
                        text = Trim(Str(1 + game.Data.UnitObj(nr).TransportCounter))
                        sizef2 = g2.MeasureString(Trim(text), game.BradatroFont3)
                        tx2 = 10 + (30 - sizef2.Width / 2)
                        DrawMod.DrawBlock(g2, tx + tx2 - 2, ty + 29, sizef2.Width + 4, sizef2.Height - 4, game.Data.RegimeObj(reg).Red, game.Data.RegimeObj(reg).Green, game.Data.RegimeObj(reg).Blue, 100)
                        DrawMod.DrawRectangle(g2, tx + tx2 - 2, ty + 29, sizef2.Width + 4, sizef2.Height - 4, game.Data.RegimeObj(reg).Red, game.Data.RegimeObj(reg).Green, game.Data.RegimeObj(reg).Blue, 255, 1)

                        lt = tx2
                        DrawMod.DrawTextColouredBradatro(g2, Trim(text), game.BradatroFont3, tx + tx2, ty + 28, Color.White, False)
                    ElseIf game.Data.UnitObj(nr).Regime = game.Data.Turn And game.Data.UnitObj(nr).TransportCounter > -1 And useZoom = 0 Then
                        text = Trim(Str(1 + game.Data.UnitObj(nr).TransportCounter))
                        sizef2 = g2.MeasureString(Trim(text), game.BradatroFont4)
                        tx2 = 3 + (16 - sizef2.Width / 2)
                        DrawMod.DrawBlock(g2, tx + tx2 - 2, ty + 12, sizef2.Width + 2, sizef2.Height - 6, game.Data.RegimeObj(reg).Red, game.Data.RegimeObj(reg).Green, game.Data.RegimeObj(reg).Blue, 100)
                        DrawMod.DrawRectangle(g2, tx + tx2 - 2, ty + 12, sizef2.Width + 2, sizef2.Height - 6, game.Data.RegimeObj(reg).Red, game.Data.RegimeObj(reg).Green, game.Data.RegimeObj(reg).Blue, 255, 1)

                        lt = tx2
                        DrawMod.DrawTextColouredBradatro(g2, Trim(text), game.BradatroFont4, tx + tx2, ty + 10, Color.White, False)
                    End If

                    ' The bottom row shows "AU" on a light block for own units with autoMoveX >
                    ' -1; otherwise it shows the power. Big power centres around x 47, normal
                    ' around x 18, and small draws it only for non-HQ units, with the last
                    ' argument set to True.
                    If game.Data.UnitObj(nr).Regime = game.Data.Turn And game.Data.UnitObj(nr).autoMoveX > -1 And useZoom = 1 Then
                        DrawMod.DrawBlock(g2, tx + 32, ty + 58 - 1, 30, 17, 255, 255, 255, 100)
                        text = "AU"
                        sizef2 = g2.MeasureString(Trim(text), game.BradatroFont4)
                        tx2 = 3 + 15 + (30 - sizef2.Width / 2)

                        lt = tx2
                        DrawMod.DrawTextColouredBradatro(g2, Trim(text), game.BradatroFont4, tx + tx2, ty + 56, Color.White, False)
                    ElseIf game.Data.UnitObj(nr).Regime = game.Data.Turn And game.Data.UnitObj(nr).autoMoveX > -1 And useZoom = 0 Then
                        DrawMod.DrawBlock(g2, tx + 12, ty + 28, 15, 8, 255, 255, 255, 100)
                        text = "AU"
                        sizef2 = g2.MeasureString(Trim(text), game.bradatroFont18)
                        tx2 = 3 + (16 - sizef2.Width / 2)

                        lt = tx2
                        DrawMod.DrawTextColouredBradatro(g2, Trim(text), game.bradatroFont18, tx + tx2, ty + 26, Color.White, False)
                    ElseIf useZoom = 1 Then
                        sizef2 = g2.MeasureString(Trim(Str(i)), game.BradatroFont16)
                        tx2 = 17 + (30 - sizef2.Width / 2)

                        lt = tx2
                        DrawMod.DrawTextColouredBradatro(g2, Trim(Str(i)), game.BradatroFont16, tx + tx2, ty + 56, Color.FromArgb(255, fr, fc, ja), False)
                    ElseIf useZoom = 0 Then
                        sizef2 = g2.MeasureString(Trim(Str(i)), stdFont1)
                        tx2 = 18 - (sizef2.Width / 2)

                        lt = tx2
                        DrawMod.DrawTextColouredBradatro(g2, Trim(Str(i)), stdFont1, tx + tx2, ty + 27, Color.FromArgb(255, fr, fc, ja), False)
                    ElseIf useZoom = -1 And Not game.Data.UnitObj(nr).IsHQ Then
                        sizef2 = g2.MeasureString(Trim(Str(i)), game.BradatroFont15)
                        tx2 = 8 + 1 - sizef2.Width / 2 + 2

                        lt = tx2
                        DrawMod.DrawTextColouredBradatro(g2, Trim(Str(i)), game.BradatroFont15, tx + tx2, ty + 9, Color.FromArgb(255, fr, fc, ja), True)
                    End If
                End If
            End If
        End If

        ' Previews end here, after the power number; the indicators and outlines below need a real
        ' unit.
        If OverruleHis > -1 Or overruleSfType > -1 Then
            If IsNothing(toG) Then
                g2.Dispose()
                If useZoom = 1 Then
                    Return tmpbmp2b
                Else
                    Return tmpbmp2
                End If
            End If
            Exit Function
        End If

        ' The supply indicator shows for units with recon 3 or more whose UnitSupplyUse is
        ' positive. The frame follows received / requested × 100, floored: 75 or more gives frame
        ' 1, 50 gives 2, 25 gives 3, above 0 gives 4 and 0 gives 5. Example: 30 of 40 gives 75, so
        ' frame 1.
        If useZoom >= 0 AndAlso ctp.x >= 3 AndAlso game.HandyFunctionsObj.UnitSupplyUse(nr, False, -1) > 0 Then
            mySymbol = 0
            If game.Data.UnitObj(nr).SupplyInReq + game.Data.UnitObj(nr).FuelRequested > 0 Then
                i = Int((game.Data.UnitObj(nr).SupplyIn + game.Data.UnitObj(nr).FuelReceived) * 100 / (game.Data.UnitObj(nr).SupplyInReq + game.Data.UnitObj(nr).FuelRequested))
                If i >= 75 Then
                    mySymbol = 1
                ElseIf i >= 50 Then
                    mySymbol = 2
                ElseIf i >= 25 Then
                    mySymbol = 3
                ElseIf i > 0 Then
                    mySymbol = 4
                Else
                    mySymbol = 5
                End If
            Else
                ' Reached only when the requested total is 0 or less. A unit with no HQ, or a
                ' total of exactly 0, shows frame 1; only a negative total with an HQ shows frame
                ' 5.
                If game.Data.UnitObj(nr).HQ = -1 Or game.Data.UnitObj(nr).SupplyInReq + game.Data.UnitObj(nr).FuelRequested = 0 Then
                    mySymbol = 1
                Else
                    mySymbol = 5
                End If
            End If

            ' On the DC4COUNTER sheet, the big supply frames are 17 px cells starting at x 153 in
            ' row y 34, so frame 3 reads x 204. Normal frames are 8 px cells from x 76 in row y
            ' 16. The chosen frame is drawn in the text colour and cell 0 is then drawn untinted
            ' over it. Mirroring regimes get it at the left, others at the right, opposite the
            ' national icon.
            If game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Mirror Then
                If useZoom = 1 Then
                    DrawMod.DrawSimplePart2ColouredNew(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 1), New Rectangle(153 + mySymbol * 17, 34, 17, 17), New Rectangle(tx + 1, ty + 2, 17, 17), fr / 255, fc / 255, ja / 255, 1)
                    DrawMod.DrawSimplePart2(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 1), New Rectangle(153, 34, 17, 17), New Rectangle(tx + 1, ty + 2, 17, 17))
                ElseIf useZoom = 0 Then
                    DrawMod.DrawSimplePart2ColouredNew(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 0), New Rectangle(76 + mySymbol * 8, 16, 8, 8), New Rectangle(tx + 0, ty + 2, 8, 8), fr / 255, fc / 255, ja / 255, 1)
                    DrawMod.DrawSimplePart2(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 0), New Rectangle(76, 16, 8, 8), New Rectangle(tx + 0, ty + 2, 8, 8))
                End If
            Else
                If useZoom = 1 Then
                    DrawMod.DrawSimplePart2ColouredNew(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 1), New Rectangle(153 + mySymbol * 17, 34, 17, 17), New Rectangle(tx + 57, ty + 2, 17, 17), fr / 255, fc / 255, ja / 255, 1)
                    DrawMod.DrawSimplePart2(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 1), New Rectangle(153, 34, 17, 17), New Rectangle(tx + 57, ty + 2, 17, 17))
                ElseIf useZoom = 0 Then
                    DrawMod.DrawSimplePart2ColouredNew(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 0), New Rectangle(76 + mySymbol * 8, 16, 8, 8), New Rectangle(tx + 28, ty + 2, 8, 8), fr / 255, fc / 255, ja / 255, 1)
                    DrawMod.DrawSimplePart2(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 0), New Rectangle(76, 16, 8, 8), New Rectangle(tx + 28, ty + 2, 8, 8))
                End If
            End If
        End If

        ' The fuel indicator shows for fuel-using units with recon 3 or more. It uses 100 +
        ' GetAverageOffensiveMod_SupplyOnly(nr, False, True): 100 or more gives frame 1, then 75,
        ' 50 and 25 step down to frame 5. Example: a modifier of -30 gives 70, so frame 3. It is
        ' drawn bottom-left from sheet row 0, with cell 0 overlaid.
        If useZoom >= 0 AndAlso ctp.x >= 3 AndAlso game.HandyFunctionsObj.DoesUnitUseFuel(nr) Then
            i = 100 + game.HandyFunctionsObj.GetAverageOffensiveMod_SupplyOnly(nr, False, True)
            mySymbolScore = 0
            If i >= 100 Then
                mySymbolScore = 1
            ElseIf i >= 75 Then
                mySymbolScore = 2
            ElseIf i >= 50 Then
                mySymbolScore = 3
            ElseIf i >= 25 Then
                mySymbolScore = 4
            Else
                mySymbolScore = 5
            End If
            If useZoom = 1 Then
                DrawMod.DrawSimplePart2ColouredNew(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 1), New Rectangle(153 + mySymbolScore * 17, 0, 17, 17), New Rectangle(tx + 2, ty + 58, 17, 17), fr / 255, fc / 255, ja / 255, 1)
                DrawMod.DrawSimplePart2(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 1), New Rectangle(153, 0, 17, 17), New Rectangle(tx + 2, ty + 58, 17, 17))
            ElseIf useZoom = 0 Then
                DrawMod.DrawSimplePart2ColouredNew(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 0), New Rectangle(76 + mySymbolScore * 8, 0, 8, 8), New Rectangle(tx + 2, ty + 29, 8, 8), fr / 255, fc / 255, ja / 255, 1)
                DrawMod.DrawSimplePart2(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 0), New Rectangle(76, 0, 8, 8), New Rectangle(tx + 2, ty + 29, 8, 8))
            End If
        End If

        ' The supply-effect indicator uses the same thresholds on the modifier with arguments
        ' (True, False). It is drawn bottom-right from sheet row 17 (big) or 8 (normal), with cell
        ' 0 overlaid.
        If useZoom >= 0 AndAlso ctp.x >= 3 AndAlso game.HandyFunctionsObj.UnitSupplyUse(nr, False, -1) > 0 Then
            i = 100 + game.HandyFunctionsObj.GetAverageOffensiveMod_SupplyOnly(nr, True, False)
            mySymbol = 0
            If i >= 100 Then
                mySymbol = 1
            ElseIf i >= 75 Then
                mySymbol = 2
            ElseIf i >= 50 Then
                mySymbol = 3
            ElseIf i >= 25 Then
                mySymbol = 4
            Else
                mySymbol = 5
            End If
            If useZoom = 1 Then
                DrawMod.DrawSimplePart2ColouredNew(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 1), New Rectangle(153 + mySymbol * 17, 17, 17, 17), New Rectangle(tx + 58, ty + 58, 17, 17), fr / 255, fc / 255, ja / 255, 1)
                DrawMod.DrawSimplePart2(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 1), New Rectangle(153, 17, 17, 17), New Rectangle(tx + 58, ty + 58, 17, 17))
            ElseIf useZoom = 0 Then
                DrawMod.DrawSimplePart2ColouredNew(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 0), New Rectangle(76 + mySymbol * 8, 8, 8, 8), New Rectangle(tx + 28, ty + 29, 8, 8), fr / 255, fc / 255, ja / 255, 1)
                DrawMod.DrawSimplePart2(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 0), New Rectangle(76, 8, 8, 8), New Rectangle(tx + 28, ty + 29, 8, 8))
            End If
        End If

        ' Big only: the lowest AP among the unit's parts is shown in tens, rounded to nearest and
        ' capped at 9. Example: 47 gives 5, and 95 or more gives 9. moveMode 0 draws white text on
        ' cell 0 and moveMode 1 black text on cell 2 of row 51. Any other moveMode keeps the
        ' regime text colour and cell 0.
        If useZoom >= 0 AndAlso useZoom = 1 AndAlso ctp.x >= 3 Then
            xy = game.HandyFunctionsObj.GetLowestAp(nr, False)
            apFrame = 0
            If game.Data.UnitObj(nr).moveMode = 0 Then
                fr = 255
                fc = 255
                ja = 255
                If game.Data.UnitObj(nr).DidAttack Or game.Data.UnitObj(nr).DidMove Then
                    apFrame = 0
                Else
                    apFrame = 0
                End If
            ElseIf game.Data.UnitObj(nr).moveMode = 1 Then
                fr = 0
                fc = 0
                ja = 0
                If game.Data.UnitObj(nr).DidAttack Or game.Data.UnitObj(nr).DidMove Then
                    apFrame = 2
                Else
                    apFrame = 2
                End If
            End If

            xy = xy / 10
            If xy > 9 Then xy = 9
            i = 17 + tx + 4

            ' The AP frame sits at tx + 21, just right of the fuel indicator, and the digit is
            ' centred on its midpoint, i + 8.
            DrawMod.DrawSimplePart2(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 1), New Rectangle(153 + apFrame * 17, 17 * 3, 17, 17), New Rectangle(i, ty + 58, 17, 17))

            sizef2 = g2.MeasureString(Trim(Str(xy)), game.BradatroFont7)
            tx2 = i + 8 - CInt(sizef2.Width / 2)

            DrawMod.DrawTextColouredNicely(g2, Trim(Str(xy)), game.BradatroFont7, tx2, ty + 58, Color.FromArgb(255, fr, fc, ja), 8)
        End If

        ' The strength bar is shown only to the owning regime, or to everyone when fog of war is
        ' off, and never on HQs. Its colour follows average readiness: 75 or more green, 50
        ' yellow, 25 light blue, below that red. The gradient's far end is each channel minus 85,
        ' floored at 0.
        If useZoom >= 0 AndAlso (game.Data.Turn = game.Data.UnitObj(nr).Regime Or Not game.Data.FOWOn) AndAlso Not game.Data.UnitObj(nr).IsHQ Then
            i = game.HandyFunctionsObj.GetAverageRdn(nr)

            xy = game.HandyFunctionsObj.GetBreakPercent(nr)
            w2 = game.HandyFunctionsObj.GetPowerPtsAbsolute(nr, True, True)

            tx2 = game.Data.RuleVar(307)
            w = game.HandyFunctionsObj.GetStartPower(nr)
            xcount = w * (xy / 100)

            If i >= 75 Then
                fr = 0
                fc = 255
                ja = 0
            ElseIf i >= 50 Then
                fr = 255
                fc = 255
                ja = 0
            ElseIf i >= 25 Then
                fr = 0
                fc = 170
                ja = 255
            Else
                fr = 255
                fc = 0
                ja = 0
            End If

            barfb = Math.Max(0, fr - 85)
            bargb = Math.Max(0, fc - 85)
            barbb = Math.Max(0, ja - 85)
            ' The bar sits at the right edge (x 64 big, 31 normal), or at the left (8 or 3) for
            ' mirroring regimes, on the same side as the icon's opposite.
            tx2 = 64
            If useZoom = 0 Then tx2 = 31
            If game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Mirror Then
                tx2 = 8
                If useZoom = 0 Then tx2 = 3
            End If

            ' Bar fill is current power points over start power, scaled to 22 px (big) or 15 px
            ' (normal), rounded, and capped at full. A start power of 0 shows full. Example: 30 of
            ' 60 fills 11 px from the bottom, and a dark block covers the remaining 11 px above
            ' it.
            If useZoom = 1 Then
                If w > 0 Then
                    xcount = 22 * w2 / w
                Else
                    xcount = 22
                End If
                If xcount > 22 Then xcount = 22
                DrawMod.DrawBlockGradient2(g2, tx2 + tx, ty + 31 + (22 - xcount), 4, 23 - (22 - xcount), Color.FromArgb(200, fr, fc, ja), Color.FromArgb(200, barfb, bargb, barbb))
                If xcount < 21 Then DrawMod.DrawBlock(g2, tx2 - 1 + tx, ty + 30, 4 + 2, 22 - xcount, 0, 0, 0, 120)
                DrawMod.DrawRectangle(g2, tx2 - 1 + tx, ty + 30, 6, 24, 0, 0, 0, 180, 1)
            ElseIf useZoom = 0 Then
                If w > 0 Then
                    xcount = 15 * w2 / w
                Else
                    xcount = 15
                End If
                If xcount > 15 Then xcount = 15
                DrawMod.DrawBlockGradient2(g2, tx2 + tx, ty + 10 + (15 - xcount), 2, 16 - (15 - xcount), Color.FromArgb(200, fr, fc, ja), Color.FromArgb(220, barfb, bargb, barbb))
                If xcount < 21 Then DrawMod.DrawBlock(g2, tx2 - 1 + tx, ty + 9, 2 + 2, 15 - xcount, 0, 0, 0, 120)
                DrawMod.DrawRectangle(g2, tx2 - 1 + tx, ty + 10, 4, 17, 0, 0, 0, 180, 1)
            End If
        End If

        ' Big only: a non-HQ unit with an HQ shows that HQ's historical art in small size, at the
        ' left for mirroring regimes and otherwise at x 57. It is omitted when the HQ has no
        ' historical art.
        If useZoom >= 0 AndAlso useZoom = 1 AndAlso Not game.Data.UnitObj(nr).IsHQ Then
            i = game.Data.UnitObj(nr).HQ
            If i > -1 Then

                symi = -1
                If game.Data.UnitObj(i).Historical > -1 Then
                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(i).Historical).SmallGfx > -1 Then
                        symi = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(i).Historical).SmallGfx)
                    ElseIf game.Data.HistoricalUnitObj(game.Data.UnitObj(i).Historical).Counter > 0 Then
                        symi = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(i).Historical).Counter)
                    End If
                End If

                If symi > -1 Then
                    If game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Mirror Then
                        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(symi, -1), tx + 1, ty + 15)
                    Else
                        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(symi, -1), tx + 57, ty + 15)
                    End If
                End If
            End If
        End If

        ' Two white outlines, both skippable with hideRectangles, can mark the same counter. The
        ' first is for own units sharing the selected unit's historical when ShowSameHistorical is
        ' on and that historical has more than one sub-unit. The second is for units under the
        ' selected HQ when ShowUnderHQ is on.
        If Not hideRectangles Then
            If useZoom >= 0 AndAlso game.EditObj.ShowSameHistorical AndAlso game.Data.Turn = game.Data.UnitObj(nr).Regime AndAlso (game.Data.UnitObj(nr).Historical > -1 And game.EditObj.UnitSelected > -1) AndAlso game.Data.UnitObj(game.EditObj.UnitSelected).Historical > -1 AndAlso game.Data.UnitObj(nr).Historical = game.Data.UnitObj(game.EditObj.UnitSelected).Historical AndAlso game.HandyFunctionsObj.GetHistoricalsSubUnitCount(game.Data.UnitObj(game.EditObj.UnitSelected).Historical) > 1 Then
                If useZoom = 1 Then
                    DrawMod.DrawRectangle(g2, tx + 2, ty + 2, 71, 71, 255, 255, 255, 172, 4)
                ElseIf useZoom = 0 Then
                    DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 35, 35, 255, 255, 255, 172, 2)
                End If
            End If

            If useZoom >= 0 AndAlso game.Data.Turn = game.Data.UnitObj(nr).Regime AndAlso game.EditObj.ShowUnderHQ AndAlso game.EditObj.UnitSelected > -1 AndAlso game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ AndAlso game.Data.UnitObj(nr).HQ = game.EditObj.UnitSelected Then
                If useZoom = 1 Then
                    DrawMod.DrawRectangle(g2, tx + 2, ty + 2, 71, 71, 255, 255, 255, 172, 4)
                ElseIf useZoom = 0 Then
                    DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 35, 35, 255, 255, 255, 172, 2)
                End If
            End If
        End If

        ' Order outlines are drawn only when the caller asks, with fixed priority: reachant gives
        ' white, isTempUnit gives green, and any other own unit in one of the order modes that set
        ' dorendercountertrans gives red. Each gets a thin black line just inside.
        If reachant And ShowAttacker Then
            If useZoom = 1 Then
                DrawMod.DrawRectangle(g2, tx, ty, 74, 74, 255, 255, 255, 255, 3)
                DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 72, 72, 0, 0, 0, 255, 1)
            ElseIf useZoom = 0 Then
                DrawMod.DrawRectangle(g2, tx, ty, 37, 37, 255, 255, 255, 255, 2)
                DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 35, 35, 0, 0, 0, 255, 1)
            ElseIf useZoom = -1 Then
                DrawMod.DrawRectangle(g2, tx, ty, 18, 18, 255, 255, 255, 255, 1)
                DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 16, 16, 0, 0, 0, 255, 1)
            End If
        ElseIf isTempUnit And ShowAttacker Then
            If useZoom = 1 Then
                DrawMod.DrawRectangle(g2, tx, ty, 74, 74, 50, 255, 50, 255, 3)
                DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 72, 72, 0, 0, 0, 255, 1)
            ElseIf useZoom = 0 Then
                DrawMod.DrawRectangle(g2, tx, ty, 37, 37, 50, 255, 50, 255, 2)
                DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 35, 35, 0, 0, 0, 255, 1)
            ElseIf useZoom = -1 Then
                DrawMod.DrawRectangle(g2, tx, ty, 18, 18, 50, 255, 50, 255, 1)
                DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 16, 16, 0, 0, 0, 255, 1)
            End If
        ElseIf ShowAttacker And game.Data.UnitObj(nr).Regime = game.Data.Turn And dorendercountertrans Then
            If useZoom = 1 Then
                DrawMod.DrawRectangle(g2, tx, ty, 74, 74, 255, 50, 50, 255, 3)
                DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 72, 72, 0, 0, 0, 255, 1)
            ElseIf useZoom = 0 Then
                DrawMod.DrawRectangle(g2, tx, ty, 37, 37, 255, 50, 50, 255, 2)
                DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 35, 35, 0, 0, 0, 255, 1)
            ElseIf useZoom = -1 Then
                DrawMod.DrawRectangle(g2, tx, ty, 18, 18, 255, 50, 50, 255, 1)
                DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 16, 16, 0, 0, 0, 255, 1)
            End If
        End If

        ' When the function owns g2, it disposes g2 and returns the class bitmap itself. Later
        ' calls at the same size clear it and draw into it again.
        If IsNothing(toG) Then
            g2.Dispose()
            If useZoom = 1 Then
                Return tmpbmp2b
            Else
                Return tmpbmp2
            End If
        Else
            Exit Function
        End If

    End Function

End Class
