' Builds the picture of one unit counter by painting layers in a fixed order onto a single
' Graphics target. The layers are the background counter tinted by people or regime colour, the
' colour stripe of the unit's HQ, the stacked cards and the national icon, a symbol sprite picked
' by tallying the unit's subformations, the historical name or number, the strength figure, and
' finally status marks such as stockpile and supply indicators, selection frames and strength
' bars. The caller either passes a Graphics and gets drawing at tx, ty, or passes none and
' receives the shared tmpbmp2, which is cleared and redrawn on every call. A second mode, chosen
' by OverruleHis, draws a historical unit with a caller-chosen regime and power instead of a live
' unit. Throughout, the method reads game.Data and game.EditObj, builds regime TempCounter images
' on first use, and changes EditObj.HideUnit for the call, putting it back before returning.
Imports System.Drawing.Drawing2D

Partial Public Class CustomBitmapClass
    Public Function DrawUnit(ByVal nr As Integer,
                             Optional ByVal forcehighlight As Boolean = False,
                             Optional toG As Graphics = Nothing,
                             Optional ByVal tx As Integer = 0,
                             Optional ByVal ty As Integer = 0,
                             Optional ByVal ShowAttacker As Boolean = False,
                             Optional ByVal OverruleHis As Integer = -1,
                             Optional ByVal OverrulePower As Integer = -1,
                             Optional ByVal OverruleRegime As Integer = -1,
                             Optional ByVal FullRecon As Boolean = False,
                             Optional ByVal ForceHideUnitMode As Integer = -1) As Bitmap
        ' When rule variable 492 is positive and Product is at least 6, the whole job is handed to
        ' DrawUnit_DC4 and none of the code below runs. That return happens before HideUnit is
        ' saved or changed, so the editor state is untouched on that path. Note the argument order
        ' differs from this method's own list: FullRecon is passed before the three Overrule
        ' values.
        If game.Data.RuleVar(492) > 0 And game.Data.Product >= 6 Then
            Return DrawUnit_DC4(nr, 0, forcehighlight, toG, tx, ty, ShowAttacker, FullRecon, OverruleHis, OverrulePower, OverruleRegime, -1, False)
        End If
        Dim TopLine As Integer
        Dim col As Integer
        Dim isHere As Boolean
        Dim CanAttackAtAll As Boolean
        Dim attacking As Boolean
        Dim Help As Integer
        Dim power As Integer
        Dim peopleNr As Integer
        Dim sfNr As Integer
        Dim sfType As Integer
        Dim qty As Integer
        Dim symbolGroup As Integer
        Dim weight As Integer
        Dim bestGroup As Integer
        Dim maxWeight As Integer
        Dim extraNr As Integer
        Dim m As Integer
        Dim h As Integer
        Dim hx As Integer
        Dim cardCount As Integer
        Dim HisNr As Integer
        Dim GraphicNr As Integer
        Dim SpriteNr As Integer
        Dim SpriteNr2 As Integer
        Dim spriteId As Integer
        Dim IsSubUnit As Boolean
        Dim VertOfs As Integer
        Dim HorOfs As Integer
        Dim RedOfs As Integer
        Dim GreenOfs As Integer
        Dim BlueOfs As Integer
        Dim HisHQ As Integer
        Dim str1 As String
        Dim str2 As String
        Dim size1 As SizeF
        Dim SizeB As SizeF
        Dim HisWidth As Integer
        Dim HisWidth2 As Integer
        Dim numWidth As Integer
        Dim textOfs As Integer
        Dim transfer As Boolean
        Dim alpha As Integer
        Dim varText As String
        Dim redfactor As Single
        Dim greenfactor As Single
        Dim bluefactor As Single
        Dim redfactor2 As Single
        Dim greenfactor2 As Single
        Dim bluefactor2 As Single
        Dim stockNow As Integer
        Dim stockMax As Integer
        Dim SupplyCheck As Integer
        Dim ThirdUnitAlpha As Integer
        Dim oldmode As SmoothingMode
        Dim Rect1 As Rectangle
        Dim Rect2 As Rectangle
        Dim curPower As Integer
        Dim breakPercent As Integer
        Dim breakRule As Integer
        Dim startPower As Integer
        Dim powerPercent As Integer
        Dim barOfs As Integer
        Dim avgRdn As Integer
        Dim blubbertje As Integer
        Dim resultBitmap As Bitmap
        Dim listG(0) As Integer
        ' HideUnit lives in the shared EditObj and is changed just below by ForceHideUnitMode and
        ' by the rule 344 check, so the old value is saved here and written back at the end of the
        ' method.
        Dim oldHide As Integer = game.EditObj.HideUnit
        If ForceHideUnitMode > -1 Then game.EditObj.HideUnit = ForceHideUnitMode
        ' listG is reused as a scratch tally, first indexed by symbol group and later by
        ' subformation type, so it needs at least SFTypeCounter+1 slots. It never has fewer than
        ' 101 slots (indexes 0 to 100), even when there are few subformation types; with
        ' SFTypeCounter 250 it gets 251 slots (0 to 250).
        If game.Data.SFTypeCounter < 101 Then
            ReDim listG(100)
        Else
            ReDim listG(game.Data.SFTypeCounter - 0)
        End If
        ' With rule 344 at zero, a HideUnit value of 2 is lowered to 1 for this call only, so
        ' every later test for HideUnit = 2 (historical icons and name text) is skipped.
        If game.Data.RuleVar(344) = 0 Then 'silhouette
            If game.EditObj.HideUnit = 2 Then game.EditObj.HideUnit = 1
        End If
        ' g2 is the target for every later draw call in this method. A caller-supplied Graphics is
        ' used as is, with tx and ty as the counter's top-left corner; otherwise tmpbmp2 is wiped
        ' to fully transparent first, so nothing from the previous counter shows through.
        If Not IsNothing(toG) Then
            g2 = toG
        Else
            g2 = Graphics.FromImage(tmpbmp2)
            g2.Clear(Color.FromArgb(0, 0, 0, 0))
        End If


        ' Without fog of war the viewer may see everything, so full recon is forced; this feeds
        ' both the recon level set below and the GetPower call later on.
        If game.Data.FOWOn = False Then FullRecon = True

        Dim HexItem As Coordinate
        HexItem = New Coordinate

        ' OverruleHis = -1 is the normal case: unit nr is drawn from its own data. Any other value
        ' switches to drawing a historical unit, in which case nr may be -1, which is why several
        ' text branches further down test nr > -1 before touching UnitObj(nr).
        If OverruleHis = -1 Then
            ' HexItem.x acts as the recon level that gates what is drawn: 3 (full) for the
            ' viewer's own units, during setup rounds (Round below 1) or with fog of war off;
            ' otherwise it comes from GetReconMinusHide for the current turn. Values above 1
            ' reveal the symbol and name, 2 passes HexItem.y to GetPower, and 3 or more allows
            ' strength bars.
            If game.Data.UnitObj(nr).Regime = game.Data.Turn Or game.Data.Round < 1 Or game.Data.FOWOn = False Then
                HexItem.x = 3
            Else
                HexItem = game.HandyFunctionsObj.GetReconMinusHide(nr, game.Data.Turn, False)
            End If
            ' FullRecon overrides whatever GetReconMinusHide returned, setting the level to 3 and
            ' clearing y so GetPower later gets no partial-recon value.
            If FullRecon = True Then
                HexItem.x = 3
                HexItem.y = 0
            End If
            ' HisHQ names the unit whose colours paint the left stripe: an HQ uses its own
            ' colours, any other unit uses its HQ's; -1 (no HQ) skips the stripe.
            If game.Data.UnitObj(nr).IsHQ = True Then
                HisHQ = nr
            Else
                HisHQ = game.Data.UnitObj(nr).HQ
            End If
            ' isHere controls whether the symbol and text are drawn at full strength. For the
            ' viewer's own units in a played round it is whatever CanUnitMove2 reports, and
            ' off-map units (X = -1) count as not here; units of other regimes and setup-round
            ' units always count as here.
            If game.Data.UnitObj(nr).Regime = game.Data.Turn And game.Data.Round > 0 Then
                If game.Data.UnitObj(nr).X > -1 Then
                    isHere = game.HandyFunctionsObj.CanUnitMove2(nr)
                Else
                    isHere = False
                End If
            Else
                isHere = True
            End If
            CanAttackAtAll = False
            ' TempUnitList is created on demand so the CheckIfPresent calls below never run on
            ' Nothing.
            If IsNothing(game.EditObj.TempUnitList) Then game.EditObj.TempUnitList = New UnitList
            ' While an order of type 2, 11, 12, 13, 14 or 15 is being built, any unit already in
            ' TempUnitList is flagged as attacking and loses the highlight; the white-and-black
            ' double frame is drawn for it later, but only when ShowAttacker is True.
            If game.EditObj.OrderType = 2 AndAlso game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                CanAttackAtAll = False : attacking = True
            End If
            If game.EditObj.OrderType = 12 AndAlso game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                CanAttackAtAll = False : attacking = True
            End If
            If game.EditObj.OrderType = 11 AndAlso game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                CanAttackAtAll = False : attacking = True
            End If
            If game.EditObj.OrderType = 13 AndAlso game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                CanAttackAtAll = False : attacking = True
            End If
            If game.EditObj.OrderType = 14 AndAlso game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                CanAttackAtAll = False : attacking = True
            End If
            If game.EditObj.OrderType = 15 AndAlso game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                CanAttackAtAll = False : attacking = True
            End If
            ' Order types 9 and 19 highlight both the ordering unit and its target; types 3 and
            ' 33, further down, highlight only the ordering unit. A highlight is never taken back
            ' once set, so the checks after this are just more ways to switch it on.
            If game.EditObj.OrderType = 9 Then
                If game.EditObj.OrderUnit = nr Then CanAttackAtAll = True
                If game.EditObj.OrderTarget = nr Then CanAttackAtAll = True
            End If
            If game.EditObj.OrderType = 3 AndAlso game.EditObj.OrderUnit = nr Then CanAttackAtAll = True
            If game.EditObj.OrderType = 19 Then
                If game.EditObj.OrderUnit = nr Then CanAttackAtAll = True
                If game.EditObj.OrderTarget = nr Then CanAttackAtAll = True
            End If
            If game.EditObj.OrderType = 33 AndAlso game.EditObj.OrderUnit = nr Then CanAttackAtAll = True
            ' forcehighlight, an active supply layer whose HQ is this unit's HQ, and a unit's
            ' TempUnitSelectable flag each turn on the brighter counter background.
            If forcehighlight = True Then CanAttackAtAll = True

            If game.EditObj.LayerSupplyOn = True Then
                If game.EditObj.LayerSupplyHQ = game.Data.UnitObj(nr).HQ Then
                    CanAttackAtAll = True
                End If
            End If

            If game.Data.UnitObj(nr).TempUnitSelectable = True Then
                CanAttackAtAll = True
            End If

            ' A regime of -1 is mapped to regime 0 so RegimeObj can be indexed safely for colour
            ' lookups; the -1 case is still spotted later through UnitObj(nr).Regime itself.
            col = game.Data.UnitObj(nr).Regime
            If col = -1 Then col = 0
            peopleNr = CInt(game.HandyFunctionsObj.GetUnitPeople(nr))

            TopLine = col

            ' TopLine picks the regime whose counter image, icon and text colours are used:
            ' normally the unit's own regime, but a people with a RegCol of 0 or more borrows that
            ' regime's look.
            If game.Data.PeopleObj(peopleNr).RegCol > -1 Then TopLine = game.Data.PeopleObj(peopleNr).RegCol
            ' TempCounter is built on first use through DoTempCounter, so the background draws
            ' further down can rely on it being present for TopLine and for any OverruleRegime.
            If IsNothing(game.Data.RegimeObj(TopLine).TempCounter) Then game.Data.RegimeObj(TopLine).DoTempCounter()


            If OverruleRegime > -1 Then
                If IsNothing(game.Data.RegimeObj(OverruleRegime).TempCounter) Then game.Data.RegimeObj(OverruleRegime).DoTempCounter()
            End If
            ' An unowned unit (regime -1) gets the plain default counter with no tint, highlight
            ' or frames.
            If game.Data.UnitObj(nr).Regime = -1 Then
                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty)
            Else
                'Temporary for HISTORICAL GAMES:
                If game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1 Then
                    ' Only for a historical unit under rule 344 = 1 are RedOfs, GreenOfs and
                    ' BlueOfs set from its HistoricalUnitObj; in every other case they stay 0,
                    ' which decides below whether the prebuilt regime counter can be used
                    ' unchanged.
                    RedOfs = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Red
                    GreenOfs = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Green
                    BlueOfs = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Blue
                End If
                If game.Data.PeopleObj(peopleNr).Red > -1 Then
                    ' A people with its own colour (Red of 0 or more) tints the default counter.
                    ' Each channel is divided by 256 and clamped to 0..1, then passed to
                    ' DrawMod.Draw minus 1: for example Red 200 with RedOfs 0 gives 0.78125,
                    ' passed as -0.21875, while Red 300 clamps to 1 and is passed as 0.
                    If (CanAttackAtAll = False) Then
                        'make less bright
                        redfactor = (game.Data.PeopleObj(peopleNr).Red + RedOfs) / 256
                        greenfactor = (game.Data.PeopleObj(peopleNr).Green + GreenOfs) / 256
                        bluefactor = (game.Data.PeopleObj(peopleNr).Blue + BlueOfs) / 256
                        If redfactor > 1 Then redfactor = 1
                        If greenfactor > 1 Then greenfactor = 1
                        If bluefactor > 1 Then bluefactor = 1
                        If redfactor < 0 Then redfactor = 0
                        If greenfactor < 0 Then greenfactor = 0
                        If bluefactor < 0 Then bluefactor = 0
                        ' The two 37 and 35 pixel rectangles that follow give a white outer and
                        ' black inner frame around a unit that is part of the order being built.
                        DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty, -1 + redfactor, -1 + greenfactor, -1 + bluefactor, 1)

                        If attacking = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx, ty, 37, 37, 255, 255, 255, 255, 1)
                        If attacking = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 35, 35, 0, 0, 0, 255, 1)
                    Else
                        ' The highlighted variant adds 0.4 before dividing by 256, raising each
                        ' factor by only about 0.0016, so the lit and normal tints look almost the
                        ' same; the clamp keeps the result within 0..1.
                        redfactor = (0.4 + game.Data.PeopleObj(peopleNr).Red + RedOfs) / 256
                        greenfactor = (0.4 + game.Data.PeopleObj(peopleNr).Green + GreenOfs) / 256
                        bluefactor = (0.4 + game.Data.PeopleObj(peopleNr).Blue + BlueOfs) / 256
                        If redfactor > 1 Then redfactor = 1
                        If greenfactor > 1 Then greenfactor = 1
                        If bluefactor > 1 Then bluefactor = 1
                        If redfactor < 0 Then redfactor = 0
                        If greenfactor < 0 Then greenfactor = 0
                        If bluefactor < 0 Then bluefactor = 0
                        DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty, -1 + redfactor, -1 + greenfactor, -1 + bluefactor, 1)
                        If attacking = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx, ty, 37, 37, 255, 255, 255, 255, 1)
                        If attacking = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 35, 35, 0, 0, 0, 255, 1)
                    End If
                Else
                    ' Without a people colour, a historical colour offset still forces a tinted
                    ' default counter based on the regime's own Red, Green and Blue plus the
                    ' offset, using the same divide-by-256 and clamp as above.
                    If (RedOfs <> 0) Or (GreenOfs <> 0) Or (BlueOfs <> 0) Then
                        If (CanAttackAtAll = False) Then
                            'make less bright
                            redfactor = (game.Data.RegimeObj(col).Red + RedOfs) / 256
                            greenfactor = (game.Data.RegimeObj(col).Green + GreenOfs) / 256
                            bluefactor = (game.Data.RegimeObj(col).Blue + BlueOfs) / 256
                            If redfactor > 1 Then redfactor = 1
                            If greenfactor > 1 Then greenfactor = 1
                            If bluefactor > 1 Then bluefactor = 1
                            If redfactor < 0 Then redfactor = 0
                            If greenfactor < 0 Then greenfactor = 0
                            If bluefactor < 0 Then bluefactor = 0
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty, -1 + redfactor, -1 + greenfactor, -1 + bluefactor, 1)

                            If attacking = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx, ty, 37, 37, 255, 255, 255, 255, 1)
                            If attacking = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 35, 35, 0, 0, 0, 255, 1)
                        Else
                            redfactor = (0.4 + game.Data.RegimeObj(col).Red + RedOfs) / 256
                            greenfactor = (0.4 + game.Data.RegimeObj(col).Green + GreenOfs) / 256
                            bluefactor = (0.4 + game.Data.RegimeObj(col).Blue + BlueOfs) / 256
                            If redfactor > 1 Then redfactor = 1
                            If greenfactor > 1 Then greenfactor = 1
                            If bluefactor > 1 Then bluefactor = 1
                            If redfactor < 0 Then redfactor = 0
                            If greenfactor < 0 Then greenfactor = 0
                            If bluefactor < 0 Then bluefactor = 0
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty, -1 + redfactor, -1 + greenfactor, -1 + bluefactor, 1)
                            If attacking = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx, ty, 37, 37, 255, 255, 255, 255, 1)
                            If attacking = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 35, 35, 0, 0, 0, 255, 1)
                        End If
                    Else
                        If (CanAttackAtAll = False) Then
                            ' With no colour offsets at all, the prebuilt regime counter for
                            ' TopLine is copied directly: TempCounter normally, TempCounterHigh
                            ' when highlighted.
                            DrawMod.DrawSimple(g2, game.Data.RegimeObj(TopLine).TempCounter, tx, ty)
                            If attacking = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx, ty, 37, 37, 255, 255, 255, 255, 1)
                            If attacking = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 35, 35, 0, 0, 0, 255, 1)
                        Else
                            DrawMod.DrawSimple(g2, game.Data.RegimeObj(TopLine).TempCounterHigh, tx, ty)
                            If attacking = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx, ty, 37, 37, 255, 255, 255, 255, 1)
                            If attacking = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 35, 35, 0, 0, 0, 255, 1)
                        End If
                    End If
                End If

                ' A unit flagged tempCanAttack that is not itself in the order gets a yellow outer
                ' frame (255, 255, 0) around a black inner one, but only when ShowAttacker is
                ' True.
                If game.Data.UnitObj(nr).tempCanAttack = True And attacking = False And ShowAttacker = True Then
                    DrawMod.DrawRectangle(g2, tx, ty, 37, 37, 255, 255, 0, 255, 1)
                    DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 35, 35, 0, 0, 0, 255, 1)
                End If
            End If
        Else
            ' In history mode a background is drawn only when both OverruleHis and OverruleRegime
            ' are given. Under rule 455 a historical unit with a TempRegime of 0 or more is drawn
            ' in that regime instead, and its TempCounter is built first if it is missing.
            If OverruleHis > -1 And OverruleRegime > -1 Then
                If OverruleHis > -1 Then
                    If game.Data.RuleVar(455) > 0 Then
                        If game.Data.HistoricalUnitObj(OverruleHis).TempRegime > -1 Then
                            OverruleRegime = game.Data.HistoricalUnitObj(OverruleHis).TempRegime
                        End If
                    End If
                End If

                If OverruleRegime > -1 Then
                    If IsNothing(game.Data.RegimeObj(OverruleRegime).TempCounter) Then game.Data.RegimeObj(OverruleRegime).DoTempCounter()
                End If
                DrawMod.DrawSimple(g2, game.Data.RegimeObj(OverruleRegime).TempCounter, tx, ty)
            End If

        End If


        ' The symbol block runs only for real units; history mode goes to the history branch
        ' further down.
        If OverruleHis = -1 Then
            HorOfs = 0
            If game.Data.UnitObj(nr).HQ = -1 And game.Data.UnitObj(nr).IsHQ = False Then
                HorOfs = 0
            End If
            ' The HQ colour stripe is painted before the symbol so the symbol sits on top. Its
            ' second colour is each channel minus 66, clamped at 0: an HQ colour of (100, 50, 200)
            ' fades to (34, 0, 134).
            If HexItem.x > 1 AndAlso HisHQ > -1 Then
                'draw underground first
                redfactor = game.Data.UnitObj(HisHQ).Red
                greenfactor = game.Data.UnitObj(HisHQ).Green
                bluefactor = game.Data.UnitObj(HisHQ).Blue
                redfactor2 = redfactor - 66
                greenfactor2 = greenfactor - 66
                bluefactor2 = bluefactor - 66
                If redfactor2 < 0 Then redfactor2 = 0
                If greenfactor2 < 0 Then greenfactor2 = 0
                If bluefactor2 < 0 Then bluefactor2 = 0

                ' Minimalist counters get a flat 35x35 block at alpha 100 when it is setup round 0
                ' or the HQ's regime is the one to move, otherwise a faint alpha 20 block.
                If game.EditObj.PrefMinimalistCounter Then
                    If game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(HisHQ).Regime Then
                        DrawMod.DrawBlock(g2, tx + 1, ty + 1, 35, 35, redfactor, greenfactor, bluefactor, 100)
                    Else
                        DrawMod.DrawBlock(g2, tx + 1, ty + 1, 35, 35, redfactor, greenfactor, bluefactor, 20)
                    End If
                Else
                    ' Standard counters draw a narrow gradient strip: 8x35 at alpha 170 under rule
                    ' 847, otherwise 7x33 at alpha 255 for the moving regime (or in round 0) and
                    ' alpha 128 for everyone else.
                    If game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(HisHQ).Regime Then
                        If game.Data.RuleVar(847) = 1 Then
                            DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 8, 35, Color.FromArgb(170, redfactor, greenfactor, bluefactor), Color.FromArgb(170, redfactor2, greenfactor2, bluefactor2))
                        Else
                            DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 7, 33, Color.FromArgb(255, redfactor, greenfactor, bluefactor), Color.FromArgb(255, redfactor2, greenfactor2, bluefactor2))
                        End If
                    Else
                        If game.Data.RuleVar(847) = 1 Then
                            DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 8, 35, Color.FromArgb(170, redfactor, greenfactor, bluefactor), Color.FromArgb(170, redfactor2, greenfactor2, bluefactor2))
                        Else
                            DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 7, 33, Color.FromArgb(128, redfactor, greenfactor, bluefactor), Color.FromArgb(128, redfactor2, greenfactor2, bluefactor2))
                        End If
                    End If
                End If

            End If
            ' Cards, the historical value and the national icon are left off minimalist counters.
            If game.EditObj.PrefMinimalistCounter = False Then
                alpha = 5
                If game.Data.RuleVar(909) > 0 Then alpha = 1
                ' For an HQ tied to a historical unit and allied with the side to move,
                ' HandCardCounter+1 mini cards are stacked 2 pixels apart from ty+15. The cap is
                ' 5, or 1 when rule 909 is active: a HandCardCounter of 6 means 7 cards, capped to
                ' 5 at offsets 15, 17, 19, 21 and 23.
                If game.Data.UnitObj(nr).IsHQ = True AndAlso game.Data.UnitObj(nr).Historical > -1 Then
                    If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.UnitObj(nr).Regime, False) = True Then
                        cardCount = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).HandCardCounter + 1
                        If cardCount > 0 Then
                            For hx = 1 To Math.Min(cardCount, alpha)
                                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.MINICARD, 0), tx, ty + 13 + (2 * hx))
                            Next
                        End If
                    End If
                End If
                ' Each historical variable whose type equals rule 909's value is printed
                ' vertically at the left edge, centred around ty+32 by taking half its measured
                ' width. HisVarCount is used as the last valid index, so the loop includes it.
                If game.Data.UnitObj(nr).IsHQ = True And game.Data.RuleVar(909) > 0 AndAlso game.Data.UnitObj(nr).Historical > -1 Then
                    If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.UnitObj(nr).Regime, False) = True Then
                        HisNr = game.Data.UnitObj(nr).Historical
                        For h = 0 To game.Data.HistoricalUnitObj(HisNr).HisVarCount
                            If game.Data.HistoricalUnitObj(HisNr).HisVarType(h) = game.Data.RuleVar(909) Then
                                varText = Trim(Str(game.Data.HistoricalUnitObj(HisNr).HisVarValue(h)))
                                size1 = g2.MeasureString(varText, stdFont2)
                                DrawMod.DrawTextVertEasier(g2, varText, stdFont2, tx - 3, ty + 32 - (size1.Width / 2))
                            End If
                        Next
                    End If
                End If

                ' A national icon exactly 8 pixels wide under rule 847 is moved one pixel in each
                ' direction so it lines up with the 8-pixel stripe drawn above.
                If BitmapStore.GetWidth(game.Data.RegimeObj(TopLine).NationalIconSprite, 0) = 8 And game.Data.RuleVar(847) = 1 Then
                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(TopLine).NationalIconSprite, 0), tx + 1, ty + 1)
                Else
                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(TopLine).NationalIconSprite, 0), tx, ty)
                End If
            End If
            ' SpriteNr and maxWeight are reset so the tally below starts from nothing; -1 means no
            ' symbol has been chosen yet.
            SpriteNr = -1
            maxWeight = -1
            ' The symbol is revealed only above recon level 1; below that the counter shows just
            ' its background and a question mark for strength.
            If HexItem.x > 1 Then
                If game.Data.UnitObj(nr).IsHQ = False Then
                    ' The first pass adds weight times quantity into listG for each symbol group
                    ' and keeps the heaviest group in GraphicNr. For example, 10 of a type with
                    ' weight 3 in group 2 (30) and 5 of a type with weight 8 in group 4 (40) pick
                    ' group 4. Because the test is strictly greater, the earliest group to reach
                    ' the top total wins a tie. SFCount is treated as the last index.
                    For m = 0 To game.Data.UnitObj(nr).SFCount
                        sfNr = game.Data.UnitObj(nr).SFList(m)
                        sfType = game.Data.SFObj(sfNr).Type
                        qty = game.Data.SFObj(sfNr).Qty
                        ' For an on-map unit standing on a hex whose landscape IsSea (looked up on
                        ' the selected map), subformations whose type has a Theater other than 1
                        ' are left out of the group tally; the second pass below does not apply
                        ' this filter.
                        If game.Data.UnitObj(nr).X > -1 AndAlso sfType > -1 AndAlso (game.Data.SFTypeObj(sfType).Theater <> 1 And game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.UnitObj(nr).X, game.Data.UnitObj(nr).Y).LandscapeType).IsSea = True) Then
                            'ok under sea surface: sf on land
                            sfType = -1
                        End If
                        If sfType > -1 Then
                            symbolGroup = game.Data.SFTypeObj(sfType).SymbolGroup
                            weight = game.Data.SFTypeObj(sfType).SymbolWeight
                            If symbolGroup > -1 Then
                                listG(symbolGroup) = listG(symbolGroup) + weight * qty
                                If listG(symbolGroup) > maxWeight Then maxWeight = listG(symbolGroup) : GraphicNr = symbolGroup
                            End If
                        End If
                    Next
                    If GraphicNr > -1 Or game.Data.UnitObj(nr).Historical > -1 And game.EditObj.HideUnit = 2 Then
                        ' The winning group is kept in bestGroup and listG is cleared up to index
                        ' SFTypeCounter so it can be reused, this time indexed by subformation
                        ' type.
                        bestGroup = GraphicNr : GraphicNr = -1 : maxWeight = 0
                        For m = 0 To game.Data.SFTypeCounter
                            listG(m) = 0
                        Next
                        ' The second pass keeps only subformations of the winning group and picks
                        ' the single type with the largest weight times quantity; that type's
                        ' SymbolSpriteID becomes the symbol.
                        For m = 0 To game.Data.UnitObj(nr).SFCount
                            sfNr = game.Data.UnitObj(nr).SFList(m)
                            sfType = game.Data.SFObj(sfNr).Type
                            qty = game.Data.SFObj(sfNr).Qty
                            symbolGroup = game.Data.SFTypeObj(sfType).SymbolGroup
                            weight = game.Data.SFTypeObj(sfType).SymbolWeight
                            If symbolGroup = bestGroup Then
                                listG(sfType) = listG(sfType) + weight * qty
                                If listG(sfType) > maxWeight Then maxWeight = listG(sfType) : GraphicNr = sfType
                            End If
                        Next
                        If GraphicNr > -1 Or game.Data.UnitObj(nr).Historical > -1 And game.EditObj.HideUnit = 2 Or game.Data.RuleVar(344) = 0 Then
                            ' spriteId stays -1 when no type was chosen, which only draws
                            ' something if the historical-icon branch below supplies a sprite.
                            spriteId = -1
                            If GraphicNr > -1 Then
                                spriteId = game.Data.SFTypeObj(GraphicNr).SymbolSpriteID
                            End If
                            SpriteNr2 = -1
                            ' A regime ExtraGraphicUse code of 0 or more takes precedence over the
                            ' people's code; the people's code is checked only when the regime's
                            ' is -1. The loop does not stop at a match, so if several extra
                            ' entries carry the code, the last one wins.
                            If col > -1 And GraphicNr > -1 Then
                                If game.Data.RegimeObj(col).ExtraGraphicUse > -1 Then
                                    For extraNr = 0 To game.Data.SFTypeObj(GraphicNr).ExtraCounter
                                        If game.Data.SFTypeObj(GraphicNr).ExtraCode(extraNr) = game.Data.RegimeObj(col).ExtraGraphicUse Then
                                            spriteId = game.Data.SFTypeObj(GraphicNr).ExtraSymbolSpriteID(extraNr)
                                        End If
                                    Next
                                Else
                                    If game.Data.PeopleObj(peopleNr).ExtraGraphicUse > -1 Then
                                        For extraNr = 0 To game.Data.SFTypeObj(GraphicNr).ExtraCounter
                                            If game.Data.SFTypeObj(GraphicNr).ExtraCode(extraNr) = game.Data.PeopleObj(peopleNr).ExtraGraphicUse Then
                                                spriteId = game.Data.SFTypeObj(GraphicNr).ExtraSymbolSpriteID(extraNr)
                                            End If
                                        Next
                                    End If
                                End If
                            End If


                            ' In HideUnit mode 2 a historical unit shows its own small picture
                            ' (SmallGfx through SmallPicNr). If there is none, it falls back to
                            ' the NATO sheet entry for its Counter, and only when that Counter is
                            ' positive and within NATO's bounds.
                            If game.EditObj.HideUnit = 2 AndAlso game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1 Then
                                'use small icon from designation spritesheet or OOB spritesheet or NATO spritesheet
                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx > -1 Then
                                    spriteId = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx)
                                Else
                                    spriteId = -1
                                End If
                                If spriteId = -1 Then
                                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter > 0 Then
                                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter <= game.NATO.GetUpperBound(0) Then
                                            spriteId = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter)
                                        End If
                                    End If
                                End If

                                ' A historical icon sits 8 pixels lower and is marked as a
                                ' sub-unit, which later forces white factors so it is drawn in its
                                ' own colours. For a sub-part, SpriteNr2 gets a designation
                                ' overlay, preferring DesignationSmall and falling back to the
                                ' NATO entry for Designation.
                                If spriteId > -1 Then
                                    VertOfs = 8
                                    IsSubUnit = True
                                    If game.Data.UnitObj(nr).HistoricalSubPart > -1 Then
                                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).DesignationSmall(game.Data.UnitObj(nr).HistoricalSubPart) > 0 Then
                                            SpriteNr2 = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).DesignationSmall(game.Data.UnitObj(nr).HistoricalSubPart))
                                        Else
                                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Designation(game.Data.UnitObj(nr).HistoricalSubPart) > 0 Then
                                                SpriteNr2 = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Designation(game.Data.UnitObj(nr).HistoricalSubPart))
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                            ' col is read again from the unit's regime here, because it may have
                            ' been changed to 0 for an unowned unit at the top of the method.
                            SpriteNr = spriteId
                            col = game.Data.UnitObj(nr).Regime
                            ' Minimalist counters on Product below 6 move the symbol 3 pixels
                            ' left.
                            If game.EditObj.PrefMinimalistCounter = True AndAlso game.Data.Product < 6 Then HorOfs = HorOfs - 3
                            If col > -1 And GraphicNr > -1 Then
                                ' A type with SymbolOverrule, or a historical sub-unit icon, gets
                                ' factors of 1 and is drawn untinted; otherwise the symbol takes
                                ' TopLine's second colour divided by 255 (note the HQ path below
                                ' divides by 256).
                                If game.Data.SFTypeObj(GraphicNr).SymbolOverrule = True Then
                                    redfactor = 1 : greenfactor = 1 : bluefactor = 1
                                Else
                                    redfactor = game.Data.RegimeObj(TopLine).Red2 / 255
                                    greenfactor = game.Data.RegimeObj(TopLine).Green2 / 255
                                    bluefactor = game.Data.RegimeObj(TopLine).Blue2 / 255
                                End If
                                If IsSubUnit = True Then
                                    redfactor = 1 : greenfactor = 1 : bluefactor = 1
                                End If
                                ' A regime with Mirror set has its symbol flipped horizontally,
                                ' except for historical icons in HideUnit mode 2. Matrix calls
                                ' prepend by default, so the translation runs first and then the
                                ' scale, mapping x to 45-x on tmpbmp2, or to 2*tx+45-x on a
                                ' caller's Graphics, which flips the picture about tx+22.5.
                                If game.Data.RegimeObj(col).Mirror And Not (game.EditObj.HideUnit = 2 And game.Data.UnitObj(nr).Historical > -1) Then
                                    If IsNothing(toG) Then
                                        Dim myMatrix As Matrix = New Matrix()
                                        myMatrix.Scale(-1, 1)
                                        myMatrix.Translate(-45, 0)
                                        g2.Transform = myMatrix
                                    Else
                                        Dim myMatrix As Matrix = New Matrix()
                                        myMatrix.Scale(-1, 1)
                                        myMatrix.Translate(-(2 * tx + 45), 0)
                                        g2.Transform = myMatrix
                                    End If
                                    ' When mirrored, minimalist counters on Product below 6 set
                                    ' the offset to +3 rather than -3, and Product 7 adds a
                                    ' further 6 pixels.
                                    If game.EditObj.PrefMinimalistCounter = True AndAlso game.Data.Product < 6 Then HorOfs = 3
                                    If game.Data.Product = 7 Then HorOfs = HorOfs + 6
                                End If
                                If game.Data.RuleVar(847) = 1 And game.EditObj.HideUnit = 2 And game.Data.UnitObj(nr).Historical > -1 Then VertOfs = VertOfs - 8
                                ' A unit that cannot move (isHere False) is drawn faint unless the
                                ' counter is minimalist. A unit of the side to move that has
                                ' already moved or attacked has its factors divided by 1.2, so a
                                ' factor of 1 becomes about 0.83.
                                If isHere = True OrElse game.EditObj.PrefMinimalistCounter = True Then
                                    If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                        If SpriteNr > 0 Then
                                            DrawMod.Draw(g2, BitmapStore.GetBitmap(SpriteNr, 0), HorOfs + tx, VertOfs + ty, (-1 + (redfactor / 1.2)), (-1 + (greenfactor / 1.2)), (-1 + (bluefactor / 1.2)), 1)
                                        End If
                                        ' ResetTransform is called right after the main sprite so
                                        ' the designation overlay and every later layer are drawn
                                        ' unmirrored; moving this call would flip the text and
                                        ' bars too.
                                        g2.ResetTransform()
                                        If SpriteNr2 > 0 Then
                                            DrawMod.Draw(g2, BitmapStore.GetBitmap(SpriteNr2, 0), HorOfs + tx, VertOfs + ty, (-1 + (redfactor / 1.2)), (-1 + (greenfactor / 1.2)), (-1 + (bluefactor / 1.2)), 1)
                                        End If
                                    Else
                                        ' When all three factors are exactly 1, DrawSimple is used
                                        ' instead of a tinted Draw; SpriteNr or SpriteNr2 of 0 or
                                        ' below is skipped rather than drawn.
                                        If redfactor = 1 And greenfactor = 1 And bluefactor = 1 Then
                                            If SpriteNr > 0 Then
                                                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(SpriteNr, 0), HorOfs + tx, VertOfs + ty)
                                            End If
                                            g2.ResetTransform() 'reset mirror
                                            If SpriteNr2 > 0 Then
                                                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(SpriteNr2, 0), HorOfs + tx, VertOfs + ty)
                                            End If
                                        Else
                                            If SpriteNr > 0 Then
                                                DrawMod.Draw(g2, BitmapStore.GetBitmap(SpriteNr, 0), HorOfs + tx, VertOfs + ty, (-1 + (redfactor)), (-1 + (greenfactor)), (-1 + (bluefactor)), 1)
                                            End If
                                            g2.ResetTransform() 'reset mirror
                                            If SpriteNr2 > 0 Then
                                                DrawMod.Draw(g2, BitmapStore.GetBitmap(SpriteNr2, 0), HorOfs + tx, VertOfs + ty, (-1 + (redfactor)), (-1 + (greenfactor)), (-1 + (bluefactor)), 1)
                                            End If
                                        End If
                                    End If
                                Else
                                    'buried
                                    If SpriteNr > 0 Then
                                        ' A unit that cannot move gets its symbol drawn at half
                                        ' the factors and with 0.5 as the last argument of
                                        ' DrawMod.Draw.
                                        DrawMod.Draw(g2, BitmapStore.GetBitmap(SpriteNr, 0), HorOfs + tx, VertOfs + ty, (-1 + (redfactor / 2)), (-1 + (greenfactor / 2)), (-1 + (bluefactor / 2)), 0.5)
                                    End If
                                    g2.ResetTransform() 'reset mirror
                                    If SpriteNr2 > 0 Then
                                        DrawMod.Draw(g2, BitmapStore.GetBitmap(SpriteNr2, 0), HorOfs + tx, VertOfs + ty, (-1 + (redfactor / 2)), (-1 + (greenfactor / 2)), (-1 + (bluefactor / 2)), 0.5)
                                    End If
                                End If
                            Else
                                ' Without a regime or chosen type, the symbol is drawn without
                                ' tinting; the 8-pixel lift for rule 847 historical icons still
                                ' applies.
                                If game.Data.RuleVar(847) = 1 And game.EditObj.HideUnit = 2 And game.Data.UnitObj(nr).Historical > -1 Then VertOfs = VertOfs - 8
                                If SpriteNr > 0 Then
                                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(SpriteNr, 0), HorOfs + tx, VertOfs + ty)
                                End If
                                g2.ResetTransform() 'reset mirror
                                If SpriteNr2 > 0 Then
                                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(SpriteNr2, 0), HorOfs + tx, VertOfs + ty)
                                End If
                            End If
                        End If
                    End If
                Else
                    'HQ check
                    If game.EditObj.HideUnit = 2 AndAlso game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1 Then VertOfs = 8
                    ' HQ units keep VertOfs at 0 even in historical mode, overriding the 8 set
                    ' just before.
                    If game.Data.UnitObj(nr).IsHQ = True Then VertOfs = 0
                    GraphicNr = -1
                    col = game.Data.UnitObj(nr).Regime
                    If col > -1 Then
                        ' An HQ uses the regime's HQSpriteNr unless its historical record provides
                        ' SmallGfx, or failing that a positive Counter into NATO.
                        SpriteNr = game.Data.RegimeObj(TopLine).HQSpriteNr
                        If game.Data.UnitObj(nr).Historical > -1 Then
                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx > -1 Then
                                SpriteNr = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx)
                            Else
                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter > 0 Then
                                    SpriteNr = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter)
                                End If
                            End If
                        End If
                        ' HQ tint factors divide by 256, unlike the 255 used for unit symbols;
                        ' HQSpriteOverrule leaves the sprite untinted.
                        If game.Data.RegimeObj(TopLine).HQSpriteOverrule = False Then
                            redfactor = (game.Data.RegimeObj(TopLine).Red2) / 256
                            greenfactor = (game.Data.RegimeObj(TopLine).Green2) / 256
                            bluefactor = (game.Data.RegimeObj(TopLine).Blue2) / 256
                        Else
                            redfactor = 1
                            greenfactor = 1
                            bluefactor = 1
                        End If
                        If game.EditObj.PrefMinimalistCounter = True And OverruleHis = -1 AndAlso game.Data.Product < 6 Then HorOfs = HorOfs - 3
                        ' The HQ sprite follows the same brightness rules as a unit symbol:
                        ' divided by 1.2 after moving or attacking on its own turn, and drawn with
                        ' 0.5 as the last argument when it cannot move (and the counter is not
                        ' minimalist).
                        If isHere = True OrElse game.EditObj.PrefMinimalistCounter = True Then
                            If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) AndAlso game.EditObj.PrefMinimalistCounter = False Then
                                DrawMod.Draw(g2, BitmapStore.GetBitmap(SpriteNr, 0), HorOfs + tx, VertOfs + ty, (-1 + (redfactor / 1.2)), (-1 + (greenfactor / 1.2)), (-1 + (bluefactor / 1.2)), 1)
                            Else
                                DrawMod.Draw(g2, BitmapStore.GetBitmap(SpriteNr, 0), HorOfs + tx, VertOfs + ty, (-1 + (redfactor)), (-1 + (greenfactor)), (-1 + (bluefactor)), 1)
                            End If
                        Else
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(SpriteNr, 0), HorOfs + tx, VertOfs + ty, (-1 + (redfactor)), (-1 + (greenfactor)), (-1 + (bluefactor)), 0.5)
                        End If

                    End If
                End If
            End If
        Else
            'histoy graphic
            If OverruleHis > -1 And OverrulePower <> -9999 And game.Data.RuleVar(344) = 1 And OverruleHis <= game.Data.HistoricalUnitObj.GetUpperBound(0) Then
                ' In history mode, a HistoricalUnitObj Type below 5 is drawn like a regular unit
                ' (SmallGfx, else NATO by Counter); the same Type below 5 test later decides where
                ' the name text goes.
                If game.Data.HistoricalUnitObj(OverruleHis).Type < 5 Then
                    If game.Data.HistoricalUnitObj(OverruleHis).SmallGfx > -1 Then
                        SpriteNr = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(OverruleHis).SmallGfx)
                    Else
                        If game.Data.HistoricalUnitObj(OverruleHis).Counter > -1 Then
                            SpriteNr = game.NATO(game.Data.HistoricalUnitObj(OverruleHis).Counter)
                        End If
                    End If
                    If game.Data.SFTypeObj(GraphicNr).SymbolOverrule = True Then
                        redfactor = 1 : greenfactor = 1 : bluefactor = 1
                    Else
                        redfactor = (game.Data.RegimeObj(OverruleRegime).Red2) / 255
                        greenfactor = (game.Data.RegimeObj(OverruleRegime).Green2) / 255
                        bluefactor = (game.Data.RegimeObj(OverruleRegime).Blue2) / 255
                    End If

                Else


                    ' A history-mode HQ (Type 5 or more) uses its SmallGfx picture or, failing
                    ' that, the HQ sprite of OverruleRegime, tinted by that regime's second colour
                    ' unless HQSpriteOverrule is set.
                    If game.Data.HistoricalUnitObj(OverruleHis).SmallGfx > -1 Then
                        SpriteNr = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(OverruleHis).SmallGfx)
                    Else
                        SpriteNr = game.Data.RegimeObj(OverruleRegime).HQSpriteNr
                    End If
                    If game.Data.RegimeObj(OverruleRegime).HQSpriteOverrule = False Then
                        redfactor = (game.Data.RegimeObj(OverruleRegime).Red2) / 256
                        greenfactor = (game.Data.RegimeObj(OverruleRegime).Green2) / 256
                        bluefactor = (game.Data.RegimeObj(OverruleRegime).Blue2) / 256
                    Else
                        redfactor = 1
                        greenfactor = 1
                        bluefactor = 1
                    End If
                End If
                ' History icons sit at VertOfs 8, moved back to 0 under rule 847, and have no
                ' designation overlay.
                SpriteNr2 = -1
                VertOfs = 8
                If game.Data.RuleVar(847) = 1 And OverruleHis > -1 Then VertOfs = VertOfs - 8
                If game.EditObj.PrefMinimalistCounter = True And OverruleHis = -1 AndAlso game.Data.Product < 6 Then HorOfs = HorOfs - 3
                If redfactor = 1 And greenfactor = 1 And bluefactor = 1 Then
                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(SpriteNr, 0), HorOfs + tx, VertOfs + ty)
                    g2.ResetTransform() 'reset mirror
                    If SpriteNr2 > -1 Then
                        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(SpriteNr2, 0), HorOfs + tx, VertOfs + ty)
                    End If
                Else
                    DrawMod.Draw(g2, BitmapStore.GetBitmap(SpriteNr, 0), HorOfs + tx, VertOfs + ty, (-1 + (redfactor)), (-1 + (greenfactor)), (-1 + (bluefactor)), 1)
                    g2.ResetTransform() 'reset mirror
                    If SpriteNr2 > -1 Then
                        DrawMod.Draw(g2, BitmapStore.GetBitmap(SpriteNr2, 0), HorOfs + tx, VertOfs + ty, (-1 + (redfactor)), (-1 + (greenfactor)), (-1 + (bluefactor)), 1)
                    End If
                End If
            Else
                ' When history mode draws no icon (power -9999, rule 344 not 1, or an index past
                ' the table), the regime falls back to the unit's own, the HQ sprite and factors
                ' are looked up, and the transform is reset.
                VertOfs = 0
                If OverruleRegime = -1 Then OverruleRegime = game.Data.UnitObj(nr).Regime
                SpriteNr = game.Data.RegimeObj(OverruleRegime).HQSpriteNr
                If game.Data.RegimeObj(OverruleRegime).HQSpriteOverrule = False Then
                    redfactor = (game.Data.RegimeObj(OverruleRegime).Red2) / 256
                    greenfactor = (game.Data.RegimeObj(OverruleRegime).Green2) / 256
                    bluefactor = (game.Data.RegimeObj(OverruleRegime).Blue2) / 256
                Else
                    redfactor = 1
                    greenfactor = 1
                    bluefactor = 1
                End If
                g2.ResetTransform()
            End If
        End If
        ' The text colour for real units is TopLine's second colour as whole numbers 0..255,
        ' because Color.FromArgb below takes byte values, not fractions.
        If OverruleHis = -1 Then
            col = game.Data.UnitObj(nr).Regime
            redfactor = game.Data.RegimeObj(TopLine).Red2
            greenfactor = game.Data.RegimeObj(TopLine).Green2
            bluefactor = game.Data.RegimeObj(TopLine).Blue2
            redfactor2 = 0 : bluefactor2 = 0 : greenfactor2 = 0
            If redfactor < 128 And greenfactor < 128 And bluefactor < 128 Then redfactor2 = 255 : bluefactor2 = 255 : greenfactor2 = 255
            ' At recon level 2, HexItem.y is passed to GetPower; otherwise -1 and FullRecon are
            ' passed. Rule 847 changes only the last argument.
            If HexItem.x = 2 Then
                If game.Data.RuleVar(847) = 1 Then
                    power = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, HexItem.y, False, True)
                Else
                    power = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, HexItem.y, False, False)
                End If

            Else
                If game.Data.RuleVar(847) = 1 Then
                    power = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, -1, FullRecon, True)
                Else
                    power = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, -1, FullRecon, False)
                End If

            End If
        End If
        ' Power is capped at 999 to keep the figure to three digits; a caller's OverrulePower of 0
        ' or more replaces it, and -9999 is kept as a marker that hides both the history name and
        ' the history power figure.
        If power > 999 Then power = 999
        If OverrulePower > -1 Then power = OverrulePower
        If OverrulePower = -9999 Then power = -9999
        ' Help keeps the shown strength because power is reused further down for stockpile, supply
        ' and readiness percentages, while the strength bars still need this value.
        Help = power
        ' In history mode the text colour comes from OverruleRegime instead of TopLine.
        If OverruleHis > -1 Then
            redfactor = (game.Data.RegimeObj(OverruleRegime).Red2)
            greenfactor = (game.Data.RegimeObj(OverruleRegime).Green2)
            bluefactor = (game.Data.RegimeObj(OverruleRegime).Blue2)
        End If

        ' textOfs starts at 8 pixels; each text branch below either adds to it or recomputes it to
        ' centre its string.
        textOfs = 8
        ' Name and strength text appear only above recon level 1 or in history mode; otherwise the
        ' else branch at the end shows a question mark.
        If HexItem.x > 1 Or OverruleHis > -1 Then
            If OverruleHis = -1 Then
                HisNr = game.Data.UnitObj(nr).Historical
            Else
                HisNr = OverruleHis
            End If

            ' The historical name is shown in HideUnit mode 2 for units with a historical record,
            ' or always in history mode; other units show their strength figure in the else
            ' branch.
            If game.EditObj.HideUnit = 2 And HisNr > -1 OrElse OverruleHis > -1 Then
                If HisNr > -1 AndAlso Not (power = -9999) AndAlso HisNr <= game.Data.HistoricalUnitObj.GetUpperBound(0) Then
                    str1 = game.Data.HistoricalUnitObj(HisNr).CounterString

                    ' The first letter of CounterString is upper-cased. Comparing the trimmed
                    ' Str(Val(...)) with the string tells whether it is a plain number: "21" gives
                    ' " 21" and matches, while "21 Corps" also gives " 21" and does not, so it
                    ' takes the whole-name branch.
                    str1 = UCase(Left(str1, 1)) + Mid(str1, 2)
                    str2 = Str(Val(str1))
                    'my numbering system: move strings next to each other and make right string small
                    'make left string a bit bigger
                    If Trim(str1) = Trim(str2) Then
                        str1 = Trim(str1)
                        numWidth = CInt(Val(str1))
                        HisWidth2 = 0 'width =0: don't draw
                        str2 = ""
                        ' Ordinal suffix: 21 gives (21+10) Mod 10 = 1 and (21+100) Mod 100 = 21,
                        ' which is not 11, so "st"; 11 gives 11 for the second test, so "th"; 112
                        ' ends in 2 but its last two digits are 12, so "th".
                        If (numWidth + 10) Mod 10 = 1 And Not ((numWidth + 100) Mod 100 = 11) Then
                            str2 = str2 + "st"
                        Else
                            If (numWidth + 10) Mod 10 = 2 And Not ((numWidth + 100) Mod 100 = 12) Then
                                str2 = str2 + "nd"
                            Else
                                If (numWidth + 10) Mod 10 = 3 And Not ((numWidth + 100) Mod 100 = 13) Then
                                    str2 = str2 + "rd"
                                Else
                                    str2 = str2 + "th"
                                End If
                            End If
                        End If
                        ' The width is the suffix in the smaller stdFont2 plus the number in
                        ' stdFont1; when IsWin10 is False, one pixel per digit is taken off.
                        size1 = g2.MeasureString(str2, stdFont2)
                        numWidth = CInt(size1.Width)
                        HisWidth2 = numWidth
                        SizeB = g2.MeasureString(str1, stdFont1)
                        numWidth = CInt(SizeB.Width + numWidth)
                        If DrawMod.TGame.IsWin10 = False Then numWidth = numWidth - str1.Length
                        ' The number and suffix are centred in a 33-pixel span starting 7 pixels
                        ' in: a combined width of 21 gives 7 + CInt(6) = 13. CInt rounds halves to
                        ' even, so a width of 20 gives CInt(6.5) = 6 and an offset of 13.
                        textOfs = 7 + CInt((33 - numWidth) / 2)
                        If game.EditObj.PrefMinimalistCounter = True AndAlso game.Data.Product < 6 Then textOfs = textOfs - 4
                        ' alpha is reused here as a flag: 1 for a non-HQ (or a history Type below
                        ' 5), which puts the text on the top line at ty; 0 for an HQ, which puts
                        ' it lower at ty+22.
                        alpha = 0
                        If OverruleHis > -1 Then
                            If game.Data.HistoricalUnitObj(OverruleHis).Type < 5 Then alpha = 1
                        Else
                            If game.Data.UnitObj(nr).IsHQ = False Then alpha = 1
                        End If
                        'alpha is the unit OR overruleHis
                        If alpha = 1 Then
                            ' The name is drawn at full alpha when the unit can move, in history
                            ' mode or on minimalist counters, divided by 1.2 after moving or
                            ' attacking on its own turn, and at alpha 128 otherwise.
                            If isHere = True OrElse OverruleHis > -1 OrElse game.EditObj.PrefMinimalistCounter = True Then
                                If nr > -1 Then
                                    If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(str1), stdFont1, tx + textOfs, ty, Color.FromArgb(255, redfactor / 1.2, greenfactor / 1.2, bluefactor / 1.2), False)
                                    Else
                                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(str1), stdFont1, tx + textOfs, ty, Color.FromArgb(255, redfactor, greenfactor, bluefactor), False)
                                    End If
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(str1), stdFont1, tx + textOfs, ty, Color.FromArgb(255, redfactor, greenfactor, bluefactor), False)
                                End If

                            Else
                                DrawMod.DrawTextColouredBradatroCounter(g2, Trim(str1), stdFont1, tx + textOfs, ty, Color.FromArgb(128, redfactor, greenfactor, bluefactor), False)
                            End If
                            ' The suffix starts where the number ends, less a 2-pixel overlap: for
                            ' a 14-pixel number and a 9-pixel suffix, numWidth is 23 and a start
                            ' of 12 becomes 12 + (23 - 9 - 2) = 24.
                            textOfs = textOfs + (numWidth - (HisWidth2) - 2)
                            If game.EditObj.PrefMinimalistCounter = True Or isHere = True OrElse OverruleHis > -1 Then
                                If nr > -1 Then
                                    If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(str2), stdFont2, tx + textOfs, ty, Color.FromArgb(255, redfactor / 1.2, greenfactor / 1.2, bluefactor / 1.2), False)
                                    Else
                                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(str2), stdFont2, tx + textOfs, ty, Color.FromArgb(255, redfactor, greenfactor, bluefactor), False)
                                    End If
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(str2), stdFont2, tx + textOfs, ty, Color.FromArgb(255, redfactor, greenfactor, bluefactor), False)
                                End If

                            Else
                                DrawMod.DrawTextColouredBradatroCounter(g2, Trim(str2), stdFont2, tx + textOfs, ty, Color.FromArgb(128, redfactor, greenfactor, bluefactor), False)
                            End If
                        Else
                            ' The HQ version draws the same number and suffix 22 pixels lower,
                            ' with the same brightness rules; here the full-brightness case also
                            ' requires nr > -1.
                            If (game.EditObj.PrefMinimalistCounter = True Or isHere = True OrElse OverruleHis > -1) AndAlso nr > -1 Then
                                If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(str1), stdFont1, tx + textOfs, ty + 22, Color.FromArgb(255, redfactor / 1.2, greenfactor / 1.2, bluefactor / 1.2), False)
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(str1), stdFont1, tx + textOfs, ty + 22, Color.FromArgb(255, redfactor, greenfactor, bluefactor), False)
                                End If

                            Else
                                DrawMod.DrawTextColouredBradatroCounter(g2, Trim(str1), stdFont1, tx + textOfs, ty + 22, Color.FromArgb(128, redfactor, greenfactor, bluefactor), False)
                            End If
                            textOfs = textOfs + (numWidth - (HisWidth2) - 2)

                            If (game.EditObj.PrefMinimalistCounter = True Or isHere = True OrElse OverruleHis > -1) AndAlso nr > -1 Then
                                If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(str2), stdFont2, tx + textOfs, ty + 22, Color.FromArgb(255, redfactor / 1.2, greenfactor / 1.2, bluefactor / 1.2), False)
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(str2), stdFont2, tx + textOfs, ty + 22, Color.FromArgb(255, redfactor, greenfactor, bluefactor), False)
                                End If

                            Else
                                DrawMod.DrawTextColouredBradatroCounter(g2, Trim(str2), stdFont2, tx + textOfs, ty + 22, Color.FromArgb(128, redfactor, greenfactor, bluefactor), False)
                            End If
                        End If
                    Else
                        'part of my numbering system: strings not next to each other
                        alpha = 0
                        ' A non-numeric name uses the same alpha flag, 1 for a non-HQ and 0 for an
                        ' HQ, to choose between a top line and a bottom line.
                        If OverruleHis > -1 Then
                            If game.Data.HistoricalUnitObj(OverruleHis).Type < 5 Then alpha = 1
                        Else
                            If game.Data.UnitObj(nr).IsHQ = False Then alpha = 1
                        End If
                        'alpha is the unit OR overruleHis
                        If alpha = 1 Then
                            size1 = g2.MeasureString(str1, stdFont1)
                            HisWidth = CInt(size1.Width)
                            textOfs = textOfs + CInt((30 - HisWidth) / 2)
                            If game.EditObj.PrefMinimalistCounter = True Then ty = ty + 1
                            If (HisWidth < 30) And 0 = 1 Then
                                If game.EditObj.PrefMinimalistCounter = True AndAlso game.Data.Product < 6 Then textOfs = textOfs - 3
                                If game.EditObj.PrefMinimalistCounter = True Or isHere = True OrElse OverruleHis > -1 Then
                                    If nr > -1 Then
                                        If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                            DrawMod.DrawTextColouredBradatroCounter(g2, Trim(str1), stdFont1, tx + textOfs, ty, Color.FromArgb(255, redfactor / 1.2, greenfactor / 1.2, bluefactor / 1.2), False)
                                        Else
                                            DrawMod.DrawTextColouredBradatroCounter(g2, Trim(str1), stdFont1, tx + textOfs, ty, Color.FromArgb(255, redfactor, greenfactor, bluefactor), False)
                                        End If
                                    Else
                                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(str1), stdFont1, tx + textOfs, ty, Color.FromArgb(255, redfactor, greenfactor, bluefactor), False)
                                    End If
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(str1), stdFont1, tx + textOfs, ty, Color.FromArgb(128, redfactor, greenfactor, bluefactor), False)
                                End If

                            Else
                                ' The non-HQ name is measured in stdFont2 and centred in 32 pixels
                                ' from 6 (3 less on minimalist counters), then drawn at ty+2: a
                                ' 20-pixel name starts at 6 + CInt(6) = 12.
                                size1 = g2.MeasureString(str1, stdFont2)
                                HisWidth = CInt(size1.Width)
                                textOfs = 6 + CInt((32 - HisWidth) / 2)
                                If game.EditObj.PrefMinimalistCounter = True Then textOfs = textOfs - 3
                                If game.EditObj.PrefMinimalistCounter = True Or isHere = True OrElse OverruleHis > -1 Then
                                    If nr > -1 Then
                                        If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                            DrawMod.DrawTextColouredBradatroCounter(g2, Trim(str1), stdFont2, tx + textOfs, ty + 2, Color.FromArgb(255, redfactor / 1.2, greenfactor / 1.2, bluefactor / 1.2), False)
                                        Else
                                            DrawMod.DrawTextColouredBradatroCounter(g2, Trim(str1), stdFont2, tx + textOfs, ty + 2, Color.FromArgb(255, redfactor, greenfactor, bluefactor), False)
                                        End If
                                    Else
                                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(str1), stdFont2, tx + textOfs, ty + 2, Color.FromArgb(255, redfactor, greenfactor, bluefactor), False)
                                    End If

                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(str1), stdFont2, tx + textOfs, ty + 2, Color.FromArgb(128, redfactor, greenfactor, bluefactor), False)
                                End If

                            End If
                        Else
                            ' For an HQ, characters are dropped from the end while the name is
                            ' wider than 30 pixels; each shorter version is measured in the
                            ' smaller stdFont2 and moves the start 1 pixel left. For example, a
                            ' name 38 pixels wide in stdFont1 loses one character, measures 28 in
                            ' stdFont2, then adds CInt((32-28)/2) = 2.
                            str1 = Left(str1, Len(str1))
                            size1 = g2.MeasureString(str1, stdFont1)
                            HisWidth = CInt(size1.Width)
                            transfer = False
                            Do While HisWidth > 30
                                str1 = Left(str1, Len(str1) - 1)
                                size1 = g2.MeasureString(str1, stdFont2)
                                HisWidth = CInt(size1.Width)
                                transfer = True
                                textOfs = textOfs - 1
                            Loop
                            textOfs = textOfs + CInt((32 - HisWidth) / 2)
                            ' On minimalist counters ty itself is moved (here up 1, and down 1 in
                            ' the non-HQ branch above), and that change lasts for the rest of the
                            ' method, so the supply mark and frames drawn later move with it.
                            If game.EditObj.PrefMinimalistCounter = True Then ty = ty - 1
                            If game.EditObj.PrefMinimalistCounter = True Then textOfs = textOfs - 3
                            ' transfer records whether the name had to be shortened; shortened
                            ' names are drawn in stdFont2 to match how they were measured, full
                            ' names in stdFont1, both at ty+22.
                            If transfer = False Then
                                If game.EditObj.PrefMinimalistCounter = True Or isHere = True OrElse OverruleHis > -1 Then
                                    If nr > -1 Then
                                        If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                            DrawMod.DrawTextColouredBradatroCounter(g2, Trim(str1), stdFont1, tx + textOfs, ty + 16 + 6, Color.FromArgb(255, redfactor / 1.2, greenfactor / 1.2, bluefactor / 1.2), False)
                                        Else
                                            DrawMod.DrawTextColouredBradatroCounter(g2, Trim(str1), stdFont1, tx + textOfs, ty + 16 + 6, Color.FromArgb(255, redfactor, greenfactor, bluefactor), False)
                                        End If
                                    Else
                                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(str1), stdFont1, tx + textOfs, ty + 16 + 6, Color.FromArgb(255, redfactor, greenfactor, bluefactor), False)
                                    End If
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(str1), stdFont1, tx + textOfs, ty + 16 + 6, Color.FromArgb(128, redfactor, greenfactor, bluefactor), False)
                                End If
                            Else
                                If game.EditObj.PrefMinimalistCounter = True Or isHere = True OrElse OverruleHis > -1 Then
                                    If nr > -1 Then
                                        If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                            DrawMod.DrawTextColouredBradatroCounter(g2, Trim(str1), stdFont2, tx + textOfs, ty + 16 + 6, Color.FromArgb(255, redfactor / 1.2, greenfactor / 1.2, bluefactor / 1.2), False)
                                        Else
                                            DrawMod.DrawTextColouredBradatroCounter(g2, Trim(str1), stdFont2, tx + textOfs, ty + 16 + 6, Color.FromArgb(255, redfactor, greenfactor, bluefactor), False)
                                        End If
                                    Else
                                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(str1), stdFont2, tx + textOfs, ty + 16 + 6, Color.FromArgb(255, redfactor, greenfactor, bluefactor), False)
                                    End If
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(str1), stdFont2, tx + textOfs, ty + 16 + 6, Color.FromArgb(128, redfactor, greenfactor, bluefactor), False)
                                End If

                            End If
                        End If
                    End If

                    If OverruleHis = -1 Then
                        If game.EditObj.PrefMinimalistCounter = False Then
                            If game.Data.UnitObj(nr).IsHQ = False AndAlso HexItem.x >= 3 Then
                                size1 = g2.MeasureString(Trim(Str(power)), stdFont2)
                                textOfs = (6 + (15 - (size1.Width / 2)))
                            End If
                        End If
                    Else
                        'HEX power 
                        If HisNr < game.Data.HistoricalUnitObj.GetUpperBound(0) Then
                            ' In history mode the strength figure is drawn vertically at the left
                            ' edge, centred around ty+26, unless power is the -9999 marker or the
                            ' history Type is 5 or more.
                            If (game.Data.HistoricalUnitObj(HisNr).Type < 5 Or power = -9999) AndAlso power <> -9999 Then
                                str1 = Trim(Str(power))
                                size1 = g2.MeasureString(str1, stdFont2)
                                DrawMod.DrawTextVert(g2, Trim(Str(power)), stdFont2, tx + 1, ty + 26 - (size1.Width / 2))
                            End If
                        End If

                    End If
                Else
                    ' Under rule 331, a unit whose first subformation type is Unique, or which has
                    ' no subformations (SFCount -1), shows no strength figure; alpha is reused as
                    ' that on/off switch.
                    alpha = 1
                    If game.Data.RuleVar(331) = 1 Then
                        If game.Data.UnitObj(nr).SFCount > -1 Then
                            If game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(nr).SFList(0)).Type).Unique = True Then
                                alpha = 0
                            End If
                        Else
                            alpha = 0
                        End If
                    End If
                    If alpha = 1 Then
                        ' An own unit carrying others (TransportCounter of 0 or more) shows
                        ' 1+TransportCounter in white on a translucent 20x10 block in place of its
                        ' strength: TransportCounter 2 shows "3".
                        If game.Data.UnitObj(nr).Regime = game.Data.Turn And game.Data.UnitObj(nr).TransportCounter > -1 Then
                            DrawMod.DrawBlock(g2, tx + 13, ty + 23, 20, 10, 255, 255, 255, 100)
                            str1 = Trim(Str(1 + game.Data.UnitObj(nr).TransportCounter))
                            size1 = g2.MeasureString(str1, game.BradatroFont5)
                            textOfs = (8 + (15 - (size1.Width / 2)))
                            DrawMod.DrawTextColouredBradatro(g2, str1, game.BradatroFont5, tx + textOfs, ty + 22, Color.White, False)
                        Else
                            ' Strength is centred about 21 pixels in (8 + 13 minus half its width)
                            ' and drawn at ty+22 with a dark outline colour; brightness follows
                            ' the same moved, can't-move and minimalist rules as the symbol.
                            size1 = g2.MeasureString(Trim(Str(power)), stdFont1)
                            textOfs = (8 + (13 - (size1.Width / 2)))
                            If game.EditObj.PrefMinimalistCounter = True Or isHere = True Then
                                If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                    DrawMod.DrawTextVic3(g2, Trim(Str(power)), stdFont1, tx + textOfs, ty + 16 + 6, Color.FromArgb(255, redfactor / 1.2, greenfactor / 1.2, bluefactor / 1.2), Color.FromArgb(196, 0, 0, 0))
                                Else
                                    DrawMod.DrawTextVic3(g2, Trim(Str(power)), stdFont1, tx + textOfs, ty + 16 + 6, Color.FromArgb(255, redfactor, greenfactor, bluefactor), Color.FromArgb(196, 0, 0, 0))
                                End If
                            Else
                                DrawMod.DrawTextVic3(g2, Trim(Str(power)), stdFont1, tx + textOfs, ty + 16 + 6, Color.FromArgb(128, redfactor, greenfactor, bluefactor), Color.FromArgb(196, 0, 0, 0))
                            End If
                        End If
                    End If
                End If
            Else
                ' Below recon level 2 the strength is replaced by a centred "?" under the same
                ' rule 331 Unique test.
                alpha = 1
                If game.Data.RuleVar(331) = 1 Then
                    If game.Data.UnitObj(nr).SFCount > -1 Then
                        If game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(nr).SFList(0)).Type).Unique = True Then
                            alpha = 0
                        End If
                    Else
                        alpha = 0
                    End If
                End If
                If alpha = 1 Then

                    ' The "?" is centred 1 pixel further left than the strength figure (7 + 13
                    ' instead of 8 + 13).
                    size1 = g2.MeasureString("?", stdFont1)
                    textOfs = (7 + (13 - (size1.Width / 2)))

                    DrawMod.DrawTextVic3(g2, "?", stdFont1, tx + textOfs, ty + 16 + 6, Color.FromArgb(255, redfactor, greenfactor, bluefactor), Color.FromArgb(196, 0, 0, 0))
                End If
            End If
        End If

        'HexItem.x is eigenlijk de reconlevel

        'Start: Normal counter extra info also on small 30 pixel icon
        If OverruleHis = -1 And game.Data.RuleVar(334) = 0 AndAlso game.Data.Turn = game.Data.UnitObj(nr).Regime Then
            'stockpile use
            If game.EditObj.PrefMinimalistCounter = False Then
                ' The status marks that follow are only for the side to move's own units, and only
                ' with rule 334 at zero. The stockpile bar is drawn only for units that use
                ' stockpile each round and whose GetArtPercent reaches rule 899's threshold.
                If game.HandyFunctionsObj.GetStockpileUsePerRound(nr) > 0 Then
                    If game.HandyFunctionsObj.GetArtPercent(nr, True) >= game.Data.RuleVar(899) Then
                        stockNow = game.Data.UnitObj(nr).StockpileCurrent 'stock now
                        stockMax = game.HandyFunctionsObj.GetMaxStockpile(nr)  'max stock
                        ' Stock percent picks the bar colour: 75 or more green, 50 or more yellow,
                        ' 25 or more light blue, otherwise red. Stock 30 of a maximum 120 gives
                        ' 25%, light blue, with a fill of 18 * 0.25 = 4.5 pixels on the black 18x2
                        ' bar.
                        power = Int((stockNow * 100) / stockMax)  '%
                        If power >= 75 Then
                            redfactor = 0 : greenfactor = 255 : bluefactor = 0
                        Else
                            If power >= 50 Then
                                redfactor = 255 : greenfactor = 255 : bluefactor = 0
                            Else

                                If power >= 25 Then
                                    redfactor = 0 : greenfactor = 170 : bluefactor = 255
                                Else
                                    redfactor = 255 : greenfactor = 0 : bluefactor = 0 '<25
                                End If
                            End If
                        End If

                        DrawMod.DrawBlock(g2, tx + 14, ty + 33, 18, 2, 0, 0, 0, 208)
                        DrawMod.DrawBlock(g2, tx + 14, ty + 33, 18 * (power / 100), 2, redfactor, greenfactor, bluefactor, 208)
                    End If
                End If
            End If

            'supply col checks out of supply?
            SupplyCheck = 0
            If game.EditObj.PrefMinimalistCounter = False Then
                ' The supply square appears only for units that use supply. Received supply plus
                ' fuel over requested supply plus fuel gives the percent: 40 + 10 received of 80 +
                ' 20 requested is 50%, so yellow, with the same bands as the stockpile bar.
                If game.HandyFunctionsObj.UnitSupplyUse(nr, False, -1) > 0 Then
                    If game.Data.UnitObj(nr).SupplyInReq + game.Data.UnitObj(nr).FuelRequested > 0 Then
                        power = Int(((game.Data.UnitObj(nr).SupplyIn + game.Data.UnitObj(nr).FuelReceived) * 100) / (game.Data.UnitObj(nr).SupplyInReq + game.Data.UnitObj(nr).FuelRequested))
                        If power >= 75 Then
                            redfactor = 0 : greenfactor = 255 : bluefactor = 0
                        Else
                            If power >= 50 Then
                                redfactor = 255 : greenfactor = 255 : bluefactor = 0
                            Else

                                If power >= 25 Then
                                    redfactor = 0 : greenfactor = 170 : bluefactor = 255
                                Else
                                    redfactor = 255 : greenfactor = 0 : bluefactor = 0
                                End If
                            End If
                        End If
                    ElseIf game.Data.UnitObj(nr).HQ = -1 Or (game.Data.UnitObj(nr).SupplyInReq = 0 And game.Data.UnitObj(nr).FuelRequested = 0) Then
                        ' With nothing requested, a unit with no HQ or with both requests at zero
                        ' shows green; black remains only when the requested sum is below zero.
                        redfactor = 0 : greenfactor = 255 : bluefactor = 0
                    Else
                        redfactor = 0 : greenfactor = 0 : bluefactor = 0
                    End If
                    ' Rule 847 puts the 3x3 supply square near the top left at ty+10; otherwise a
                    ' 4x4 square goes lower at ty+26.
                    If game.Data.RuleVar(847) = 1 Then
                        DrawMod.DrawBlock(g2, tx + 3, ty + 10, 3, 3, redfactor, greenfactor, bluefactor, 255)
                        DrawMod.DrawRectangle(g2, tx + 3, ty + 10, 3, 3, 0, 0, 0, 255, 1)
                    Else
                        DrawMod.DrawBlock(g2, tx + 2, ty + 26, 4, 4, redfactor, greenfactor, bluefactor, 255)
                        DrawMod.DrawRectangle(g2, tx + 2, ty + 26, 4, 4, 0, 0, 0, 255, 1)
                    End If
                End If
            End If


            'mark same history
            ThirdUnitAlpha = 172
            ' ThirdUnitAlpha 172 is the shared opacity of every white selection frame; those
            ' frames are 4 pixels thick and offset 2 pixels into the counter.
            If game.EditObj.ShowSameHistorical = True And game.Data.UnitObj(nr).TempUnitSelectable = False Then
                ' Under rule 976, with a non-HQ unit selected, every unit sharing its HQ, and the
                ' selected unit's HQ itself, get a white frame.
                If game.Data.RuleVar(976) = 1 And game.EditObj.UnitSelected > -1 Then
                    If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = False AndAlso (game.Data.UnitObj(nr).HQ = game.Data.UnitObj(game.EditObj.UnitSelected).HQ OrElse game.Data.UnitObj(game.EditObj.UnitSelected).HQ = nr) Then
                        DrawMod.DrawRectangle(g2, tx + 2, ty + 2, 35, 35, 255, 255, 255, ThirdUnitAlpha, 4)
                    Else
                        If game.Data.UnitObj(nr).TempUnitSelectable = True Then DrawMod.DrawRectangle(g2, tx + 2, ty + 2, 35, 35, 255, 255, 255, ThirdUnitAlpha, 4)
                    End If
                Else
                    ' Otherwise, units with the same historical record as the selected unit are
                    ' framed, but only when that record has more than one sub-unit; a single-part
                    ' record leaves the frame to TempUnitSelectable.
                    If game.Data.UnitObj(nr).Historical > -1 And game.EditObj.UnitSelected > -1 Then
                        If game.Data.UnitObj(game.EditObj.UnitSelected).Historical > -1 Then
                            If game.Data.UnitObj(nr).Historical = game.Data.UnitObj(game.EditObj.UnitSelected).Historical Then
                                If game.HandyFunctionsObj.GetHistoricalsSubUnitCount(game.Data.UnitObj(game.EditObj.UnitSelected).Historical) > 1 Then
                                    DrawMod.DrawRectangle(g2, tx + 2, ty + 2, 35, 35, 255, 255, 255, ThirdUnitAlpha, 4)
                                Else
                                    If game.Data.UnitObj(nr).TempUnitSelectable = True Then DrawMod.DrawRectangle(g2, tx + 2, ty + 2, 35, 35, 255, 255, 255, ThirdUnitAlpha, 4)
                                End If
                            Else
                                If game.Data.UnitObj(nr).TempUnitSelectable = True Then DrawMod.DrawRectangle(g2, tx + 2, ty + 2, 35, 35, 255, 255, 255, ThirdUnitAlpha, 4)
                            End If
                        Else
                            If game.Data.UnitObj(nr).TempUnitSelectable = True Then DrawMod.DrawRectangle(g2, tx + 2, ty + 2, 35, 35, 255, 255, 255, ThirdUnitAlpha, 4)
                        End If
                    Else
                        If game.Data.UnitObj(nr).TempUnitSelectable = True Then DrawMod.DrawRectangle(g2, tx + 2, ty + 2, 35, 35, 255, 255, 255, ThirdUnitAlpha, 4)
                    End If
                End If
            Else
                If game.Data.UnitObj(nr).TempUnitSelectable = True Then DrawMod.DrawRectangle(g2, tx + 2, ty + 2, 35, 35, 255, 255, 255, ThirdUnitAlpha, 4)
            End If

            ' With ShowUnderHQ on and an HQ selected, each unit directly under that HQ also gets
            ' the white frame, on top of any frame already drawn.
            If game.EditObj.ShowUnderHQ = True AndAlso game.EditObj.UnitSelected > -1 AndAlso game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = True AndAlso game.Data.UnitObj(nr).HQ = game.EditObj.UnitSelected Then
                redfactor = 255 : greenfactor = 255 : bluefactor = 255
                DrawMod.DrawRectangle(g2, tx + 2, ty + 2, 35, 35, redfactor, greenfactor, bluefactor, ThirdUnitAlpha, 4)
            End If
        End If
        ' Under rule 983, an own unit outside its correct front zone (tested at RealX and RealY)
        ' gets a 2-pixel red frame 38x39 wide, starting 1 pixel above the counter.
        If OverruleHis = -1 AndAlso game.Data.RuleVar(983) > 0 AndAlso game.Data.Turn = game.Data.UnitObj(nr).Regime Then
            If Not game.HandyFunctionsObj.CheckIfInCorrectFrontzone(nr, game.Data.UnitObj(nr).RealX(game), game.Data.UnitObj(nr).RealY(game)) Then
                DrawMod.DrawRectangle(g2, tx, ty - 1, 38, 39, 255, 0, 0, 172, 2)
            End If
        End If

        'END: Normal counter extra info also on small 30 pixel icon

        'Start: Normal counter extra info not on minimalist counter
        If OverruleHis = -1 And game.Data.RuleVar(334) = 0 AndAlso game.EditObj.PrefMinimalistCounter = False AndAlso game.Data.RuleVar(847) = 1 Then
            ' Bars are drawn with smoothing off so their 1-pixel edges stay sharp; the old mode is
            ' saved here and restored once the bars are done, so the caller's Graphics is not left
            ' changed.
            oldmode = g2.SmoothingMode
            If CLng(game.Data.RuleVar(434)) And game.Data.Product >= 6 And game.Data.UnitObj(nr).IsHQ = False And HexItem.x >= 3 Then 'BREAK PERCENT
                curPower = Help
                breakPercent = game.HandyFunctionsObj.GetBreakPercent(nr)
                breakRule = CInt(game.Data.RuleVar(307))
                startPower = game.HandyFunctionsObj.GetStartPower(nr)
                ' A start power of 0 is replaced by the current strength, which treats the unit as
                ' at full strength instead of dividing by zero.
                If startPower = 0 Then startPower = curPower
                powerPercent = Int((curPower / startPower) * 100)
                avgRdn = game.HandyFunctionsObj.GetAverageRdn(nr)
                ' barOfs is how many of the 14 pixels are left empty at the top: 60 of 80 gives 14
                ' - Int(10.5) = 4, and a negative result from a strength above its start value is
                ' clamped to 0.
                barOfs = 14 - Int((curPower / startPower) * 14)
                If barOfs < 0 Then barOfs = 0
                If curPower > 0 Then
                    g2.SmoothingMode = SmoothingMode.None
                    Rect1.X = tx + 1 : Rect1.Y = ty + 15 : Rect1.Width = 3 : Rect1.Height = 16
                    DrawMod.DrawBlock(g2, Rect1.X, Rect1.Y, Rect1.Width, Rect1.Height, 0, 0, 0, 128)

                    ' In the rule 434 layout, average readiness picks the colour of the 3-pixel
                    ' strength bar: 90 or more green, 70 or more yellow-green, 50 or more yellow,
                    ' 30 or more light blue, otherwise red.
                    If avgRdn >= 90 Then
                        DrawMod.DrawBlock(g2, Rect1.X, Rect1.Y + barOfs, Rect1.Width, Rect1.Height - barOfs, 0, 255, 0, 205)
                    Else
                        If avgRdn >= 70 Then
                            DrawMod.DrawBlock(g2, Rect1.X, Rect1.Y + barOfs, Rect1.Width, Rect1.Height - barOfs, 200, 255, 0, 205)
                        Else
                            If avgRdn >= 50 Then
                                DrawMod.DrawBlock(g2, Rect1.X, Rect1.Y + barOfs, Rect1.Width, Rect1.Height - barOfs, 255, 255, 0, 205)
                            Else
                                If avgRdn >= 30 Then
                                    DrawMod.DrawBlock(g2, Rect1.X, Rect1.Y + barOfs, Rect1.Width, Rect1.Height - barOfs, 0, 155, 255, 205)
                                Else
                                    DrawMod.DrawBlock(g2, Rect1.X, Rect1.Y + barOfs, Rect1.Width, Rect1.Height - barOfs, 235, 0, 0, 205)
                                End If
                            End If
                        End If
                    End If
                    DrawMod.DrawRectangle(g2, Rect1.X, Rect1.Y, Rect1.Width, Rect1.Height, 0, 0, 0, 205, 1)
                Else
                    ' A unit with no strength still gets the empty dark bar and its outline, so
                    ' the counter layout stays the same.
                    g2.SmoothingMode = SmoothingMode.None
                    Rect1.X = tx + 1 : Rect1.Y = ty + 15 : Rect1.Width = 3 : Rect1.Height = 16
                    DrawMod.DrawBlock(g2, Rect1.X, Rect1.Y, Rect1.Width, Rect1.Height, 0, 0, 0, 128)
                    DrawMod.DrawRectangle(g2, Rect1.X, Rect1.Y, Rect1.Width, Rect1.Height, 0, 0, 0, 205, 1)
                End If

                'OFFENSIVE MOD
                barOfs = game.HandyFunctionsObj.GetAverageOffensiveMod(nr)
                ' The offensive modifier is clamped to -100..0 and shifted by 100 so it reads as a
                ' percent: -30 becomes 70, leaving 14 - Int(9.8) = 5 pixels empty, with a white
                ' fill at alpha 70 + 50 = 120.
                If barOfs < -100 Then barOfs = -100
                If barOfs > 0 Then barOfs = 0
                barOfs = barOfs + 100
                startPower = 100
                powerPercent = Int((barOfs / startPower) * 100)
                barOfs = 14 - Int((barOfs / startPower) * 14)
                blubbertje = powerPercent
                Rect1.X = tx + 5 : Rect1.Y = ty + 15 : Rect1.Width = 3 : Rect1.Height = 16
                DrawMod.DrawBlock(g2, Rect1.X, Rect1.Y, Rect1.Width, Rect1.Height, 0, 0, 0, 158)
                DrawMod.DrawBlock(g2, Rect1.X, Rect1.Y + barOfs, Rect1.Width, Rect1.Height - barOfs, 255, 255, 255, CInt((100 * powerPercent / 100)) + 50)
                DrawMod.DrawRectangle(g2, Rect1.X, Rect1.Y, Rect1.Width, Rect1.Height, 0, 0, 0, 205, 1)
            Else
                ' Without rule 434 (or for HQs or below full recon) the same strength ratio is
                ' worked out, but the bar is coloured by strength percent instead of readiness,
                ' and it is drawn only for non-HQ units at recon level 3 or more.
                curPower = Help
                breakPercent = game.HandyFunctionsObj.GetBreakPercent(nr)
                breakRule = CInt(game.Data.RuleVar(307))
                startPower = game.HandyFunctionsObj.GetStartPower(nr)
                If startPower = 0 Then startPower = curPower
                powerPercent = Int((curPower / startPower) * 100)
                barOfs = 14 - Int((curPower / startPower) * 14)
                If barOfs < 0 Then barOfs = 0
                If game.Data.UnitObj(nr).IsHQ = False AndAlso HexItem.x >= 3 Then 'BREAK PERCENT
                    If curPower > 0 Then
                        g2.SmoothingMode = SmoothingMode.None
                        Rect2.X = tx + 2 : Rect2.Y = ty + 15 : Rect2.Width = 5 : Rect2.Height = 16
                        DrawMod.DrawBlock(g2, Rect2.X, Rect2.Y, Rect2.Width, Rect2.Height, 0, 0, 0, 128)
                        ' The fill area is 1 pixel inside the 5x16 background (4x15 starting 1
                        ' pixel lower and to the right), so the black outline drawn afterwards
                        ' frames it.
                        Rect2.X = tx + 3 : Rect2.Y = ty + 16 : Rect2.Width = 4 : Rect2.Height = 15

                        ' Strength percent bands: 100 or more green, 75 yellow-green, 50 yellow,
                        ' 25 light blue, below that red. 60 of 80 gives 75%, yellow-green, filling
                        ' 15 - 4 = 11 pixels.
                        If powerPercent >= 100 Then
                            DrawMod.DrawBlock(g2, Rect2.X, Rect2.Y + barOfs, Rect2.Width, Rect2.Height - barOfs, 0, 255, 0, 205)
                        Else
                            If powerPercent >= 75 Then
                                DrawMod.DrawBlock(g2, Rect2.X, Rect2.Y + barOfs, Rect2.Width, Rect2.Height - barOfs, 200, 255, 0, 205)
                            Else
                                If powerPercent >= 50 Then
                                    DrawMod.DrawBlock(g2, Rect2.X, Rect2.Y + barOfs, Rect2.Width, Rect2.Height - barOfs, 255, 255, 0, 205)
                                Else
                                    If powerPercent >= 25 Then
                                        DrawMod.DrawBlock(g2, Rect2.X, Rect2.Y + barOfs, Rect2.Width, Rect2.Height - barOfs, 0, 155, 255, 205)
                                    Else
                                        DrawMod.DrawBlock(g2, Rect2.X, Rect2.Y + barOfs, Rect2.Width, Rect2.Height - barOfs, 235, 0, 0, 205)
                                    End If
                                End If
                            End If
                        End If
                        Rect2.X = tx + 2 : Rect2.Y = ty + 15 : Rect2.Width = 5 : Rect2.Height = 16
                        DrawMod.DrawRectangle(g2, Rect2.X, Rect2.Y, Rect2.Width, Rect2.Height, 0, 0, 0, 205, 1)
                    Else
                        g2.SmoothingMode = SmoothingMode.None
                        Rect2.X = tx + 2 : Rect2.Y = ty + 15 : Rect2.Width = 5 : Rect2.Height = 16
                        DrawMod.DrawBlock(g2, Rect2.X, Rect2.Y, Rect2.Width, Rect2.Height, 0, 0, 0, 128)
                        Rect2.X = tx + 2 : Rect2.Y = ty + 15 : Rect2.Width = 5 : Rect2.Height = 16
                        DrawMod.DrawRectangle(g2, Rect2.X, Rect2.Y, Rect2.Width, Rect2.Height, 0, 0, 0, 205, 1)
                    End If

                End If

            End If
            ' Smoothing is restored before any later drawing and before control goes back to a
            ' caller who may share this Graphics.
            g2.SmoothingMode = oldmode

            ' For Product below 4, an own non-HQ unit also gets an average readiness bar with the
            ' 75/50/25 colour bands.
            If game.Data.Product < 4 Then
                If game.Data.Turn = game.Data.UnitObj(nr).Regime Then
                    If game.Data.UnitObj(nr).IsHQ = False Then
                        power = game.HandyFunctionsObj.GetAverageRdn(nr)
                        If power >= 75 Then
                            redfactor = 0 : greenfactor = 255 : bluefactor = 0
                        Else
                            If power >= 50 Then
                                redfactor = 255 : greenfactor = 255 : bluefactor = 0
                            Else

                                If power >= 25 Then
                                    redfactor = 0 : greenfactor = 170 : bluefactor = 255
                                Else
                                    redfactor = 255 : greenfactor = 0 : bluefactor = 0 '<25
                                End If
                            End If
                        End If

                        If game.Data.RuleVar(847) = 1 Then
                            If game.EditObj.HideUnit <> 2 Then
                                DrawMod.DrawBlock(g2, 32 + tx, ty + 10, 4, Int(17), 0, 0, 0, 150)
                                ' The 17-pixel readiness bar fills from the bottom: readiness 60
                                ' gives Int(10.2) = 10 pixels of fill, starting 7 pixels down. In
                                ' HideUnit mode 2 a 3x7 colour swatch is drawn instead.
                                DrawMod.DrawBlock(g2, 32 + tx, ty + 10 + (17 - Int(17 * (power / 100))), 4, Int(17 * (power / 100)), redfactor, greenfactor, bluefactor, 190)
                                DrawMod.DrawRectangle(g2, 32 + tx, ty + 10, 4, Int(17), 0, 0, 0, 150, 1)
                            Else
                                DrawMod.DrawBlock(g2, 32 + tx, ty + 10, 3, 7, redfactor, greenfactor, bluefactor, 255)
                                DrawMod.DrawRectangle(g2, 32 + tx, ty + 10, 3, 7, 0, 0, 0, 255, 1)
                            End If
                        Else
                            DrawMod.DrawBlock(g2, 2 + tx, ty + 28 + 6, 33, 2, 0, 0, 0, 255)
                            DrawMod.DrawBlock(g2, 2 + tx, ty + 28 + 6, Int(33 * (power / 100)), 2, redfactor, greenfactor, bluefactor, 255)
                        End If
                    End If
                End If
            End If
        End If
        'END: Normal counter extra info not on minimalist counter
        game.EditObj.HideUnit = oldHide

        ' HideUnit has just been restored from oldHide at this point, so any forced mode does not
        ' last past this call. A Graphics made here from tmpbmp2 is disposed, and tmpbmp2 itself
        ' is returned; a caller-supplied Graphics is left open for the caller.
        If IsNothing(toG) Then
            g2.Dispose()
            Return tmpbmp2
        Else
            Return resultBitmap
        End If
    End Function

End Class
