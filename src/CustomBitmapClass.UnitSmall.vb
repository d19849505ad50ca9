' Draws the small counter image for one unit, either onto a Graphics the caller supplies or into
' the shared bitmap tmpbmp2b. When rule variable 492 is positive and Product is at least 6, the
' whole job goes to DrawUnit_DC4. Otherwise the counter is built in layers: a background tinted by
' people, regime or historical colours, then an HQ-coloured block, a symbol chosen by weighting
' subformations, and a power number. Highlight rectangles for selection, HQ membership and front
' zone come last. Much of the output depends on game.Data.RuleVar switches and on game.EditObj
' state, and the field g2 is reassigned on every call.
Partial Public Class CustomBitmapClass

    ''' <summary>
    ''' Draws unit nr with its top-left corner at (tx, ty). When toG is Nothing, drawing goes into
    ''' tmpbmp2b, which is first cleared to fully transparent and then returned. When toG is given,
    ''' drawing goes onto it and tmpbmp is returned. An OverruleHis value other than -1 skips the
    ''' background, symbol and power layers, so only the closing highlight rectangles are drawn.
    ''' FullRecon reaches GetPower only when the recon level is not exactly 2.
    ''' </summary>
    Public Function DrawUnitSmall(ByVal nr As Integer, Optional ByVal forcehighlight As Boolean = False, Optional ByVal toG As Graphics = Nothing, Optional ByVal tx As Integer = 0, Optional ByVal ty As Integer = 0, Optional ByVal ShowAttacker As Boolean = False, Optional ByVal OverruleHis As Integer = -1, Optional ByVal OverrulePower As Integer = -1, Optional ByVal OverruleRegime As Integer = -1, Optional ByVal FullRecon As Boolean = False) As Bitmap

        ' The extra -1 and False arguments are passed as they stand. When this branch is taken,
        ' none of the code below runs.
        If game.Data.RuleVar(492) > 0 And game.Data.Product >= 6 Then
            Return DrawUnit_DC4(nr, -1, forcehighlight, toG, tx, ty, ShowAttacker, FullRecon, OverruleHis, OverrulePower, OverruleRegime, -1, False)
        End If
        Dim tx2 As Integer
        Dim x As Integer
        Dim i, y, k As Integer
        Dim h, r As Integer
        Dim d, digit As Integer
        Dim symbolintensity(0) As Integer
        Dim power As Integer

        Dim Best, BestOf As Integer
        ' tmpcoord.x holds the recon level used throughout. It is 3 for the current turn's regime,
        ' when Round is below 1, or when fog of war is off; otherwise it comes from
        ' GetReconMinusHide. A level above 1 allows the HQ block and the symbol, exactly 2 passes
        ' tmpcoord.y to GetPower, and below 2 shows "?" as the power.
        Dim tmpcoord As Coordinate
        Dim RegimeA As Integer
        Dim equal As Boolean
        Dim lateCheck As Boolean
        Dim drawhigh As Boolean
        Dim HQ As Integer

        ' symbolintensity is indexed both by symbol group and by subformation type, so it always
        ' has at least 101 slots. For example, SFTypeCounter 40 gives indices 0..100, while 250
        ' gives 0..250.
        If game.Data.SFTypeCounter < 101 Then
            ReDim symbolintensity(100)
        Else
            ReDim symbolintensity(game.Data.SFTypeCounter)
        End If

        ' This writes to the shared EditObj, so the switch to mode 2 persists into later calls.
        ' HideUnit 2 together with rule variable 344 = 1 is what enables the historical sprite and
        ' designation paths further down.
        If game.Data.RuleVar(344) = 1 And game.EditObj.HideUnit = 0 Then
            game.EditObj.HideUnit = 2
        End If

        ' The caller's Graphics is drawn on as it is, without clearing. Only the internal bitmap
        ' is reset to transparent, so nothing from a previous counter bleeds through.
        If Not IsNothing(toG) Then
            g2 = toG
        Else
            g2 = Graphics.FromImage(tmpbmp2b)
            g2.Clear(Color.FromArgb(0, 0, 0, 0))
        End If

        Dim r3, g3, b3 As Single
        Dim a As Integer
        Dim s1f As System.Drawing.SizeF

        Dim r1, g1, b1 As Single
        Dim isintro As Boolean
        Dim p, v, w As Integer

        Dim sb, sg, sr As Integer
        Dim h1, h2, h3 As Integer
        Dim tempstring As String
        Dim tmpbmp As Bitmap
        Dim symbolID As Integer
        Dim mirroringMatrix As System.Drawing.Drawing2D.Matrix

        'substract 66 for each value for "black" lines

        If OverruleHis = -1 Then

            'check recon level

            If game.Data.UnitObj(nr).Regime = game.Data.Turn Or game.Data.Round < 1 Or Not game.Data.FOWOn Then
                'own regime?
                tmpcoord.x = 3
            Else
                'not own regime?
                tmpcoord = game.HandyFunctionsObj.GetReconMinusHide(nr, game.Data.Turn, False)
            End If

            ' HQ is the unit itself when it is an HQ; otherwise it is the unit's HQ index, which
            ' may be -1. It chooses the colour of the block drawn under the symbol.
            If game.Data.UnitObj(nr).IsHQ Then
                HQ = nr
            Else
                HQ = game.Data.UnitObj(nr).HQ
            End If

            ' For the current regime's units after the setup round, lateCheck is True only when
            ' the unit is on the map (X > -1) and CanUnitMove2 allows it. Units of other regimes,
            ' and all units in round 0, count as True. When it is False, the symbol is drawn at
            ' half strength and the power text at alpha 128.
            If game.Data.UnitObj(nr).Regime = game.Data.Turn And game.Data.Round > 0 Then
                If (game.Data.UnitObj(nr).X > -1) Then
                    lateCheck = game.HandyFunctionsObj.CanUnitMove2(nr)
                Else
                    lateCheck = False
                End If
            Else
                lateCheck = True
            End If

            drawhigh = False
            ' TempUnitList is created on demand so that the CheckIfPresent calls below never run
            ' against Nothing. The new list is stored in the shared EditObj.
            If IsNothing(game.EditObj.TempUnitList) Then
                game.EditObj.TempUnitList = New UnitList
            End If
            ' For order types 2, 11, 12, 13, 14 and 15, membership in TempUnitList sets equal.
            ' Combined with ShowAttacker, equal adds a white and black frame around the
            ' background. None of these checks turns drawhigh on.
            If game.EditObj.OrderType = 2 AndAlso game.EditObj.TempUnitList.CheckIfPresent(nr) Then
                drawhigh = False
                equal = True
            End If
            If game.EditObj.OrderType = 12 AndAlso game.EditObj.TempUnitList.CheckIfPresent(nr) Then
                drawhigh = False
                equal = True
            End If
            If game.EditObj.OrderType = 11 AndAlso game.EditObj.TempUnitList.CheckIfPresent(nr) Then
                drawhigh = False
                equal = True
            End If
            If game.EditObj.OrderType = 13 AndAlso game.EditObj.TempUnitList.CheckIfPresent(nr) Then
                drawhigh = False
                equal = True
            End If
            If game.EditObj.OrderType = 14 AndAlso game.EditObj.TempUnitList.CheckIfPresent(nr) Then
                drawhigh = False
                equal = True
            End If
            If game.EditObj.OrderType = 15 AndAlso game.EditObj.TempUnitList.CheckIfPresent(nr) Then
                drawhigh = False
                equal = True
            End If

            ' The following checks can only set drawhigh to True, so their order does not matter.
            ' They light up the acting unit in orders 3 and 33, both the acting unit and the
            ' target in orders 9 and 19, and every unit whose HQ matches LayerSupplyHQ while the
            ' supply layer is on.
            If game.EditObj.OrderType = 9 Then 'Combat
                If game.EditObj.OrderUnit = nr Then drawhigh = True
                If game.EditObj.OrderTarget = nr Then drawhigh = True
            End If

            If game.EditObj.OrderType = 3 AndAlso game.EditObj.OrderUnit = nr Then 'Move
                drawhigh = True
            End If

            If game.EditObj.OrderType = 19 Then 'Combat
                If game.EditObj.OrderUnit = nr Then drawhigh = True
                If game.EditObj.OrderTarget = nr Then drawhigh = True
            End If

            If game.EditObj.OrderType = 33 AndAlso game.EditObj.OrderUnit = nr Then 'assume battle
                drawhigh = True
            End If

            ' forcehighlight alone is not enough; the unit must also be the currently selected
            ' one.
            If forcehighlight = True And game.EditObj.UnitSelected = nr Then drawhigh = True

            If game.EditObj.LayerSupplyOn Then
                If game.EditObj.LayerSupplyHQ = game.Data.UnitObj(nr).HQ Then drawhigh = True

            End If

            ' w is the unit's own regime. RegimeA starts as w and is replaced by the people's
            ' RegCol when that is set, so RegimeA decides the counter bitmap, the symbol tint and
            ' the national icon.
            w = game.Data.UnitObj(nr).Regime

            p = game.HandyFunctionsObj.GetUnitPeople(nr)
            RegimeA = w

            If game.Data.PeopleObj(p).RegCol > -1 Then
                RegimeA = game.Data.PeopleObj(p).RegCol
            End If

            ' The regime's small counter bitmaps are built the first time they are needed and
            ' reused afterwards.
            If IsNothing(game.Data.RegimeObj(RegimeA).TempCountersmall) Then
                game.Data.RegimeObj(RegimeA).DoTempCounterSmall()
            End If

            If OverruleRegime > -1 Then
                If IsNothing(game.Data.RegimeObj(OverruleRegime).TempCountersmall) Then
                    game.Data.RegimeObj(OverruleRegime).DoTempCounterSmall()
                End If
            End If

            ' A unit without a regime gets the plain default counter and no tint.
            If game.Data.UnitObj(nr).Regime = -1 Then
                'draw default counter
                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty)

            Else

                ' The historical unit's colours act as offsets on the base colour: sb takes Red,
                ' sg takes Green and sr takes Blue. They stay 0 unless rule variable 344 is 1.
                If game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1 Then
                    sb = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Red
                    sg = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Green
                    sr = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Blue
                End If

                ' Three background sources are tried in order. First, a people with its own colour
                ' (Red > -1) tints the default counter. Next, a regime colour is used if any
                ' historical offset is nonzero. Otherwise, the regime's prebuilt TempCountersmall
                ' is drawn, or TempCountersmallHigh when highlighted.
                If game.Data.PeopleObj(p).Red > -1 Then

                    If drawhigh = False Then
                        ' Each channel is scaled to 0..1 and clamped, then passed to Draw as -1
                        ' plus the channel. For example, Red 200 with offset 30 gives 230/256 ≈
                        ' 0.898, which is passed as about -0.102. Red 250 with offset 40 gives
                        ' 290/256 ≈ 1.13, which is clamped to 1 and passed as 0.
                        r1 = (game.Data.PeopleObj(p).Red + sb) / 256
                        g1 = (game.Data.PeopleObj(p).Green + sg) / 256
                        b1 = (game.Data.PeopleObj(p).Blue + sr) / 256
                        If r1 > 1 = True Then r1 = 1
                        If g1 > 1 = True Then g1 = 1
                        If b1 > 1 = True Then b1 = 1
                        If 0 > r1 = True Then r1 = 0
                        If 0 > g1 = True Then g1 = 0
                        If 0 > b1 = True Then b1 = 0

                        DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERSMALL, 0), tx, ty, -1 + r1, -1 + g1, -1 + b1, 1)

                        ' The frame is a white 17x17 outline at the counter's corner with a black
                        ' 15x15 outline inset by one pixel. The white outline must be drawn first
                        ' so the black one sits inside it.
                        If equal = True And ShowAttacker Then
                            DrawMod.DrawRectangle(g2, tx, ty, 17, 17, 255, 255, 255, 255, 1)
                        End If
                        If equal = True And ShowAttacker Then
                            DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 15, 15, 0, 0, 0, 255, 1)
                        End If
                    Else
                        ' The highlighted variant adds 0.4 before dividing, which is only a small
                        ' lift. For example, (0.4 + 200) / 256 ≈ 0.7828, against 0.78125 without
                        ' highlight.
                        r1 = (0.4 + game.Data.PeopleObj(p).Red + sb) / 256
                        g1 = (0.4 + game.Data.PeopleObj(p).Green + sg) / 256
                        b1 = (0.4 + game.Data.PeopleObj(p).Blue + sr) / 256
                        If r1 > 1 = True Then r1 = 1
                        If g1 > 1 = True Then g1 = 1
                        If b1 > 1 = True Then b1 = 1
                        If 0 > r1 = True Then r1 = 0
                        If 0 > g1 = True Then g1 = 0
                        If 0 > b1 = True Then b1 = 0
                        DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERSMALL, 0), tx, ty, -1 + r1, -1 + g1, -1 + b1, 1)
                        If equal = True And ShowAttacker Then
                            DrawMod.DrawRectangle(g2, tx, ty, 17, 17, 255, 255, 255, 255, 1)
                        End If
                        If equal = True And ShowAttacker Then
                            DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 15, 15, 0, 0, 0, 255, 1)
                        End If
                    End If
                ElseIf sb <> 0 Or sg <> 0 Or sr <> 0 Then

                    ' This path uses the unit's own regime w, not RegimeA, as the base colour for
                    ' the historical offsets.
                    If drawhigh = False Then
                        r1 = (game.Data.RegimeObj(w).Red + sb) / 256
                        g1 = (game.Data.RegimeObj(w).Green + sg) / 256
                        b1 = (game.Data.RegimeObj(w).Blue + sr) / 256
                        If r1 > 1 = True Then r1 = 1
                        If g1 > 1 = True Then g1 = 1
                        If b1 > 1 = True Then b1 = 1
                        If 0 > r1 = True Then r1 = 0
                        If 0 > g1 = True Then g1 = 0
                        If 0 > b1 = True Then b1 = 0
                        DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERSMALL, 0), tx, ty, -1 + r1, -1 + g1, -1 + b1, 1)
                        If equal = True And ShowAttacker Then
                            DrawMod.DrawRectangle(g2, tx, ty, 17, 17, 255, 255, 255, 255, 1)
                        End If
                        If equal = True And ShowAttacker Then
                            DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 15, 15, 0, 0, 0, 255, 1)
                        End If
                    Else
                        r1 = (0.4 + game.Data.RegimeObj(w).Red + sb) / 256
                        g1 = (0.4 + game.Data.RegimeObj(w).Green + sg) / 256
                        b1 = (0.4 + game.Data.RegimeObj(w).Blue + sr) / 256
                        If r1 > 1 = True Then r1 = 1
                        If g1 > 1 = True Then g1 = 1
                        If b1 > 1 = True Then b1 = 1
                        If 0 > r1 = True Then r1 = 0
                        If 0 > g1 = True Then g1 = 0
                        If 0 > b1 = True Then b1 = 0
                        DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERSMALL, 0), tx, ty, -1 + r1, -1 + g1, -1 + b1, 1)
                        If equal = True And ShowAttacker Then
                            DrawMod.DrawRectangle(g2, tx, ty, 17, 17, 255, 255, 255, 255, 1)
                        End If
                        If equal = True And ShowAttacker Then
                            DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 15, 15, 0, 0, 0, 255, 1)
                        End If
                    End If
                Else

                    ' Neither the people nor the historical unit supplies a colour here, so the
                    ' cached regime bitmap is drawn untinted.
                    If drawhigh = False Then
                        DrawMod.DrawSimple(g2, game.Data.RegimeObj(RegimeA).TempCountersmall, tx, ty)
                        If equal = True And ShowAttacker Then
                            DrawMod.DrawRectangle(g2, tx, ty, 17, 17, 255, 255, 255, 255, 1)
                        End If
                        If equal = True And ShowAttacker Then
                            DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 15, 15, 0, 0, 0, 255, 1)
                        End If

                    Else
                        DrawMod.DrawSimple(g2, game.Data.RegimeObj(RegimeA).TempCountersmallHigh, tx, ty)
                        If equal = True And ShowAttacker Then
                            DrawMod.DrawRectangle(g2, tx, ty, 17, 17, 255, 255, 255, 255, 1)
                        End If
                        If equal = True And ShowAttacker Then
                            DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 15, 15, 0, 0, 0, 255, 1)
                        End If

                    End If

                End If
            End If

        End If

        ' This section draws the HQ colour block, the national icon, the symbol and the power
        ' number. It runs only when no historical overrule was requested.
        If OverruleHis = -1 Then


            ' h3 is a horizontal offset shared by the symbol and its designation digit. It is 0 by
            ' default; minimalist counters set it to -1, or to 2 when mirrored.
            h3 = 0
            If game.Data.UnitObj(nr).HQ = -1 And Not game.Data.UnitObj(nr).IsHQ Then
                h3 = 0
            End If
            ' r3, g3 and b3 are the HQ colour darkened by 66 per channel and floored at 0, used as
            ' the far end of the gradient. For example, an HQ colour of (120, 50, 200) becomes
            ' (54, 0, 134).
            If tmpcoord.x > 1 AndAlso HQ > -1 Then
                r1 = game.Data.UnitObj(HQ).Red
                g1 = game.Data.UnitObj(HQ).Green
                b1 = game.Data.UnitObj(HQ).Blue
                r3 = r1 - 66
                g3 = g1 - 66
                b3 = b1 - 66
                If 0 > r3 = True Then r3 = 0
                If 0 > g3 = True Then g3 = 0
                If 0 > b3 = True Then b3 = 0

                ' Minimalist counters get a flat 16x16 block. Its last argument is 100 for units
                ' of the current turn's regime or in round 0, and 20 for all others.
                If game.EditObj.PrefMinimalistCounter Then
                    If game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(HQ).Regime Then
                        DrawMod.DrawBlock(g2, tx + 1, ty + 1, 16, 16, r1, g1, b1, 100)
                    Else
                        DrawMod.DrawBlock(g2, tx + 1, ty + 1, 16, 16, r1, g1, b1, 20)
                    End If
                Else
                    ' With rule variable 847 = 1, an HQ gets a full 16x16 gradient and other units
                    ' get a 2-pixel strip (16 / 8). Otherwise every unit gets a strip about 2.83
                    ' pixels wide (17 / 6), with alpha 255 for own units and 128 for foreign ones.
                    If game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(HQ).Regime Then
                        If game.Data.RuleVar(847) = 1 Then
                            If game.Data.UnitObj(nr).IsHQ = True Then
                                Call DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 16, 16, Color.FromArgb(130, r1, g1, b1), Color.FromArgb(130, r3, g3, b3))
                            Else
                                Call DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 16 / 8, 16, Color.FromArgb(170, r1, g1, b1), Color.FromArgb(170, r3, g3, b3))
                            End If
                        Else
                            Call DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 17 / 6, 17, Color.FromArgb(255, r1, g1, b1), Color.FromArgb(255, r3, g3, b3))
                        End If
                    Else
                        If game.Data.RuleVar(847) = 1 Then
                            If game.Data.UnitObj(nr).IsHQ = True Then
                                Call DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 16, 16, Color.FromArgb(170, r1, g1, b1), Color.FromArgb(170, r3, g3, b3))
                            Else
                                Call DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 16 / 8, 16, Color.FromArgb(170, r1, g1, b1), Color.FromArgb(170, r3, g3, b3))
                            End If
                        Else
                            Call DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 17 / 6, 17, Color.FromArgb(128, r1, g1, b1), Color.FromArgb(128, r3, g3, b3))
                        End If
                    End If
                End If
            End If
            ' With rule variable 847 = 1 and non-minimalist counters, the regime's national icon
            ' is scaled over the block.
            If Not game.EditObj.PrefMinimalistCounter Then
                If game.Data.RuleVar(847) = 1 Then
                    'draw national icons instead of horizontal texture
                    DrawMod.DrawScaled(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(RegimeA).NationalIconSprite, 0), tx, ty, 4, 4, False)
                End If
            End If


            ' Best starts at -1 so that the first symbol group seen wins even if its weighted
            ' total is 0.
            r = -1
            Best = -1
            If tmpcoord.x > 1 Then

                If Not game.Data.UnitObj(nr).IsHQ Then
                    'select symbolgroup, then symbol
                    BestOf = -1

                    ' First pass: for each subformation (SFList indices 0..SFCount inclusive),
                    ' SymbolWeight × Qty is added to its type's symbol group, and the group whose
                    ' running total first exceeds Best becomes BestOf. For example, a group-2 type
                    ' with weight 3 and qty 4 adds 12, and a group-5 type with weight 10 and qty 1
                    ' adds 10, so group 2 wins. Because the comparison is strict, a tie keeps the
                    ' earlier group.
                    For x = 0 To game.Data.UnitObj(nr).SFCount
                        k = game.Data.UnitObj(nr).SFList(x)
                        h1 = game.Data.SFObj(k).Type
                        v = game.Data.SFObj(k).Qty

                        ' For units on the map standing on a sea hex of the selected map, types
                        ' whose Theater is not 1 are ignored. On sea, only theater-1 types can
                        ' decide the symbol group.
                        If game.Data.UnitObj(nr).X > -1 Then
                            If h1 > -1 Then
                                If Not game.Data.SFTypeObj(h1).Theater = 1 And game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.UnitObj(nr).X, game.Data.UnitObj(nr).Y).LandscapeType).IsSea Then
                                    h1 = -1
                                End If
                            End If
                        End If

                        If h1 > -1 Then
                            y = game.Data.SFTypeObj(h1).SymbolGroup
                            h2 = game.Data.SFTypeObj(h1).SymbolWeight
                            If y > -1 Then
                                symbolintensity(y) = symbolintensity(y) + h2 * v
                                If symbolintensity(y) > Best Then
                                    Best = symbolintensity(y)
                                    BestOf = y
                                End If
                            End If
                        End If
                    Next

                    ' And binds tighter than Or here, so the second stage runs in three cases: a
                    ' group was found, the unit is historical with HideUnit 2, or rule variable
                    ' 344 is 0.
                    If BestOf > -1 Or game.Data.UnitObj(nr).Historical > -1 And game.EditObj.HideUnit = 2 Or game.Data.RuleVar(344) = 0 Then
                        ' power keeps the winning group. symbolintensity is then cleared over
                        ' 0..SFTypeCounter and reused, this time summed per subformation type.
                        power = BestOf
                        BestOf = -1
                        Best = 0

                        For i = 0 To game.Data.SFTypeCounter
                            symbolintensity(i) = 0
                        Next

                        ' Second pass: only types in the winning group add weight × qty, and the
                        ' type with the largest total becomes BestOf. Best starts at 0 here, so a
                        ' type with zero total never wins. The sea filter of the first pass is not
                        ' applied in this pass.
                        For i = 0 To game.Data.UnitObj(nr).SFCount
                            k = game.Data.UnitObj(nr).SFList(i)
                            h1 = game.Data.SFObj(k).Type
                            v = game.Data.SFObj(k).Qty

                            y = game.Data.SFTypeObj(h1).SymbolGroup
                            h2 = game.Data.SFTypeObj(h1).SymbolWeight

                            If y = power Then
                                symbolintensity(h1) = symbolintensity(h1) + h2 * v
                                If symbolintensity(h1) > Best Then
                                    Best = symbolintensity(h1)
                                    BestOf = h1
                                End If
                            End If
                        Next

                        ' The symbol is drawn when a type was chosen, or when the unit is
                        ' historical with HideUnit 2. The operator precedence is the same as on
                        ' the earlier test.
                        If BestOf > -1 Or game.Data.UnitObj(nr).Historical > -1 And game.EditObj.HideUnit = 2 Then
                            ' k becomes the chosen type's default symbol sprite. The blocks below
                            ' may replace it with an extra graphic or a historical sprite.
                            If BestOf > -1 Then
                                k = game.Data.SFTypeObj(BestOf).SymbolSpriteID
                            End If

                            ' A digit of -1 means no designation overlay is drawn over the symbol.
                            digit = -1
                            ' A regime's ExtraGraphicUse takes precedence over the people's. The
                            ' loop does not exit on a match, so if several ExtraCode entries
                            ' match, the last one sets k.
                            If w > -1 And BestOf > -1 Then
                                If game.Data.RegimeObj(w).ExtraGraphicUse > -1 Then
                                    For d = 0 To game.Data.SFTypeObj(BestOf).ExtraCounter
                                        If game.Data.SFTypeObj(BestOf).ExtraCode(d) = game.Data.RegimeObj(w).ExtraGraphicUse Then
                                            k = game.Data.SFTypeObj(BestOf).ExtraSymbolSpriteID(d)
                                        End If
                                    Next
                                ElseIf game.Data.PeopleObj(p).ExtraGraphicUse > -1 Then
                                    For d = 0 To game.Data.SFTypeObj(BestOf).ExtraCounter
                                        If game.Data.SFTypeObj(BestOf).ExtraCode(d) = game.Data.PeopleObj(p).ExtraGraphicUse Then
                                            k = game.Data.SFTypeObj(BestOf).ExtraSymbolSpriteID(d)
                                        End If
                                    Next
                                End If
                            End If

                            symbolID = k

                            ' With HideUnit 2 and rule variable 344 = 1, the historical unit's
                            ' SmallGfx sprite (via SmallPicNr) is used first. Failing that, its
                            ' NATO counter is used, but only when the index is within
                            ' 1..UBound(NATO). k = -1 later suppresses the symbol. isintro forces
                            ' a white tint further down.
                            If game.EditObj.HideUnit = 2 AndAlso (game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1) Then

                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx > -1 Then
                                    k = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx)
                                Else
                                    k = -1
                                End If
                                If k = -1 And game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter > 0 And game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter <= UBound(game.NATO) Then
                                    k = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter)
                                End If
                                isintro = True

                                ' A HistoricalSubPart selects the designation shown as the digit.
                                ' DesignationSmall via SmallPicNr is tried first, then Designation
                                ' via NATO. An index of 0 or less leaves the digit at -1.
                                If game.Data.UnitObj(nr).HistoricalSubPart > -1 Then
                                    'subpart denote historical subunit; 
                                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).DesignationSmall(game.Data.UnitObj(nr).HistoricalSubPart) > 0 Then
                                        digit = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).DesignationSmall(game.Data.UnitObj(nr).HistoricalSubPart))
                                    Else
                                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Designation(game.Data.UnitObj(nr).HistoricalSubPart) > 0 Then
                                            digit = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Designation(game.Data.UnitObj(nr).HistoricalSubPart))
                                        End If
                                    End If
                                End If
                            End If

                            r = k
                            w = game.Data.UnitObj(nr).Regime
                            ' The symbol tint is white when the type has SymbolOverrule or a
                            ' historical sprite is in use. Otherwise it is RegimeA's second colour
                            ' divided by 255.
                            If w > -1 And BestOf > -1 Then
                                If game.Data.SFTypeObj(BestOf).SymbolOverrule Then
                                    r1 = 1
                                    g1 = 1
                                    b1 = 1
                                Else
                                    r1 = game.Data.RegimeObj(RegimeA).Red2 / 255
                                    g1 = game.Data.RegimeObj(RegimeA).Green2 / 255
                                    b1 = game.Data.RegimeObj(RegimeA).Blue2 / 255
                                End If
                                If isintro = True Then
                                    r1 = 1
                                    g1 = 1
                                    b1 = 1
                                End If

                                If game.EditObj.PrefMinimalistCounter Then 'for digit
                                    h3 = -1
                                End If

                                ' Mirroring is skipped for historical sprites under HideUnit 2.
                                ' The matrix maps x to (2·tx + 22) − x, or to 22 − x when drawing
                                ' into the internal bitmap, flipping the symbol within a 22-pixel
                                ' span from tx. For example, with tx 100, a pixel at 105 lands at
                                ' 117. The transform is reset right after the symbol, so the digit
                                ' is never mirrored.
                                If game.Data.RegimeObj(w).Mirror = True And Not (game.EditObj.HideUnit = 2 And game.Data.UnitObj(nr).Historical > -1) Then
                                    'reflect the symbols
                                    mirroringMatrix = New System.Drawing.Drawing2D.Matrix
                                    mirroringMatrix.Scale(-1, 1)
                                    If IsNothing(toG) Then
                                        mirroringMatrix.Translate(-22, 0)
                                    Else
                                        mirroringMatrix.Translate(-(2 * tx + 22), 0)
                                    End If
                                    g2.Transform = mirroringMatrix
                                    If game.EditObj.PrefMinimalistCounter Then 'for digit
                                        h3 = 2
                                    End If
                                End If

                                ' Three brightness cases follow. An own unit that moved or
                                ' attacked (non-minimalist) has its tint divided by 1.2. An
                                ' unmoved unit, or any minimalist counter, gets the full tint,
                                ' drawn with DrawSimple when the tint is exactly white. A unit
                                ' whose lateCheck failed is drawn at half tint with a last
                                ' argument of 0.5. Rule variable 847 = 1 moves the symbol 2 pixels
                                ' down and drops the digit.
                                If lateCheck = True Or game.EditObj.PrefMinimalistCounter Then
                                    If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove Or game.Data.UnitObj(nr).DidAttack) And Not game.EditObj.PrefMinimalistCounter Then

                                        If game.Data.RuleVar(847) = 0 Then
                                            If k > 0 Then
                                                DrawMod.Draw(g2, BitmapStore.GetBitmap(k, -1), h3 + tx, ty + h, -1 + r1 / 1.2, -1 + g1 / 1.2, -1 + b1 / 1.2, 1)
                                            End If
                                        Else
                                            If k > 0 Then
                                                DrawMod.Draw(g2, BitmapStore.GetBitmap(k, -1), h3 + tx, 2 + ty + h, -1 + r1 / 1.2, -1 + g1 / 1.2, -1 + b1 / 1.2, 1)
                                            End If
                                        End If
                                        g2.ResetTransform()
                                        If digit > -1 And Not game.Data.RuleVar(847) = 1 Then
                                            DrawMod.Draw(g2, BitmapStore.GetBitmap(digit, -1), h3 + tx, ty + h, -1 + r1 / 1.2, -1 + g1 / 1.2, -1 + b1 / 1.2, 1)
                                        End If
                                    Else
                                        ' An exact white tint needs no colour change, so the
                                        ' bitmap is drawn with DrawSimple.
                                        If r1 = 1 And g1 = 1 And b1 = 1 Then
                                            If game.Data.RuleVar(847) = 0 Then
                                                If k > 0 Then
                                                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(k, -1), h3 + tx, ty + h)
                                                End If
                                            Else
                                                If k > 0 Then
                                                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(k, -1), h3 + tx, ty + 2 + h)
                                                End If
                                            End If
                                            g2.ResetTransform()
                                            If digit > -1 And Not game.Data.RuleVar(847) = 1 Then
                                                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(digit, -1), h3 + tx, ty + h)
                                            End If
                                        Else
                                            If game.Data.RuleVar(847) = 0 Then
                                                If k > 0 Then
                                                    DrawMod.Draw(g2, BitmapStore.GetBitmap(k, -1), h3 + tx, ty + h, -1 + r1, -1 + g1, -1 + b1, 1)
                                                End If
                                            Else
                                                If k > 0 Then
                                                    DrawMod.Draw(g2, BitmapStore.GetBitmap(k, -1), h3 + tx, ty + 2 + h, -1 + r1, -1 + g1, -1 + b1, 1)
                                                End If
                                            End If
                                            g2.ResetTransform()
                                            If digit > -1 And Not game.Data.RuleVar(847) = 1 Then
                                                DrawMod.Draw(g2, BitmapStore.GetBitmap(digit, -1), h3 + tx, ty + h, -1 + r1, -1 + g1, -1 + b1, 1)
                                            End If
                                        End If
                                    End If

                                Else
                                    If game.Data.RuleVar(847) = 0 Then
                                        If k > 0 Then
                                            DrawMod.Draw(g2, BitmapStore.GetBitmap(k, -1), h3 + tx, ty + h, -1 + r1 / 2, -1 + g1 / 2, -1 + b1 / 2, 0.5)
                                        End If
                                    Else
                                        If k > 0 Then
                                            DrawMod.Draw(g2, BitmapStore.GetBitmap(k, -1), h3 + tx, ty + h + 2, -1 + r1 / 2, -1 + g1 / 2, -1 + b1 / 2, 0.5)

                                        End If
                                    End If
                                    g2.ResetTransform()
                                    If digit > -1 And Not game.Data.RuleVar(847) = 1 Then
                                        DrawMod.Draw(g2, BitmapStore.GetBitmap(digit, -1), h3 + tx, ty + h, -1 + r1 / 2, -1 + g1 / 2, -1 + b1 / 2, 0.5)
                                    End If
                                End If
                            Else
                                ' Without a regime or a chosen type (for example, a historical
                                ' sprite with no weighted type), the symbol and digit are drawn
                                ' untinted.
                                If game.Data.RuleVar(847) = 0 Then
                                    If k > 0 Then
                                        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(k, -1), h3 + tx, ty + h)
                                    End If
                                Else
                                    If k > 0 Then
                                        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(k, -1), h3 + tx, ty + 2 + h)

                                    End If
                                End If
                                g2.ResetTransform()
                                If digit > -1 And Not game.Data.RuleVar(847) = 1 Then
                                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(digit, -1), h3 + tx, ty + h)
                                End If
                            End If
                        End If
                    End If
                Else
                    If game.EditObj.HideUnit = 2 AndAlso (game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1) Then
                        h = 8
                    End If

                    If game.Data.UnitObj(nr).IsHQ Then
                        h = 0
                    End If

                        BestOf = -1
                        w = game.Data.UnitObj(nr).Regime
                        If w > -1 Then
                            ' HQs use the regime's HQ sprite, unless the unit is historical. A
                            ' historical HQ uses its SmallGfx sprite or, if that is missing, its
                            ' NATO counter when that is positive.
                            k = game.Data.RegimeObj(RegimeA).HQSpriteNr

                        If game.Data.UnitObj(nr).Historical > -1 Then
                            If game.Data.UnitObj(nr).Historical > -1 Then

                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx > -1 Then
                                    k = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx)
                                Else
                                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter > 0 Then
                                        k = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter)
                                    End If
                                End If

                            End If
                        End If

                        ' The HQ tint divides by 256, while the unit symbol tint divides by 255.
                        ' For example, Red2 255 gives 0.996 here but 1.0 for a symbol.
                        If game.Data.RegimeObj(RegimeA).HQSpriteOverrule = False Then
                            r1 = game.Data.RegimeObj(RegimeA).Red2 / 256
                            g1 = game.Data.RegimeObj(RegimeA).Green2 / 256
                            b1 = game.Data.RegimeObj(RegimeA).Blue2 / 256
                        Else
                            r1 = 1
                            g1 = 1
                            b1 = 1
                        End If
                        ' The same three brightness cases as for unit symbols apply. With rule
                        ' variable 847 = 1, the HQ sprite moves 2 pixels left and 2 pixels down.
                        If lateCheck = True Or game.EditObj.PrefMinimalistCounter Then
                            If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove Or game.Data.UnitObj(nr).DidAttack) And Not game.EditObj.PrefMinimalistCounter Then
                                If game.Data.RuleVar(847) = 1 Then
                                    DrawMod.Draw(g2, BitmapStore.GetBitmap(k, -1), h3 + tx - 2, 2 + ty + h, -1 + r1 / 1.2, -1 + g1 / 1.2, -1 + b1 / 1.2, 1)
                                Else
                                    DrawMod.Draw(g2, BitmapStore.GetBitmap(k, -1), h3 + tx, ty + h, -1 + r1 / 1.2, -1 + g1 / 1.2, -1 + b1 / 1.2, 1)
                                End If
                            Else
                                If game.Data.RuleVar(847) = 1 Then
                                    DrawMod.Draw(g2, BitmapStore.GetBitmap(k, -1), h3 + tx - 2, 2 + ty + h, -1 + r1, -1 + g1, -1 + b1, 1)
                                Else
                                    DrawMod.Draw(g2, BitmapStore.GetBitmap(k, -1), h3 + tx, ty + h, -1 + r1, -1 + g1, -1 + b1, 1)
                                End If
                            End If
                        Else
                            If game.Data.RuleVar(847) = 1 Then
                                DrawMod.Draw(g2, BitmapStore.GetBitmap(k, -1), h3 + tx - 2, 2 + ty + h, -1 + r1, -1 + g1, -1 + b1, 0.5)
                            Else
                                DrawMod.Draw(g2, BitmapStore.GetBitmap(k, -1), h3 + tx, ty + h, -1 + r1, -1 + g1, -1 + b1, 0.5)
                            End If
                        End If
                    End If
                End If
            Else
                'recon mode 1
                w = game.Data.UnitObj(nr).Regime
                ' At recon level 1 or below, only the tint for the power text is prepared; no
                ' symbol is drawn.
                If w > -1 Then
                    If (game.Data.UnitObj(nr).IsHQ) Then
                        If game.Data.RegimeObj(RegimeA).HQSpriteOverrule = False Then
                            r1 = game.Data.RegimeObj(RegimeA).Red2 / 256
                            g1 = game.Data.RegimeObj(RegimeA).Green2 / 256
                            b1 = game.Data.RegimeObj(RegimeA).Blue2 / 256
                        Else
                            r1 = 1
                            g1 = 1
                            b1 = 1
                        End If
                    Else
                        If game.Data.SFTypeObj(BestOf).SymbolOverrule Then
                            r1 = 1
                            g1 = 1
                            b1 = 1
                        Else
                            r1 = game.Data.RegimeObj(RegimeA).Red2 / 255
                            g1 = game.Data.RegimeObj(RegimeA).Green2 / 255
                            b1 = game.Data.RegimeObj(RegimeA).Blue2 / 255
                        End If
                    End If
                End If

            End If

            ' The power number is drawn only while rule variable 847 is below 1. Its tint is
            ' recomputed here from HQ status and the chosen type, so whatever the branches above
            ' left in r1, g1 and b1 does not carry over.
            If game.Data.RuleVar(847) < 1 Then
                If game.Data.UnitObj(nr).IsHQ = True Then
                    If game.Data.RegimeObj(RegimeA).HQSpriteOverrule = False Then
                        r1 = game.Data.RegimeObj(RegimeA).Red2 / 256
                        g1 = game.Data.RegimeObj(RegimeA).Green2 / 256
                        b1 = game.Data.RegimeObj(RegimeA).Blue2 / 256
                    Else
                        r1 = 1
                        g1 = 1
                        b1 = 1
                    End If
                Else
                    If BestOf > -1 Then
                        If game.Data.SFTypeObj(BestOf).SymbolOverrule Then
                            r1 = 1
                            g1 = 1
                            b1 = 1
                        Else
                            r1 = game.Data.RegimeObj(RegimeA).Red2 / 255
                            g1 = game.Data.RegimeObj(RegimeA).Green2 / 255
                            b1 = game.Data.RegimeObj(RegimeA).Blue2 / 255
                        End If
                    Else
                        r1 = game.Data.RegimeObj(RegimeA).Red2 / 255
                        g1 = game.Data.RegimeObj(RegimeA).Green2 / 255
                        b1 = game.Data.RegimeObj(RegimeA).Blue2 / 255
                    End If
                End If


                ' At recon level exactly 2, the recon detail tmpcoord.y goes to GetPower. At other
                ' levels, -1 and FullRecon are passed instead.
                If tmpcoord.x = 2 Then
                    If game.Data.RuleVar(847) = 1 Then
                        x = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, tmpcoord.y, False, True)
                    Else
                        x = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, tmpcoord.y, False, False)
                    End If

                Else
                    If game.Data.RuleVar(847) = 1 Then
                        x = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, -1, FullRecon, True)
                    Else
                        x = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, -1, FullRecon, False)
                    End If

                End If

                ' Str puts a leading space before non-negative numbers, and Trim removes it. A
                ' recon level below 2, or a negative power, shows "?" instead of the number.
                tempstring = Trim(Str(x))
                If tmpcoord.x < 2 Or x < 0 Then
                    tempstring = "?"
                End If

                ' One character is placed at x offset 7 and two characters at 4. Longer strings
                ' are centred on the 16-pixel face using the measured width. For example, a width
                ' of 14 gives 2 + (8 − 7) = 3.
                s1f = g2.MeasureString(tempstring, game.VicFont6)
                If tempstring.Length <= 1 Then
                    tx2 = 7
                ElseIf tempstring.Length <= 2 Then
                    tx2 = 4
                Else
                    tx2 = 2 + (8 - (s1f.Width / 2))
                End If

                ' Only an upper clamp is needed, because every tint chosen above is between 0 and
                ' 1 before CInt scales it to 0..255.
                If r1 > 1 = True Then r1 = 1
                If g1 > 1 = True Then g1 = 1
                If b1 > 1 = True Then b1 = 1

                ' The text fill is opaque for units that can still act and alpha 128 otherwise.
                ' The dark second colour is the same in both cases.
                If lateCheck = True Then
                    DrawMod.DrawTextVic3(g2, tempstring, game.VicFont6, tx + tx2, ty + 9, Color.FromArgb(255, CInt(r1 * 255), CInt(g1 * 255), CInt(b1 * 255)), Color.FromArgb(196, 0, 0, 0))
                Else

                    DrawMod.DrawTextVic3(g2, tempstring, game.VicFont6, tx + tx2, ty + 9, Color.FromArgb(128, CInt(r1 * 255), CInt(g1 * 255), CInt(b1 * 255)), Color.FromArgb(196, 0, 0, 0))
                End If

            End If
        End If

        ' a is the shared alpha for the white marker frames below.
        a = 172

        ' With rule variable 976 = 1, units sharing the selected non-HQ unit's HQ are framed, as
        ' is that HQ itself; two units that both have HQ -1 also count as sharing. Otherwise,
        ' units of the same historical as the selected unit are framed, but only when that
        ' historical has more than one subunit.
        If game.EditObj.ShowSameHistorical = True Then
            If game.Data.UnitObj(nr).Historical > -1 And game.EditObj.UnitSelected > -1 Then
                If game.Data.RuleVar(976) = 1 Then
                    If Not game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ Then
                        If game.Data.UnitObj(nr).HQ = game.Data.UnitObj(game.EditObj.UnitSelected).HQ Or game.Data.UnitObj(game.EditObj.UnitSelected).HQ = nr Then
                            Call DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 16, 16, 255, 255, 255, a, 2)
                        End If
                    End If
                Else
                    If game.Data.UnitObj(game.EditObj.UnitSelected).Historical > -1 AndAlso game.Data.UnitObj(nr).Historical = game.Data.UnitObj(game.EditObj.UnitSelected).Historical Then
                        If game.HandyFunctionsObj.GetHistoricalsSubUnitCount(game.Data.UnitObj(game.EditObj.UnitSelected).Historical) > 1 Then
                            Call DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 16, 16, 255, 255, 255, a, 2)
                        End If
                    End If
                End If
            End If
        End If

        ' When the selected unit is an HQ, every unit directly attached to it gets a white frame.
        ' This overwrites r1, g1 and b1, which are not read again.
        If game.EditObj.ShowUnderHQ = True Then
            'check if unit under scroll
            If game.EditObj.UnitSelected > -1 AndAlso game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ Then
                If game.Data.UnitObj(nr).HQ = game.EditObj.UnitSelected Then
                    r1 = 255
                    g1 = 255
                    b1 = 255
                    Call DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 16, 16, r1, g1, b1, a, 2)
                End If
            End If
        End If

        ' On its own regime's turn, a unit outside its correct front zone gets a thin red frame.
        ' The check uses RealX and RealY rather than X and Y.
        If OverruleHis = -1 AndAlso game.Data.RuleVar(983) > 0 Then
            If game.Data.Turn = game.Data.UnitObj(nr).Regime Then
                If Not game.HandyFunctionsObj.CheckIfInCorrectFrontzone(nr, game.Data.UnitObj(nr).RealX(game), game.Data.UnitObj(nr).RealY(game)) Then
                    Call DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 16, 16, 255, 0, 0, 172, 1)
                End If
            End If
        End If

        ' Only the Graphics created from tmpbmp2b is disposed here; a caller-supplied toG stays
        ' open for the caller to manage.
        If IsNothing(toG) Then
            g2.Dispose()
            Return tmpbmp2b
        Else
            Return tmpbmp
        End If

    End Function


End Class
