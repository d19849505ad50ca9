' Renders a large unit counter for unit nr, roughly 74 pixels square, either onto a caller's
' Graphics toG at (tx, ty) or onto the cleared internal bitmap tmpbmp2b, which is then returned.
' The layers go down in a fixed order: a background tinted by people, regime and historical
' colours; the HQ colour band, hand cards and flag; a unit or HQ symbol taken from the heaviest
' symbol group; the name or ordinal designation and the power figure; then status bars and
' selection frames. A visibility level in mySector.x, worked out once near the start, decides
' which of the detailed layers appear. OverruleHis, OverrulePower and OverruleRegime let a caller
' preview a historical unit with a given power and regime colouring. Drawing goes through the
' class field g2 and reads game.Data and game.EditObj throughout; HideUnit in game.EditObj may be
' changed as a side effect.
Partial Public Class CustomBitmapClass

    Public Function DrawUnitBig(ByVal nr As Integer, Optional ByVal forcehighlight As Boolean = False, Optional ByVal toG As Graphics = Nothing, Optional ByVal tx As Integer = 0, Optional ByVal ty As Integer = 0, Optional ByVal ShowAttacker As Boolean = False, Optional ByVal OverruleHis As Integer = -1, Optional ByVal OverrulePower As Integer = -1, Optional ByVal OverruleRegime As Integer = -1, Optional ByVal FullRecon As Boolean = False) As Bitmap
        ' When RuleVar(492) is positive and Product is at least 6, DrawUnit_DC4 produces the whole
        ' counter and nothing below runs. The argument order differs: 1 is inserted second,
        ' FullRecon comes before the three overrule values, and -1 and False fill the trailing
        ' parameters. All the layering below is therefore reached only when RuleVar(492) is zero
        ' or less, or when Product is below 6.
        If game.Data.RuleVar(492) > 0 And game.Data.Product >= 6 Then Return DrawUnit_DC4(nr, 1, forcehighlight, toG, tx, ty, ShowAttacker, FullRecon, OverruleHis, OverrulePower, OverruleRegime, -1, False)
        Dim tested As Boolean
        Dim canmove As Boolean
        Dim prefhighlight As Boolean
        Dim HQ As Integer
        Dim fontcol As Integer
        Dim myUnit As Integer
        Dim people As Integer
        Dim currentWidth As Integer
        Dim CouRes As Integer
        Dim power As Integer
        Dim hisNr As Integer
        Dim index As Integer
        Dim p As Integer
        Dim q As Integer
        Dim sfType As Integer
        Dim qty As Integer
        Dim symGroup As Integer
        Dim symWeight As Integer
        Dim symbolX As Integer
        Dim symbolY As Integer
        Dim ct As Integer
        Dim cr As Integer
        Dim maxcr As Integer
        Dim hisRed As Integer
        Dim hisGreen As Integer
        Dim hisBlue As Integer
        Dim bestGroup As Integer
        Dim SFMaxNr As Integer
        Dim SFMaxWeight As Integer
        Dim maxCards As Integer
        Dim coverresult As Integer
        Dim BaseCol As Integer
        Dim gfxWidth As Integer
        Dim gfxHeight As Integer
        Dim offX As Integer
        Dim offY As Integer
        Dim s As String
        Dim counter1 As String
        Dim TXT As String
        Dim s3 As SizeF
        Dim er As Single
        Dim eg As Single
        Dim eb As Single
        Dim sr As Single
        Dim sg As Single
        Dim sb As Single
        Dim rect1 As Rectangle
        Dim MirrorMatrixSymbol As Drawing2D.Matrix
        Dim MirrorMatrix As Drawing2D.Matrix
        Dim tmpbmp3 As Bitmap
        Dim mySector As Coordinate
        mySector = New Coordinate

        ' SFBaseTypeDone is a scratch accumulator that the symbol search uses twice: first indexed
        ' by symbol group, then cleared and indexed by subformation type. It has SFTypeCounter + 1
        ' slots but never fewer than 101 (indexes 0 to 100), so a game with few types still has
        ' room for group numbers up to 100.
        Dim SFBaseTypeDone(0) As Integer
        If game.Data.SFTypeCounter < 101 Then
            ReDim SFBaseTypeDone(100)
        Else
            ReDim SFBaseTypeDone(game.Data.SFTypeCounter)
        End If


        ' This writes shared editor state, not a local. When RuleVar(344) is 0, HideUnit mode 2 is
        ' lowered to 1. Every later test of HideUnit = 2, here and in other code, then sees 1.
        If game.Data.RuleVar(344) = 0 AndAlso game.EditObj.HideUnit = 2 Then game.EditObj.HideUnit = 1

        ' g2 is not a local. After this call it keeps pointing at whichever target was chosen
        ' here; an internal target is disposed before returning. Any SmoothingMode set below
        ' stays on a caller's target.
        If Not IsNothing(toG) Then
            'if ToG is defined use it as graphic instead of tmpbmp2
            g2 = toG
        Else
            ' Without a caller surface, the drawing goes into tmpbmp2b. The bitmap is first
            ' cleared to fully transparent black so that pixels left from an earlier counter do
            ' not show through. Offsets tx and ty still apply on it.
            g2 = System.Drawing.Graphics.FromImage(tmpbmp2b)
            g2.Clear(Color.FromArgb(0, 0, 0, 0))
        End If

        If OverruleHis = -1 Then

            If game.Data.UnitObj(nr).Regime = game.Data.Turn Or game.Data.Round < 1 Or game.Data.FOWOn = False Then
                ' mySector.x serves as a visibility level for the rest of the method. It is set to
                ' 3 outright for the viewer's own units, before round 1, or with fog of war off;
                ' otherwise GetReconMinusHide supplies it. Above 1 unlocks the HQ band, the symbol
                ' and the name/power block. Exactly 2 makes GetPower use mySector.y. At least 3 is
                ' needed for the power bars.
                mySector.x = 3
            Else
                mySector = game.HandyFunctionsObj.GetReconMinusHide(nr, game.Data.Turn, False)
            End If

            '---Get my HQ----------------------------------
            If game.Data.UnitObj(nr).IsHQ = True Then
                ' An HQ colours the band with its own colour; any other unit borrows its HQ's
                ' colour. An HQ value of -1 suppresses the band later.
                HQ = nr
            Else
                HQ = game.Data.UnitObj(nr).HQ
            End If

            '---Check if unit can move --------------------------------------------
            If game.Data.UnitObj(nr).Regime = game.Data.Turn And game.Data.Round > 0 Then
                ' canmove can only be false for the viewer's own units during play (Round above
                ' 0). Units off the map (X of -1) count as unable to move, and units on the map
                ' ask CanUnitMove2. Units of other regimes, and all units before round 1, count as
                ' movable, so they are never drawn dimmed. Dimming means alpha 128 for text and a
                ' 0.5 last argument for symbol draws.
                If game.Data.UnitObj(nr).X > -1 Then canmove = game.HandyFunctionsObj.CanUnitMove2(nr) Else canmove = False
            Else
                canmove = True
            End If

            '--- Prefcolour display when attacking or defending ---------------------------

            prefhighlight = False

            ' TempUnitList is created on demand, so the CheckIfPresent calls below never run on
            ' Nothing. A fresh empty list answers False for every unit.
            If IsNothing(game.EditObj.TempUnitList) Then game.EditObj.TempUnitList = New UnitList

            ' For order types 2 and 11 to 15, a unit found in TempUnitList is marked tested, and
            ' prefhighlight is kept False for it. tested only matters when the caller passes
            ' ShowAttacker: then a white and black double frame is added around the background.
            If game.EditObj.OrderType = 2 AndAlso game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                prefhighlight = False
                tested = True
            End If
            If game.EditObj.OrderType = 12 AndAlso game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                prefhighlight = False
                tested = True
            End If
            If game.EditObj.OrderType = 11 AndAlso game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                prefhighlight = False
                tested = True
            End If
            If game.EditObj.OrderType = 13 AndAlso game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                prefhighlight = False
                tested = True
            End If
            If game.EditObj.OrderType = 14 AndAlso game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                prefhighlight = False
                tested = True
            End If
            If game.EditObj.OrderType = 15 AndAlso game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                prefhighlight = False
                tested = True
            End If

            ' prefhighlight switches the background to its highlighted form. For order types 9 and
            ' 19, both OrderUnit and OrderTarget light up; for types 3 and 33, only OrderUnit.
            ' forcehighlight lights the selected unit, and the supply layer lights every unit
            ' whose HQ equals LayerSupplyHQ. From here on a check can only set it True, never back
            ' to False.
            If game.EditObj.OrderType = 9 Then
                If game.EditObj.OrderUnit = nr Then prefhighlight = True
                If game.EditObj.OrderTarget = nr Then prefhighlight = True
            End If

            If game.EditObj.OrderType = 3 AndAlso game.EditObj.OrderUnit = nr Then prefhighlight = True

            If game.EditObj.OrderType = 19 Then
                If game.EditObj.OrderUnit = nr Then prefhighlight = True
                If game.EditObj.OrderTarget = nr Then prefhighlight = True
            End If

            If game.EditObj.OrderType = 33 Then
                If game.EditObj.OrderUnit = nr Then prefhighlight = True
            End If

            If forcehighlight = True Then
                If game.EditObj.UnitSelected = nr Then prefhighlight = True
            End If

            'Unit under HQ selected for supply choice
            If game.EditObj.LayerSupplyOn = True Then
                If game.EditObj.LayerSupplyHQ = game.Data.UnitObj(nr).HQ Then prefhighlight = True
            End If


            ' myUnit holds the owning regime index, not a unit number. fontcol starts as that
            ' regime but is replaced by the people's RegCol when that is set. The people can thus
            ' pick another regime's counter art, flag, HQ sprite and text colours.
            myUnit = game.Data.UnitObj(nr).Regime
            people = CInt(game.HandyFunctionsObj.GetUnitPeople(nr))

            fontcol = myUnit
            If game.Data.PeopleObj(people).RegCol > -1 Then fontcol = game.Data.PeopleObj(people).RegCol

            ' Each regime's TempCounterBig is built lazily by DoTempCounterBig and then reused.
            ' The overrule regime is prepared the same way, so its counter exists before the
            ' preview branch draws it.
            If IsNothing(game.Data.RegimeObj(fontcol).TempCounterBig) Then game.Data.RegimeObj(fontcol).DoTempCounterBig()
            If OverruleRegime > -1 Then
                If IsNothing(game.Data.RegimeObj(OverruleRegime).TempCounterBig) Then game.Data.RegimeObj(OverruleRegime).DoTempCounterBig()
            End If
            ' A unit with no regime (-1) gets the plain default counter image with no tint and no
            ' highlight frame.
            If game.Data.UnitObj(nr).Regime = -1 Then
                DrawSimple(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty)
            Else
                ' The historical unit's Red, Green and Blue are offsets added to the base colour,
                ' and only when RuleVar(344) is 1. Otherwise they stay 0.
                If game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1 Then
                    hisRed = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Red
                    hisGreen = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Green
                    hisBlue = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Blue
                End If
                If game.Data.PeopleObj(people).Red > -1 Then
                    If prefhighlight = False Then
                        ' Each channel becomes a factor between 0 and 1: the sum is divided by 256
                        ' and clamped, and Draw receives the factor minus 1. Example: people red
                        ' 128 plus historical offset 64 gives 192/256 = 0.75, passed as -0.25. A
                        ' sum of 300 clamps to 1 and is passed as 0; a negative sum clamps to 0
                        ' and is passed as -1.
                        er = ((game.Data.PeopleObj(people).Red + hisRed) / 256)
                        eg = ((game.Data.PeopleObj(people).Green + hisGreen) / 256)
                        eb = ((game.Data.PeopleObj(people).Blue + hisBlue) / 256)
                        If er > 1 Then er = 1
                        If eg > 1 Then eg = 1
                        If eb > 1 Then eb = 1
                        If er < 0 Then er = 0
                        If eg < 0 Then eg = 0
                        If eb < 0 Then eb = 0
                        Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERBIG, 0), tx, ty, -1 + er, -1 + eg, -1 + eb, 1)
                        ' With tested and ShowAttacker both set, a white 74x74 outline is drawn at
                        ' (tx, ty) and a black 72x72 outline one pixel inside it, making a
                        ' two-tone frame. The same pair follows each tinted and pre-rendered
                        ' background below.
                        If tested = True And ShowAttacker = True Then DrawRectangle(g2, tx, ty, 74, 74, 255, 255, 255, 255, 1)
                        If tested = True And ShowAttacker = True Then DrawRectangle(g2, tx + 1, ty + 1, 72, 72, 0, 0, 0, 255, 1)
                    Else
                        ' The highlighted variant adds 0.4 before dividing, which raises each
                        ' factor by 0.4/256, about 0.0016. For example, a red of 128 becomes
                        ' 0.5016 instead of 0.5.
                        er = ((0.4 + game.Data.PeopleObj(people).Red + hisRed) / 256)
                        eg = ((0.4 + game.Data.PeopleObj(people).Green + hisGreen) / 256)
                        eb = ((0.4 + game.Data.PeopleObj(people).Blue + hisBlue) / 256)
                        If er > 1 Then er = 1
                        If eg > 1 Then eg = 1
                        If eb > 1 Then eb = 1
                        If er < 0 Then er = 0
                        If eg < 0 Then eg = 0
                        If eb < 0 Then eb = 0
                        Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERBIG, 0), tx, ty, -1 + er, -1 + eg, -1 + eb, 1)
                        If tested = True And ShowAttacker = True Then DrawRectangle(g2, tx, ty, 74, 74, 255, 255, 255, 255, 1)
                        If tested = True And ShowAttacker = True Then DrawRectangle(g2, tx + 1, ty + 1, 72, 72, 0, 0, 0, 255, 1)
                    End If
                Else
                    ' When the people has no colour (Red of -1) but the historical offset is
                    ' non-zero, the default counter is tinted with the regime colour plus the
                    ' offset, so the offset takes effect. With no offset, the pre-rendered
                    ' TempCounterBig is drawn as it is, or TempCounterBigHigh when highlighted.
                    If hisRed <> 0 Or hisGreen <> 0 Or hisBlue <> 0 Then
                        If prefhighlight = False Then
                            er = ((game.Data.RegimeObj(myUnit).Red + hisRed) / 256)
                            eg = ((game.Data.RegimeObj(myUnit).Green + hisGreen) / 256)
                            eb = ((game.Data.RegimeObj(myUnit).Blue + hisBlue) / 256)
                            If er > 1 Then er = 1
                            If eg > 1 Then eg = 1
                            If eb > 1 Then eb = 1
                            If er < 0 Then er = 0
                            If eg < 0 Then eg = 0
                            If eb < 0 Then eb = 0
                            Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERBIG, 0), tx, ty, -1 + er, -1 + eg, -1 + eb, 1)
                            If tested = True And ShowAttacker = True Then DrawRectangle(g2, tx, ty, 74, 74, 255, 255, 255, 255, 1)
                            If tested = True And ShowAttacker = True Then DrawRectangle(g2, tx + 1, ty + 1, 72, 72, 0, 0, 0, 255, 1)
                        Else
                            er = ((0.4 + game.Data.RegimeObj(myUnit).Red + hisRed) / 256)
                            eg = ((0.4 + game.Data.RegimeObj(myUnit).Green + hisGreen) / 256)
                            eb = ((0.4 + game.Data.RegimeObj(myUnit).Blue + hisBlue) / 256)
                            If er > 1 Then er = 1
                            If eg > 1 Then eg = 1
                            If eb > 1 Then eb = 1
                            If er < 0 Then er = 0
                            If eg < 0 Then eg = 0
                            If eb < 0 Then eb = 0
                            Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERBIG, 0), tx, ty, -1 + er, -1 + eg, -1 + eb, 1)
                            If tested = True And ShowAttacker = True Then DrawRectangle(g2, tx, ty, 74, 74, 255, 255, 255, 255, 1)
                            If tested = True And ShowAttacker = True Then DrawRectangle(g2, tx + 1, ty + 1, 72, 72, 0, 0, 0, 255, 1)
                        End If
                    Else
                        If prefhighlight = False Then
                            DrawSimple(g2, game.Data.RegimeObj(fontcol).TempCounterBig, tx, ty)
                            If tested = True And ShowAttacker = True Then DrawRectangle(g2, tx, ty, 74, 74, 255, 255, 255, 255, 1)
                            If tested = True And ShowAttacker = True Then DrawRectangle(g2, tx + 1, ty + 1, 72, 72, 0, 0, 0, 255, 1)
                        Else
                            DrawSimple(g2, game.Data.RegimeObj(fontcol).TempCounterBigHigh, tx, ty)
                            If tested = True And ShowAttacker = True Then DrawRectangle(g2, tx, ty, 74, 74, 255, 255, 255, 255, 1)
                            If tested = True And ShowAttacker = True Then DrawRectangle(g2, tx + 1, ty + 1, 72, 72, 0, 0, 0, 255, 1)
                        End If
                    End If
                End If
            End If

        Else
            ' In preview mode, a regime counter is drawn only when both OverruleHis and
            ' OverruleRegime are given. With only OverruleHis, no background is drawn here, and
            ' the later layers go onto whatever the target already holds.
            If OverruleHis > -1 And OverruleRegime > -1 Then
                If OverruleRegime > -1 Then
                    If IsNothing(game.Data.RegimeObj(OverruleRegime).TempCounterBig) Then game.Data.RegimeObj(OverruleRegime).DoTempCounterBig()
                End If

                DrawSimple(g2, game.Data.RegimeObj(OverruleRegime).TempCounterBig, tx, ty)
            End If


        End If

        '--- HQ colour bar, cards, flag and unit symbol ---------------------------
        If OverruleHis = -1 Then
            ' symbolX is the horizontal shift for the unit or HQ symbol. It starts at 0 and
            ' changes only for minimalist counters on products below 6.
            symbolX = 0

            ' The HQ band fades from the HQ's own colour to a darker shade, with each channel
            ' lowered by 66 and floored at 0. Example: HQ colour (200, 40, 120) fades to (134, 0,
            ' 54). Minimalist counters instead wash the whole 72x72 inside in the HQ colour: alpha
            ' 100 for the viewer's own HQ or before round 1, alpha 20 otherwise.
            If mySector.x > 1 AndAlso HQ > -1 Then
                er = game.Data.UnitObj(HQ).Red
                eg = game.Data.UnitObj(HQ).Green
                eb = game.Data.UnitObj(HQ).Blue
                sr = er - 66
                sg = eg - 66
                sb = eb - 66
                If sr < 0 Then sr = 0
                If sg < 0 Then sg = 0
                If sb < 0 Then sb = 0
                If game.EditObj.PrefMinimalistCounter Then
                    If game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(HQ).Regime Then
                        DrawBlock(g2, tx + 1, ty + 1, 72, 72, er, eg, eb, 100)
                    Else
                        DrawBlock(g2, tx + 1, ty + 1, 72, 72, er, eg, eb, 20)
                    End If
                ElseIf game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(HQ).Regime Then
                    ' With RuleVar(847) at 1, the band is 18 px wide at alpha 170 for every
                    ' regime. Otherwise it is 14 px wide: fully opaque for the viewer's own HQ or
                    ' before round 1, alpha 128 for other regimes.
                    If game.Data.RuleVar(847) = 1 Then
                        DrawBlockGradient2(g2, tx + 1, ty + 1, 18, 72, Color.FromArgb(170, er, eg, eb), Color.FromArgb(170, sr, sg, sb))
                    Else
                        DrawBlockGradient2(g2, tx + 1, ty + 1, 14, 72, Color.FromArgb(255, er, eg, eb), Color.FromArgb(255, sr, sg, sb))
                    End If
                ElseIf game.Data.RuleVar(847) = 1 Then
                    DrawBlockGradient2(g2, tx + 1, ty + 1, 18, 72, Color.FromArgb(170, er, eg, eb), Color.FromArgb(170, sr, sg, sb))
                Else
                    DrawBlockGradient2(g2, tx + 1, ty + 1, 14, 72, Color.FromArgb(128, er, eg, eb), Color.FromArgb(128, sr, sg, sb))
                End If
            End If

            If game.EditObj.PrefMinimalistCounter = False Then
                ' One mini card is drawn per card in the historical unit's hand, up to maxCards.
                ' HandCardCounter is a last index, so the count is that value plus 1. Example:
                ' HandCardCounter 6 gives 7 cards, capped at 5 and stacked 6 px apart from ty + 31
                ' to ty + 55. A positive RuleVar(909) lowers the cap to 1. Cards show only on HQs
                ' with a historical unit owned by, or allied with, the viewer's regime.
                maxCards = 5
                If game.Data.RuleVar(909) > 0 Then maxCards = 1
                If game.Data.UnitObj(nr).IsHQ AndAlso game.Data.UnitObj(nr).Historical > -1 AndAlso game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.UnitObj(nr).Regime, False) Then
                    cr = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).HandCardCounter + 1
                    If cr > 0 Then
                        For maxcr = 1 To Math.Min(cr, maxCards)
                            DrawSimple(g2, BitmapStore.GetBitmap(game.MINICARDBIG, 0), tx + 2, ty + 25 + 6 * maxcr)
                        Next
                    End If
                End If
                If game.Data.UnitObj(nr).IsHQ And game.Data.RuleVar(909) > 0 AndAlso game.Data.UnitObj(nr).Historical > -1 AndAlso game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.UnitObj(nr).Regime, False) Then
                    ' When RuleVar(909) is positive, every historical variable of the HQ whose
                    ' type equals that rule value is written with DrawTextVertEasier at the left
                    ' edge. Its position is ty + 62 minus half the measured width, so the text is
                    ' centred on ty + 62. Several matching entries land on the same spot.
                    cr = game.Data.UnitObj(nr).Historical
                    For maxcr = 0 To game.Data.HistoricalUnitObj(cr).HisVarCount
                        If game.Data.HistoricalUnitObj(cr).HisVarType(maxcr) = game.Data.RuleVar(909) Then
                            TXT = Trim(Str(game.Data.HistoricalUnitObj(cr).HisVarValue(maxcr)))
                            s3 = g2.MeasureString(TXT, game.BradatroFont16)
                            DrawTextVertEasier(g2, TXT, game.BradatroFont16, tx - 1, ty + 62 - s3.Width / 2)
                        End If
                    Next
                End If
                'national flag top left
                If game.Data.RuleVar(847) = 1 Then
                    ' Under RuleVar(847) = 1, flag sprite variant 1 is drawn at tx + 2; otherwise
                    ' variant 0 is drawn at tx + 4.
                    DrawSimple(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(fontcol).NationalIconSprite, 1), tx + 2, ty + 1)
                Else
                    DrawSimple(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(fontcol).NationalIconSprite, 0), tx + 4, ty + 1)
                End If
            End If

            ' SFMaxWeight starts at -1, so the first group to receive any total, even 0, becomes
            ' the leader.
            SFMaxWeight = -1
            If mySector.x > 1 Then
                If game.Data.UnitObj(nr).IsHQ = False Then
                    'find the symbol group with the most weight
                    For CouRes = 0 To game.Data.UnitObj(nr).SFCount
                        ' First pass: each subformation adds SymbolWeight times Qty to its symbol
                        ' group's running total. A group becomes leader as soon as its total
                        ' exceeds the current maximum. Example: an infantry group with weight 2
                        ' and 10 items totals 20, and a tank group with weight 5 and 3 items
                        ' totals 15, so infantry wins. When totals are equal, the group that
                        ' reached the total first stays leader.
                        p = game.Data.UnitObj(nr).SFList(CouRes)
                        sfType = game.Data.SFObj(p).Type
                        qty = game.Data.SFObj(p).Qty
                        ' On a sea hex of the selected map, subformation types whose Theater is
                        ' not 1 are left out of the vote by setting sfType to -1. Units off the
                        ' map (X of -1) skip this check.
                        If game.Data.UnitObj(nr).X > -1 AndAlso sfType > -1 AndAlso (game.Data.SFTypeObj(sfType).Theater <> 1 And game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.UnitObj(nr).X, game.Data.UnitObj(nr).Y).LandscapeType).IsSea) Then
                            sfType = -1
                        End If
                        If sfType > -1 Then
                            symGroup = game.Data.SFTypeObj(sfType).SymbolGroup
                            symWeight = game.Data.SFTypeObj(sfType).SymbolWeight
                            If symGroup > -1 Then
                                SFBaseTypeDone(symGroup) += symWeight * qty
                                If SFBaseTypeDone(symGroup) > SFMaxWeight Then
                                    SFMaxWeight = SFBaseTypeDone(symGroup)
                                    SFMaxNr = symGroup
                                End If
                            End If
                        End If
                    Next

                    ' VB's And binds tighter than Or. The second pass therefore runs when SFMaxNr
                    ' is above -1, when the unit is historical in HideUnit mode 2, or whenever
                    ' RuleVar(344) is 0.
                    If SFMaxNr > -1 Or (game.Data.UnitObj(nr).Historical > -1 And game.EditObj.HideUnit = 2 Or game.Data.RuleVar(344) = 0) Then
                        'within that group find the type with the most weight
                        bestGroup = SFMaxNr
                        ' Second pass: the array is cleared from 0 to SFTypeCounter and reused per
                        ' subformation type. Only types in the winning group count, and the
                        ' heaviest becomes SFMaxNr, which supplies the symbol. SFMaxWeight
                        ' restarts at 0 here, so a type needs a positive total to win.
                        SFMaxNr = -1
                        SFMaxWeight = 0
                        For index = 0 To game.Data.SFTypeCounter
                            SFBaseTypeDone(index) = 0
                        Next
                        For index = 0 To game.Data.UnitObj(nr).SFCount
                            p = game.Data.UnitObj(nr).SFList(index)
                            sfType = game.Data.SFObj(p).Type
                            qty = game.Data.SFObj(p).Qty
                            symGroup = game.Data.SFTypeObj(sfType).SymbolGroup
                            symWeight = game.Data.SFTypeObj(sfType).SymbolWeight
                            If symGroup = bestGroup Then
                                SFBaseTypeDone(sfType) += symWeight * qty
                                If SFBaseTypeDone(sfType) > SFMaxWeight Then
                                    SFMaxWeight = SFBaseTypeDone(sfType)
                                    SFMaxNr = sfType
                                End If
                            End If
                        Next

                        If SFMaxNr > -1 Or game.Data.UnitObj(nr).Historical > -1 And game.EditObj.HideUnit = 2 Then
                            ' p holds the main sprite and q an overlay sprite; -1 means none. The
                            ' plain draws further down require p > 0 and q > 0.
                            p = -1
                            q = -1
                            ' This is the coloured-symbol path, used when RuleVar(871) is positive
                            ' and a type was found. For a mirrored regime, the transform flips the
                            ' drawing horizontally. GDI+ Matrix operations prepend by default, so
                            ' a point x maps to 90 - x on the internal bitmap. On a caller surface
                            ' it maps to 2*tx + 90 - x, which reflects the counter about x = tx +
                            ' 45.
                            If game.Data.RuleVar(871) > 0 And SFMaxNr > -1 Then
                                If game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Mirror Then
                                    MirrorMatrixSymbol = New Drawing2D.Matrix
                                    MirrorMatrixSymbol.Scale(-1, 1)
                                    If IsNothing(toG) Then
                                        MirrorMatrixSymbol.Translate(-90, 0)
                                    Else
                                        MirrorMatrixSymbol.Translate(-(2 * tx + 90), 0)
                                    End If
                                    g2.Transform = MirrorMatrixSymbol
                                End If

                                p = -1
                                If SFMaxNr > -1 Then p = game.Data.SFTypeObj(SFMaxNr).SymbolColBigSpriteID
                                ' A sprite whose file name is "systemgraphics/trans.bmp" counts as
                                ' no sprite, so that layer is skipped.
                                If game.Data.SFTypeObj(SFMaxNr).SymbolColBigFileName = "systemgraphics/trans.bmp" Then p = -1
                                If myUnit > -1 And SFMaxNr > -1 Then
                                    ' Regime-specific art replaces the type's default sprite. The
                                    ' regime's ExtraGraphicUse is checked first; the people's is
                                    ' used only when the regime's is -1. Every ExtraCode entry is
                                    ' scanned, and the last match wins.
                                    If game.Data.RegimeObj(myUnit).ExtraGraphicUse > -1 Then
                                        For cr = 0 To game.Data.SFTypeObj(SFMaxNr).ExtraCounter
                                            If game.Data.SFTypeObj(SFMaxNr).ExtraCode(cr) = game.Data.RegimeObj(myUnit).ExtraGraphicUse Then
                                                p = game.Data.SFTypeObj(SFMaxNr).ExtraSymbolColBigSpriteID(cr)
                                                If game.Data.SFTypeObj(SFMaxNr).ExtraSymbolColBigFileName(cr) = "systemgraphics/trans.bmp" Then p = -1
                                            End If
                                        Next
                                    ElseIf game.Data.PeopleObj(people).ExtraGraphicUse > -1 Then
                                        For cr = 0 To game.Data.SFTypeObj(SFMaxNr).ExtraCounter
                                            If game.Data.SFTypeObj(SFMaxNr).ExtraCode(cr) = game.Data.PeopleObj(people).ExtraGraphicUse Then
                                                p = game.Data.SFTypeObj(SFMaxNr).ExtraSymbolColBigSpriteID(cr)
                                                If game.Data.SFTypeObj(SFMaxNr).ExtraSymbolColBigFileName(cr) = "systemgraphics/trans.bmp" Then p = -1
                                            End If
                                        Next
                                    End If
                                End If

                                If p > -1 Then
                                    offX = 0
                                    offY = 0
                                    ' Sprites narrower than 70 px are pushed to the right edge and
                                    ' 4 px down, using offX = 74 - width. For example, a 40 px
                                    ' sprite starts at tx + 34. Wider sprites start at the
                                    ' top-left corner.
                                    gfxWidth = BitmapStore.GetWidth(p, 0)
                                    gfxHeight = BitmapStore.Getheight(p, 0)
                                    If gfxWidth < 70 Then
                                        offX = 74 - gfxWidth
                                        offY = 4
                                    End If
                                    ' BaseColor chooses the tint. 0 draws the sprite as stored,
                                    ' and 1 to 4 use the regime's first to fourth colour sets
                                    ' divided by 256. 5 and 6 blend the first colour set with
                                    ' fixed amounts. Examples: with 5, red 255 gives (255 +
                                    ' 392)/1024, about 0.63; with 6, green 100 gives (100 +
                                    ' 200)/512, about 0.59. Any other value draws nothing.
                                    BaseCol = game.Data.SFTypeObj(SFMaxNr).BaseColor
                                    er = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Red
                                    eg = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Green
                                    eb = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Blue
                                    If BaseCol = 0 Then
                                        DrawScaled(g2, BitmapStore.GetBitmap(p, 0), tx + offX, ty + offY, gfxWidth, gfxHeight, False)
                                    ElseIf BaseCol = 1 Then
                                        DrawScaledColorized2(g2, BitmapStore.GetBitmap(p, 0), tx + offX, ty + offY, gfxWidth, gfxHeight, gfxWidth, gfxHeight, er / 256, eg / 256, eb / 256, 1)
                                    ElseIf BaseCol = 2 Then
                                        er = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Red2
                                        eg = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Green2
                                        eb = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Blue2
                                        DrawScaledColorized2(g2, BitmapStore.GetBitmap(p, 0), tx + offX, ty + offY, gfxWidth, gfxHeight, gfxWidth, gfxHeight, er / 256, eg / 256, eb / 256, 1)
                                    ElseIf BaseCol = 3 Then
                                        er = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Red3
                                        eg = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Green3
                                        eb = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Blue3
                                        DrawScaledColorized2(g2, BitmapStore.GetBitmap(p, 0), tx + offX, ty + offY, gfxWidth, gfxHeight, gfxWidth, gfxHeight, er / 256, eg / 256, eb / 256, 1)
                                    ElseIf BaseCol = 4 Then
                                        er = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Red4
                                        eg = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Green4
                                        eb = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Blue4
                                        DrawScaledColorized2(g2, BitmapStore.GetBitmap(p, 0), tx + offX, ty + offY, gfxWidth, gfxHeight, gfxWidth, gfxHeight, er / 256, eg / 256, eb / 256, 1)
                                    ElseIf BaseCol = 5 Then
                                        DrawScaledColorized2(g2, BitmapStore.GetBitmap(p, 0), tx + offX, ty + offY, gfxWidth, gfxHeight, gfxWidth, gfxHeight, (er + 392) / 1024, (eg + 392) / 1024, (eb + 392) / 1024, 1)
                                    ElseIf BaseCol = 6 Then
                                        DrawScaledColorized2(g2, BitmapStore.GetBitmap(p, 0), tx + offX, ty + offY, gfxWidth, gfxHeight, gfxWidth, gfxHeight, (er + 80) / 512, (eg + 200) / 512, (eb + 80) / 512, 1)
                                    End If
                                End If

                                q = -1
                                If SFMaxNr > -1 Then q = game.Data.SFTypeObj(SFMaxNr).SymbolColBigSprite2ID
                                If game.Data.SFTypeObj(SFMaxNr).SymbolColBigFileName2 = "systemgraphics/trans.bmp" Then q = -1
                                If myUnit > -1 And SFMaxNr > -1 Then
                                    If game.Data.RegimeObj(myUnit).ExtraGraphicUse > -1 Then
                                        For cr = 0 To game.Data.SFTypeObj(SFMaxNr).ExtraCounter
                                            If game.Data.SFTypeObj(SFMaxNr).ExtraCode(cr) = game.Data.RegimeObj(myUnit).ExtraGraphicUse Then
                                                q = game.Data.SFTypeObj(SFMaxNr).ExtraSymbolColBigSprite2ID(cr)
                                                If game.Data.SFTypeObj(SFMaxNr).ExtraSymbolColBigFileName2(cr) = "systemgraphics/trans.bmp" Then q = -1
                                            End If
                                        Next
                                    ElseIf game.Data.PeopleObj(people).ExtraGraphicUse > -1 Then
                                        For cr = 0 To game.Data.SFTypeObj(SFMaxNr).ExtraCounter
                                            If game.Data.SFTypeObj(SFMaxNr).ExtraCode(cr) = game.Data.PeopleObj(people).ExtraGraphicUse Then
                                                q = game.Data.SFTypeObj(SFMaxNr).ExtraSymbolColBigSprite2ID(cr)
                                                If game.Data.SFTypeObj(SFMaxNr).ExtraSymbolColBigFileName2(cr) = "systemgraphics/trans.bmp" Then q = -1
                                            End If
                                        Next
                                    End If
                                End If

                                If q > -1 Then
                                    offX = 0
                                    offY = 0
                                    If BitmapStore.GetWidth(q, 0) < 70 Then
                                        offX = 74 - BitmapStore.GetWidth(q, 0)
                                        offY = 4
                                    End If
                                    ' The second layer goes on top of the coloured base without a
                                    ' tint, using the same right-alignment rule for narrow
                                    ' sprites. The transform is reset only after both layers, so a
                                    ' mirrored regime mirrors both.
                                    DrawSimple(g2, BitmapStore.GetBitmap(q, 0), tx + offX, ty + offY)
                                End If
                                g2.ResetTransform()
                            End If

                            ' And binds tighter than Or here too. The plain symbol path therefore
                            ' runs when RuleVar(871) is zero or less, or when the coloured path
                            ' found neither sprite. Once a coloured layer exists, this path is
                            ' skipped.
                            If game.Data.RuleVar(871) <= 0 Or q = -1 And p = -1 Then
                                If SFMaxNr > -1 Then p = game.Data.SFTypeObj(SFMaxNr).SymbolSpriteID
                                q = -1
                                ' The override rule matches the coloured path: the regime's
                                ' ExtraGraphicUse first, otherwise the people's, and the last
                                ' matching ExtraCode wins.
                                If myUnit > -1 And SFMaxNr > -1 Then
                                    If game.Data.RegimeObj(myUnit).ExtraGraphicUse > -1 Then
                                        For cr = 0 To game.Data.SFTypeObj(SFMaxNr).ExtraCounter
                                            If game.Data.SFTypeObj(SFMaxNr).ExtraCode(cr) = game.Data.RegimeObj(myUnit).ExtraGraphicUse Then
                                                p = game.Data.SFTypeObj(SFMaxNr).ExtraSymbolSpriteID(cr)
                                            End If
                                        Next
                                    ElseIf game.Data.PeopleObj(people).ExtraGraphicUse > -1 Then
                                        For cr = 0 To game.Data.SFTypeObj(SFMaxNr).ExtraCounter
                                            If game.Data.SFTypeObj(SFMaxNr).ExtraCode(cr) = game.Data.PeopleObj(people).ExtraGraphicUse Then
                                                p = game.Data.SFTypeObj(SFMaxNr).ExtraSymbolSpriteID(cr)
                                            End If
                                        Next
                                    End If
                                End If

                                ' In historical display (HideUnit 2, RuleVar(344) 1, historical
                                ' unit), the type symbol is replaced. The main sprite is the
                                ' historical unit's SmallGfx, looked up through SmallPicNr.
                                ' Failing that, its Counter indexes game.NATO when the value lies
                                ' between 1 and the array's upper bound. The overlay q becomes the
                                ' designation picture for the unit's historical sub-part,
                                ' preferring the small version.
                                If game.EditObj.HideUnit = 2 AndAlso (game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1) Then
                                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx > -1 Then
                                        p = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx)
                                    Else
                                        p = -1
                                    End If
                                    If p = -1 And game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter > 0 And game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter <= game.NATO.GetUpperBound(0) Then
                                        p = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter)
                                    End If
                                    symbolY = 12
                                    If game.Data.UnitObj(nr).HistoricalSubPart > -1 Then
                                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).DesignationSmall(game.Data.UnitObj(nr).HistoricalSubPart) > 0 Then
                                            q = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).DesignationSmall(game.Data.UnitObj(nr).HistoricalSubPart))
                                        ElseIf game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Designation(game.Data.UnitObj(nr).HistoricalSubPart) > 0 Then
                                            q = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Designation(game.Data.UnitObj(nr).HistoricalSubPart))
                                        End If
                                    End If
                                End If

                                myUnit = game.Data.UnitObj(nr).Regime
                                ' These nudges add up. Minimalist counters on products below 6
                                ' move 7 px left, and in the listed case 6 px down. With
                                ' RuleVar(847) at 1, the symbol moves 6 px up in HideUnit mode 2
                                ' and 5 px down in mode 1. Example: a historical symbol in mode 2
                                ' with RuleVar(847) 1 ends at symbolY 12 - 6 = 6.
                                If game.EditObj.PrefMinimalistCounter AndAlso game.Data.Product < 6 Then symbolX -= 7
                                If game.EditObj.PrefMinimalistCounter And game.Data.RuleVar(999) = 1 And game.EditObj.HideUnit = 1 And game.Data.UnitObj(nr).IsHQ = False AndAlso game.Data.Product < 6 Then symbolY += 6
                                If game.Data.RuleVar(847) = 1 And game.EditObj.HideUnit = 2 Then symbolY -= 6
                                If game.Data.RuleVar(847) = 1 And game.EditObj.HideUnit = 1 Then symbolY += 5

                                If myUnit > -1 And SFMaxNr > -1 Then
                                    If game.Data.SFTypeObj(SFMaxNr).SymbolOverrule Then
                                        er = 1
                                        eg = 1
                                        eb = 1
                                    Else
                                        er = 1
                                        eg = 1
                                        eb = 1
                                    End If
                                    ' Historical units shown in HideUnit mode 2 are not mirrored,
                                    ' so their historical pictures keep their orientation. On a
                                    ' mirrored minimalist counter below product 6, symbolX becomes
                                    ' 9, replacing the earlier shift of -7.
                                    If game.Data.RegimeObj(myUnit).Mirror And Not (game.EditObj.HideUnit = 2 And game.Data.UnitObj(nr).Historical > -1) Then
                                        MirrorMatrix = New Drawing2D.Matrix
                                        MirrorMatrix.Scale(-1, 1)
                                        If IsNothing(toG) Then
                                            MirrorMatrix.Translate(-90, 0)
                                        Else
                                            MirrorMatrix.Translate(-(2 * tx + 90), 0)
                                        End If
                                        g2.Transform = MirrorMatrix
                                        If game.EditObj.PrefMinimalistCounter AndAlso game.Data.Product < 6 Then symbolX = 9
                                    End If
                                    ' Only the main symbol p is drawn under the mirror transform.
                                    ' ResetTransform runs before the overlay q, so designations
                                    ' are never flipped. Own units that already moved or attacked
                                    ' get factors divided by 1.2: a factor of 1 becomes about
                                    ' 0.83, so Draw receives about -0.17. Units that cannot move
                                    ' get halved factors and 0.5 as the last argument.
                                    If canmove Or game.EditObj.PrefMinimalistCounter Then
                                        If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove Or game.Data.UnitObj(nr).DidAttack) Then
                                            If p > 0 Then Draw(g2, BitmapStore.GetBitmap(p, 1), symbolX + tx, ty + symbolY, -1 + er / 1.2, -1 + eg / 1.2, -1 + eb / 1.2, 1)
                                            g2.ResetTransform()
                                            If q > 0 Then Draw(g2, BitmapStore.GetBitmap(q, 1), symbolX + tx, ty + symbolY, -1 + er / 1.2, -1 + eg / 1.2, -1 + eb / 1.2, 1)
                                        ElseIf er = 1 And eg = 1 And eb = 1 Then
                                            If p > 0 Then DrawSimple(g2, BitmapStore.GetBitmap(p, 1), symbolX + tx, ty + symbolY)
                                            g2.ResetTransform()
                                            If q > 0 Then DrawSimple(g2, BitmapStore.GetBitmap(q, 1), symbolX + tx, ty + symbolY)
                                        Else
                                            If p > 0 Then Draw(g2, BitmapStore.GetBitmap(p, 1), symbolX + tx, ty + symbolY, -1 + er, -1 + eg, -1 + eb, 1)
                                            g2.ResetTransform()
                                            If q > 0 Then Draw(g2, BitmapStore.GetBitmap(q, 1), symbolX + tx, ty + symbolY, -1 + er, -1 + eg, -1 + eb, 1)
                                        End If
                                    Else
                                        If p > 0 Then Draw(g2, BitmapStore.GetBitmap(p, 1), symbolX + tx, ty + symbolY, -1 + er / 2, -1 + eg / 2, -1 + eb / 2, 0.5)
                                        g2.ResetTransform()
                                        If q > 0 Then Draw(g2, BitmapStore.GetBitmap(q, 1), symbolX + tx, ty + symbolY, -1 + er / 2, -1 + eg / 2, -1 + eb / 2, 0.5)
                                    End If
                                Else
                                    ' With no owning regime or no chosen type, the sprites are
                                    ' drawn without tint, and the transform is cleared between
                                    ' them.
                                    If p > 0 Then DrawSimple(g2, BitmapStore.GetBitmap(p, 1), symbolX + tx, ty + symbolY)
                                    g2.ResetTransform()
                                    If q > 0 Then DrawSimple(g2, BitmapStore.GetBitmap(q, 1), symbolX + tx, ty + symbolY)
                                End If
                            End If
                        End If
                    End If
                Else
                    'HQ symbol
                    If game.EditObj.HideUnit = 2 AndAlso (game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1) Then symbolY = 8
                    ' HQs draw their symbol at the very top, with symbolY 0. The sprite is the
                    ' fontcol regime's HQSpriteNr unless the historical unit supplies a SmallGfx
                    ' or a positive NATO Counter.
                    If game.Data.UnitObj(nr).IsHQ Then symbolY = 0
                    SFMaxNr = -1
                    myUnit = game.Data.UnitObj(nr).Regime
                    If myUnit > -1 Then
                        p = game.Data.RegimeObj(fontcol).HQSpriteNr
                        If game.Data.UnitObj(nr).Historical > -1 Then
                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx > -1 Then
                                p = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx)
                            ElseIf game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter > 0 Then
                                p = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter)
                            End If
                        End If
                        ' Unless HQSpriteOverrule is set, the HQ sprite is tinted with the
                        ' regime's second colour scaled to 0..1; for example, Red2 128 gives 0.5.
                        ' With the overrule, all factors are 1.
                        If game.Data.RegimeObj(fontcol).HQSpriteOverrule = False Then
                            er = game.Data.RegimeObj(fontcol).Red2 / 256
                            eg = game.Data.RegimeObj(fontcol).Green2 / 256
                            eb = game.Data.RegimeObj(fontcol).Blue2 / 256
                        Else
                            er = 1
                            eg = 1
                            eb = 1
                        End If
                        If game.EditObj.PrefMinimalistCounter And OverruleHis = -1 AndAlso game.Data.Product < 6 Then symbolX -= 9
                        ' HQ symbols are dimmed the same way as unit symbols: factors divided by
                        ' 1.2 after moving or attacking, and 0.5 as the last argument when the
                        ' unit cannot move. HQ symbols are never mirrored.
                        If canmove Or game.EditObj.PrefMinimalistCounter Then
                            If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove Or game.Data.UnitObj(nr).DidAttack) And game.EditObj.PrefMinimalistCounter = False Then
                                Draw(g2, BitmapStore.GetBitmap(p, 1), symbolX + tx, ty + symbolY, -1 + er / 1.2, -1 + eg / 1.2, -1 + eb / 1.2, 1)
                            Else
                                Draw(g2, BitmapStore.GetBitmap(p, 1), symbolX + tx, ty + symbolY, -1 + er, -1 + eg, -1 + eb, 1)
                            End If
                        Else
                            Draw(g2, BitmapStore.GetBitmap(p, 1), symbolX + tx, ty + symbolY, -1 + er, -1 + eg, -1 + eb, 0.5)
                        End If
                    End If
                End If
            End If
        End If

        '--- Regime text colours and power of the unit ---------------------------
        If OverruleHis = -1 Then
            ' Text colours come from the fontcol regime's second colour set as raw 0 to 255
            ' values. After a move they are divided by 1.2; Color.FromArgb takes Integers, so VB
            ' rounds the Single result, and 200 becomes 166.67, then 167.
            myUnit = game.Data.UnitObj(nr).Regime
            er = game.Data.RegimeObj(fontcol).Red2
            eg = game.Data.RegimeObj(fontcol).Green2
            eb = game.Data.RegimeObj(fontcol).Blue2
            sr = 0
            sb = 0
            sg = 0
            If er < 128 And eg < 128 And eb < 128 Then
                sr = 255
                sb = 255
                sg = 255
            End If

            ' At visibility level 2, GetPower receives mySector.y; otherwise it receives -1 and
            ' the caller's FullRecon. RuleVar(847) changes only the final argument.
            If mySector.x = 2 Then
                If game.Data.RuleVar(847) = 1 Then
                    CouRes = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, mySector.y, False, True)
                Else
                    CouRes = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, mySector.y, False, False)
                End If
            Else
                If game.Data.RuleVar(847) = 1 Then
                    CouRes = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, -1, FullRecon, True)
                Else
                    CouRes = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, -1, FullRecon, False)
                End If
            End If
        End If
        ' The power figure is capped at 999. OverrulePower replaces it when it is 0 or more. -9999
        ' fails that first test and is kept as the "gaping hole" marker, which suppresses the name
        ' block below through CouRes <> -9999. In preview mode without OverrulePower, CouRes keeps
        ' its initial 0.
        If CouRes > 999 Then CouRes = 999
        If OverrulePower > -1 Then
            CouRes = OverrulePower
        ElseIf OverrulePower = -9999 Then
            CouRes = -9999 'gaping hole
        End If
        ' power keeps the final figure because CouRes is later reused for stockpile, supply and
        ' readiness percentages. The power bar reads power.
        power = CouRes
        ' Preview text uses the overrule regime's second colour. Without OverruleRegime in preview
        ' mode, er, eg and eb keep their initial 0, which is black.
        If OverruleHis > -1 And OverruleRegime > -1 Then
            er = game.Data.RegimeObj(OverruleRegime).Red2
            eg = game.Data.RegimeObj(OverruleRegime).Green2
            eb = game.Data.RegimeObj(OverruleRegime).Blue2
        End If


        ' currentWidth is the running x offset of the text. The name and power placements below
        ' add to this base of 16 or replace it.
        currentWidth = 16

        If mySector.x > 1 Or OverruleHis > -1 Then
            'display information on the counter if the unit is historical and hideunit mode 2

            If OverruleHis = -1 Then
                ' hisNr is the historical record whose name is shown: the unit's own, or
                ' OverruleHis in preview mode.
                hisNr = game.Data.UnitObj(nr).Historical
            Else
                hisNr = OverruleHis
            End If

            If (game.EditObj.HideUnit = 2 And hisNr > -1) Or game.Data.RuleVar(847) = 1 Then

                If hisNr > -1 And CouRes <> -9999 Then

                    '1. First create the correct counter string
                    s = game.Data.HistoricalUnitObj(hisNr).CounterString
                    ' The first letter is upper-cased. Str(Val(s)) then rebuilds the leading
                    ' number, so Trim(s) equals Trim(counter1) only for a bare number. "12" gives
                    ' " 12" and matches; "12th Guards" also gives " 12", does not match, and takes
                    ' the name branch.
                    s = UCase(Left(s, 1)) + Mid(s, 2)
                    counter1 = Str(Val(s))
                    Dim noteven As Integer = 0
                    ' noteven moves the name 4 px down on minimalist counters below product 6 when
                    ' RuleVar(999) is 1, HideUnit is 1, and the unit is not an HQ.
                    If game.EditObj.PrefMinimalistCounter = True And game.Data.RuleVar(999) = 1 And game.EditObj.HideUnit = 1 And game.Data.UnitObj(nr).IsHQ = False AndAlso game.Data.Product < 6 Then noteven = 4

                    If Trim(s) = Trim(counter1) Then
                        'Only number is given
                        s = Trim(s)
                        ' counter1 becomes only the ordinal suffix; the number is drawn in
                        ' stdFont1 and the suffix after it in stdFont2. Adding 10 and 100 before
                        ' Mod leaves positive values unchanged, and the teens always get "th". For
                        ' 21, 31 Mod 10 is 1 and 121 Mod 100 is 21, giving "st". For 11 the
                        ' results are 1 and 11, giving "th"; for 112 they are 2 and 12, also "th".
                        cr = CInt(Val(s))
                        counter1 = ""
                        If (cr + 10) Mod 10 = 1 And (cr + 100) Mod 100 <> 11 Then
                            counter1 = counter1 & "st"
                        ElseIf (cr + 10) Mod 10 = 2 And (cr + 100) Mod 100 <> 12 Then
                            counter1 = counter1 & "nd"
                        ElseIf (cr + 10) Mod 10 = 3 And (cr + 100) Mod 100 <> 13 Then
                            counter1 = counter1 & "rd"
                        Else
                            counter1 = counter1 & "th"
                        End If
                        ' Both parts are measured, and their combined width cr is centred in a 58
                        ' px field that starts at 16. For example, a combined width of 30 gives 16
                        ' + 14 = 30. Minimalist counters below product 6 centre across the full 74
                        ' px instead. s3 is left holding the number's width, which positions the
                        ' suffix below.
                        s3 = g2.MeasureString(counter1, stdFont2)
                        cr = CInt(s3.Width)
                        s3 = g2.MeasureString(s, stdFont1)
                        cr = CInt(cr + s3.Width)
                        currentWidth += CInt((58 - cr) / 2)

                        If game.EditObj.PrefMinimalistCounter AndAlso game.Data.Product < 6 Then
                            currentWidth = (74 - cr) / 2
                        End If


                        ct = 0
                        ' ct is 1 for real non-HQ units, whose designation goes at the top (ty +
                        ' 2). HQs and previews take the other branch and are written lower, at ty
                        ' + 22.
                        If OverruleHis <= -1 AndAlso game.Data.UnitObj(nr).IsHQ = False Then ct = 1

                        If ct = 1 Then
                            If canmove = True Or OverruleHis > -1 Or game.EditObj.PrefMinimalistCounter = True Then
                                If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove Or game.Data.UnitObj(nr).DidAttack) Then
                                    DrawTextColouredBradatroCounter(g2, Trim(s), stdFont1, tx + currentWidth, ty + 2 + noteven, Color.FromArgb(255, er / 1.2, eg / 1.2, eb / 1.2), False)
                                Else
                                    DrawTextColouredBradatroCounter(g2, Trim(s), stdFont1, tx + currentWidth, ty + 2 + noteven, Color.FromArgb(255, er, eg, eb), False)
                                End If
                            Else
                                DrawTextColouredBradatroCounter(g2, Trim(s), stdFont1, tx + currentWidth, ty + 2 + noteven, Color.FromArgb(128, er, eg, eb), False)
                            End If
                            ' The suffix starts 2 px before the end of the number, so the two
                            ' parts touch.
                            currentWidth += s3.Width - 2
                            If canmove = True Or OverruleHis > -1 Or game.EditObj.PrefMinimalistCounter = True Then
                                If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove Or game.Data.UnitObj(nr).DidAttack) Then
                                    DrawTextColouredBradatroCounter(g2, Trim(counter1), stdFont2, tx + currentWidth, ty + 2 + noteven, Color.FromArgb(255, er / 1.2, eg / 1.2, eb / 1.2), False)
                                Else
                                    DrawTextColouredBradatroCounter(g2, Trim(counter1), stdFont2, tx + currentWidth, ty + 2 + noteven, Color.FromArgb(255, er, eg, eb), False)
                                End If
                            Else
                                DrawTextColouredBradatroCounter(g2, Trim(counter1), stdFont2, tx + currentWidth, ty + 2 + noteven, Color.FromArgb(128, er, eg, eb), False)
                            End If
                        Else
                            If game.Data.UnitObj(nr).IsHQ Then
                                ' ty is a ByVal copy. Moving it 28 px down for HQs affects every
                                ' later draw in this call, including the frames at the end, but
                                ' not the caller's variable.
                                ty = ty + 28
                            End If
                            If canmove = True Or OverruleHis > -1 Or game.EditObj.PrefMinimalistCounter = True Then
                                If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove Or game.Data.UnitObj(nr).DidAttack) Then
                                    DrawTextColouredBradatroCounter(g2, Trim(s), stdFont1, tx + currentWidth, ty + 22, Color.FromArgb(255, er / 1.2, eg / 1.2, eb / 1.2), False)
                                Else
                                    DrawTextColouredBradatroCounter(g2, Trim(s), stdFont1, tx + currentWidth, ty + 22, Color.FromArgb(255, er, eg, eb), False)
                                End If
                            Else
                                DrawTextColoured(g2, Trim(s), stdFont1, tx + currentWidth, ty + 22, Color.FromArgb(128, er, eg, eb))
                            End If
                            currentWidth += s3.Width - 2
                            If canmove = True Or OverruleHis > -1 Or game.EditObj.PrefMinimalistCounter = True Then
                                If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove Or game.Data.UnitObj(nr).DidAttack) Then
                                    DrawTextColouredBradatroCounter(g2, Trim(counter1), stdFont2, tx + currentWidth, ty + 22, Color.FromArgb(255, er / 1.2, eg / 1.2, eb / 1.2), False)
                                Else
                                    DrawTextColouredBradatroCounter(g2, Trim(counter1), stdFont2, tx + currentWidth, ty + 22, Color.FromArgb(255, er, eg, eb), False)
                                End If
                            Else
                                DrawTextColouredBradatroCounter(g2, Trim(counter1), stdFont2, tx + currentWidth, ty + 22, Color.FromArgb(128, er, eg, eb), False)
                            End If
                        End If
                    Else
                        ct = 0
                        If OverruleHis <= -1 AndAlso game.Data.UnitObj(nr).IsHQ = False Then ct = 1

                        If ct = 1 Then
                            ' A name narrower than 60 px is centred in 56 px from x 16; a width of
                            ' 40 gives 16 + 8 = 24. Wider names use a 64 px field from x 12: a
                            ' width of 70 gives 12 - 3 = 9. Very long names can therefore start
                            ' left of the counter's edge.
                            s3 = g2.MeasureString(s, stdFont1)
                            cr = CInt(s3.Width)
                            currentWidth = 16 + CInt((56 - cr) / 2)

                            If game.EditObj.PrefMinimalistCounter AndAlso game.Data.Product < 6 Then
                                currentWidth = CInt((74 - cr) / 2) + 2
                            End If
                            If cr < 60 Then
                                If canmove = True Or OverruleHis > -1 Or game.EditObj.PrefMinimalistCounter = True Then
                                    If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove Or game.Data.UnitObj(nr).DidAttack) Then
                                        DrawTextColouredBradatroCounter(g2, Trim(s), stdFont1, tx + currentWidth, ty + 2 + noteven, Color.FromArgb(255, er / 1.2, eg / 1.2, eb / 1.2), False)
                                    Else
                                        DrawTextColouredBradatroCounter(g2, Trim(s), stdFont1, tx + currentWidth, ty + 2 + noteven, Color.FromArgb(255, er, eg, eb), False)
                                    End If
                                Else
                                    DrawTextColouredBradatroCounter(g2, Trim(s), stdFont1, tx + currentWidth, ty + 2 + noteven, Color.FromArgb(128, er, eg, eb), False)
                                End If
                            Else
                                s3 = g2.MeasureString(s, stdFont1)
                                cr = CInt(s3.Width)
                                currentWidth = 12 + CInt((64 - cr) / 2)

                                If game.EditObj.PrefMinimalistCounter AndAlso game.Data.Product < 6 Then
                                    currentWidth = (74 - cr) / 2
                                End If
                                If canmove = True Or OverruleHis > -1 Or game.EditObj.PrefMinimalistCounter = True Then
                                    If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove Or game.Data.UnitObj(nr).DidAttack) Then
                                        DrawTextColouredBradatroCounter(g2, Trim(s), stdFont1, tx + currentWidth, ty + 2, Color.FromArgb(255, er / 1.2, eg / 1.2, eb / 1.2), False)
                                    Else
                                        DrawTextColouredBradatroCounter(g2, Trim(s), stdFont1, tx + currentWidth, ty + 2, Color.FromArgb(255, er, eg, eb), False)
                                    End If
                                Else
                                    DrawTextColouredBradatroCounter(g2, Trim(s), stdFont1, tx + currentWidth, ty + 2, Color.FromArgb(128, er, eg, eb), False)
                                End If
                            End If
                        ElseIf game.Data.RuleVar(847) = 1 Then  'new font
                            s = Left(s, Len(s))
                            s3 = g2.MeasureString(s, game.BradatroFont3)
                            cr = CInt(s3.Width)
                            ' Characters are dropped from the end until the text is at most 60 px
                            ' wide in BradatroFont3. Text that is already short enough is left
                            ' whole.
                            Do Until cr <= 60
                                s = Left(s, Len(s) - 1)
                                s3 = g2.MeasureString(s, game.BradatroFont3)
                                cr = CInt(s3.Width)
                            Loop

                            ' The shortened name is centred in 64 px from the base of 16; a width
                            ' of 50 gives 16 + 7 = 23. It is drawn low on the counter, at ty + 44.
                            currentWidth += CInt((64 - cr) / 2)

                            If game.EditObj.PrefMinimalistCounter AndAlso game.Data.Product < 6 Then
                                currentWidth = (74 - cr) / 2
                            End If

                            If canmove = True Or OverruleHis > -1 Or game.EditObj.PrefMinimalistCounter = True Then
                                If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove Or game.Data.UnitObj(nr).DidAttack) Then
                                    DrawTextColouredBradatro(g2, Trim(s), game.BradatroFont3, tx + currentWidth, ty + 48 - 4, Color.FromArgb(255, er / 1.2, eg / 1.2, eb / 1.2), False)
                                Else
                                    DrawTextColouredBradatro(g2, Trim(s), game.BradatroFont3, tx + currentWidth, ty + 48 - 4, Color.FromArgb(255, er, eg, eb), False)
                                End If
                            Else
                                DrawTextColouredBradatro(g2, Trim(s), game.BradatroFont3, tx + currentWidth, ty + 48 - 4, Color.FromArgb(128, er, eg, eb), False)
                            End If
                        Else
                            s = Left(s, Len(s))
                            s3 = g2.MeasureString(s, game.BradatroFont4)
                            cr = CInt(s3.Width)
                            ' The same truncation with a 99 px limit in BradatroFont4.
                            Do Until cr <= 99
                                s = Left(s, Len(s) - 1)
                                s3 = g2.MeasureString(s, game.BradatroFont4)
                                cr = CInt(s3.Width)
                            Loop

                            ' This branch centres in a 56 px field. An 80 px name gives 16 + (-12)
                            ' = 4, drawn at ty + 48.
                            currentWidth += CInt((56 - cr) / 2)

                            If game.EditObj.PrefMinimalistCounter AndAlso game.Data.Product < 6 Then
                                currentWidth = (74 - cr) / 2
                            End If

                            If canmove = True Or OverruleHis > -1 Or game.EditObj.PrefMinimalistCounter = True Then
                                If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove Or game.Data.UnitObj(nr).DidAttack) Then
                                    DrawTextColouredBradatroCounter(g2, Trim(s), game.BradatroFont4, tx + currentWidth, ty + 48, Color.FromArgb(255, er / 1.2, eg / 1.2, eb / 1.2), False)
                                Else
                                    DrawTextColouredBradatroCounter(g2, Trim(s), game.BradatroFont4, tx + currentWidth, ty + 48, Color.FromArgb(255, er, eg, eb), False)
                                End If
                            Else
                                DrawTextColouredBradatroCounter(g2, Trim(s), game.BradatroFont4, tx + currentWidth, ty + 48, Color.FromArgb(128, er, eg, eb), False)
                            End If
                        End If
                    End If

                End If

                If OverruleHis = -1 Then
                    ' Power figures appear only for non-HQ units outside preview mode.
                    If game.Data.UnitObj(nr).IsHQ = False Then
                        If game.Data.RuleVar(847) = 1 Then
                            ' With RuleVar(999) 1, HideUnit 1 and a historical unit, the power is
                            ' right-aligned to end at x 70. An 18x18 corner of the historical
                            ' small graphic is drawn at offset (21, 58), tinted with the text
                            ' colour. Its red and blue are divided by 305 after a move, and by 255
                            ' otherwise. Minimalist counters skip both.
                            If game.Data.RuleVar(999) = 1 And game.EditObj.HideUnit = 1 And game.Data.UnitObj(nr).IsHQ = False AndAlso game.Data.UnitObj(nr).Historical > -1 Then
                                If game.EditObj.PrefMinimalistCounter = False Then
                                    s = Trim(Str(CouRes))
                                    s3 = g2.MeasureString(s, stdFont1)
                                    currentWidth = 70 - s3.Width
                                    maxcr = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx)

                                    If canmove = True Or game.EditObj.PrefMinimalistCounter = True Then
                                        If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove Or game.Data.UnitObj(nr).DidAttack) And game.EditObj.PrefMinimalistCounter = False Then
                                            DrawTextColouredBradatro(g2, s, stdFont1, tx + currentWidth, ty + 60, Color.FromArgb(205, er / 1.2, eg / 1.2, eb / 1.2), False)
                                            DrawSimplePart2Coloured(g2, BitmapStore.GetBitmap(maxcr, -1), New Rectangle(0, 0, 18, 18), New Rectangle(tx + 21, ty + 58, 18, 18), er / 305, eg / 255, eb / 305, 1)
                                        Else
                                            DrawTextColouredBradatro(g2, s, stdFont1, tx + currentWidth, ty + 60, Color.FromArgb(205, er, eg, eb), False)
                                            DrawSimplePart2Coloured(g2, BitmapStore.GetBitmap(maxcr, -1), New Rectangle(0, 0, 18, 18), New Rectangle(tx + 21, ty + 58, 18, 18), er / 255, eg / 255, eb / 255, 1)
                                        End If
                                    Else
                                        DrawTextColouredBradatro(g2, s, stdFont1, tx + currentWidth, ty + 60, Color.FromArgb(150, er, eg, eb), False)
                                        DrawSimplePart2Coloured(g2, BitmapStore.GetBitmap(maxcr, -1), New Rectangle(0, 0, 18, 18), New Rectangle(tx + 21, ty + 58, 18, 18), er / 255, eg / 255, eb / 255, 1)
                                    End If
                                End If
                            ElseIf game.Data.UnitObj(nr).Regime = game.Data.Turn And game.Data.UnitObj(nr).TransportCounter > -1 Then
                                'show transport counter
                                DrawBlock(g2, tx + 25, ty + 49, 40, 20, 255, 255, 255, 100)
                                ' Own transported units show their transport counter, counted from
                                ' 1, on a white block at alpha 100; a TransportCounter of 0 shows
                                ' "1". The position 14 + 30 - width/2 puts the text's centre at x
                                ' 44.
                                s = Trim(Str(1 + game.Data.UnitObj(nr).TransportCounter))
                                s3 = g2.MeasureString(s, game.BradatroFont3)
                                currentWidth = 14 + (30 - s3.Width / 2)
                                DrawTextColouredBradatro(g2, s, game.BradatroFont3, tx + currentWidth, ty + 48, Color.White, False)
                            Else

                                ' The power figure is centred on x 44; a 20 px figure starts at 14
                                ' + 30 - 10 = 34. Minimalist counters below product 6 centre
                                ' across the full 74 px instead, plus 2.
                                s3 = g2.MeasureString(Trim(Str(CouRes)), game.BradatroFont1)
                                currentWidth = 14 + (30 - s3.Width / 2)

                                If game.EditObj.PrefMinimalistCounter AndAlso game.Data.Product < 6 Then
                                    currentWidth = CInt((74 - s3.Width) / 2) + 2
                                End If

                                If canmove = True Or game.EditObj.PrefMinimalistCounter = True Then
                                    If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove Or game.Data.UnitObj(nr).DidAttack) And game.EditObj.PrefMinimalistCounter = False Then
                                        DrawTextColouredBradatro(g2, Trim(Str(CouRes)), game.BradatroFont1, tx + currentWidth, ty + 42, Color.FromArgb(255, er / 1.2, eg / 1.2, eb / 1.2), False)
                                    Else
                                        DrawTextColouredBradatro(g2, Trim(Str(CouRes)), game.BradatroFont1, tx + currentWidth, ty + 42, Color.FromArgb(255, er, eg, eb), False)
                                    End If
                                Else
                                    DrawTextColouredBradatro(g2, Trim(Str(CouRes)), game.BradatroFont1, tx + currentWidth, ty + 42, Color.FromArgb(128, er, eg, eb), False)
                                End If
                            End If
                        Else
                            ' This uses the same centring on x 44 with Stdfont4, drawn lower at ty
                            ' + 52.
                            s3 = g2.MeasureString(Trim(Str(CouRes)), Stdfont4)
                            currentWidth = 14 + (30 - s3.Width / 2)

                            If game.EditObj.PrefMinimalistCounter AndAlso game.Data.Product < 6 Then
                                currentWidth = CInt((74 - s3.Width) / 2) + 2
                            End If

                            If canmove = True Or game.EditObj.PrefMinimalistCounter = True Then
                                If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove Or game.Data.UnitObj(nr).DidAttack) And game.EditObj.PrefMinimalistCounter = False Then
                                    DrawTextColouredBradatro(g2, Trim(Str(CouRes)), Stdfont4, tx + currentWidth, ty + 52, Color.FromArgb(255, er / 1.2, eg / 1.2, eb / 1.2), False)
                                Else
                                    DrawTextColouredBradatro(g2, Trim(Str(CouRes)), Stdfont4, tx + currentWidth, ty + 52, Color.FromArgb(255, er, eg, eb), False)
                                End If
                            Else
                                DrawTextColouredBradatro(g2, Trim(Str(CouRes)), Stdfont4, tx + currentWidth, ty + 52, Color.FromArgb(128, er, eg, eb), False)
                            End If
                        End If
                    End If
                End If

            Else
                ' In the standard display with RuleVar(331) at 1, the large power figure is hidden
                ' for units with no subformations and for units whose first subformation's type is
                ' Unique. Otherwise the power is centred on x 43 and drawn with a semi-transparent
                ' black second colour.
                ct = 1
                If game.Data.RuleVar(331) = 1 Then
                    If game.Data.UnitObj(nr).SFCount > -1 Then
                        If game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(nr).SFList(0)).Type).Unique = True Then ct = 0
                    Else
                        ct = 0
                    End If
                End If

                If ct = 1 Then
                    'Show strength of the unit in large letters

                    s3 = g2.MeasureString(Trim(Str(CouRes)), Stdfont3)
                    currentWidth = 13 + (30 - s3.Width / 2)

                    If canmove = True Then
                        If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove Or game.Data.UnitObj(nr).DidAttack) And game.EditObj.PrefMinimalistCounter = False Then
                            DrawTextPridania3(g2, Trim(Str(CouRes)), Stdfont3, tx + currentWidth, ty + 32 + 16, Color.FromArgb(255, er / 1.2, eg / 1.2, eb / 1.2), Color.FromArgb(196, 0, 0, 0))
                        Else
                            DrawTextPridania3(g2, Trim(Str(CouRes)), Stdfont3, tx + currentWidth, ty + 32 + 16, Color.FromArgb(255, er, eg, eb), Color.FromArgb(196, 0, 0, 0))
                        End If
                    Else
                        DrawTextPridania3(g2, Trim(Str(CouRes)), Stdfont3, tx + currentWidth, ty + 32 + 16, Color.FromArgb(128, er, eg, eb), Color.FromArgb(196, 0, 0, 0))
                    End If

                End If
            End If
        Else

            ct = 1
            If game.Data.RuleVar(331) = 1 Then
                If game.Data.UnitObj(nr).SFCount > -1 Then
                    If game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(nr).SFList(0)).Type).Unique = True Then ct = 0
                Else
                    ct = 0
                End If
            End If

            If ct = 1 Then
                ' The same RuleVar(331) rule applies here. A unit seen below visibility level 2
                ' shows "?" centred on x 38 in place of its power.
                s3 = g2.MeasureString("?", Stdfont3)
                currentWidth = 38 - s3.Width / 2

                If canmove = True Then
                    DrawTextPridania3(g2, "?", Stdfont3, tx + currentWidth, ty + 32 + 16, Color.FromArgb(255, er, eg, eb), Color.FromArgb(196, 0, 0, 0))
                Else
                    DrawTextPridania3(g2, "?", Stdfont3, tx + currentWidth, ty + 32 + 16, Color.FromArgb(128, er, eg, eb), Color.FromArgb(196, 0, 0, 0))
                End If

            End If
        End If

        ' Minimalist counters get no bars, supply marks or stockpile marks.
        If game.EditObj.PrefMinimalistCounter = False Then
            'Power Bar
            If game.Data.RuleVar(434) And game.Data.Product >= 6 Then
                ' The power bar is drawn only with RuleVar(847) at 1, outside preview mode, for
                ' non-HQ units at visibility level 3 or above. GetStartPower is the reference
                ' value. If it is 0, the current power is used instead, and if that is also 0,
                ' then 1, so the divisions below never divide by zero.
                If game.Data.RuleVar(847) = 1 And OverruleHis = -1 And game.Data.UnitObj(nr).IsHQ = False And mySector.x >= 3 Then
                    Dim currentcr As Integer
                    Dim percent As Integer
                    Dim save As Integer
                    Dim percent2 As Integer
                    Dim rdn As Integer

                    currentcr = power
                    percent = game.HandyFunctionsObj.GetBreakPercent(nr)

                    save = CInt(game.Data.RuleVar(307))

                    maxcr = game.HandyFunctionsObj.GetStartPower(nr)

                    If maxcr = 0 Then maxcr = currentcr
                    If maxcr = 0 Then maxcr = 1

                    percent2 = Int(currentcr / maxcr * 100)

                    ' cr is the empty top part of the 35 px bar on a 34 px scale. Current power 60
                    ' with start power 80 gives Int(25.5) = 25, so cr is 9 and 26 px are filled
                    ' from the bottom. Power above the start value makes cr negative, which is
                    ' clamped to 0, giving a full bar.
                    cr = CInt(34 - Int(currentcr / maxcr * 34))

                    rdn = game.HandyFunctionsObj.GetAverageRdn(nr)

                    If cr < 0 Then cr = 0

                    ' No readiness-coloured bar is drawn at zero power. The fill colour steps at
                    ' average readiness 90, 70, 50 and 30, from green down to light blue, with red
                    ' below 30.
                    If currentcr > 0 Then
                        g2.SmoothingMode = Drawing2D.SmoothingMode.None

                        rect1.X = tx + 3 + 1
                        rect1.Y = ty + 6 + 28
                        rect1.Width = 5
                        rect1.Height = 35
                        DrawBlock(g2, rect1.X, rect1.Y, rect1.Width, rect1.Height, 0, 0, 0, 158) 'border

                        If rdn >= 90 Then
                            DrawBlock(g2, rect1.X, rect1.Y + cr, rect1.Width, rect1.Height - cr, 0, 255, 0, 175)
                        ElseIf rdn >= 70 Then
                            DrawBlock(g2, rect1.X, rect1.Y + cr, rect1.Width, rect1.Height - cr, 200, 255, 0, 175)
                        ElseIf rdn >= 50 Then
                            DrawBlock(g2, rect1.X, rect1.Y + cr, rect1.Width, rect1.Height - cr, 255, 255, 0, 175)
                        ElseIf rdn >= 30 Then
                            DrawBlock(g2, rect1.X, rect1.Y + cr, rect1.Width, rect1.Height - cr, 0, 155, 255, 175)
                        Else
                            DrawBlock(g2, rect1.X, rect1.Y + cr, rect1.Width, rect1.Height - cr, 235, 0, 0, 175)
                        End If

                        DrawRectangle(g2, rect1.X, rect1.Y, rect1.Width, rect1.Height, 0, 0, 0, 205, 1)

                    End If

                    ' The second bar sits 7 px to the right and shows the average offensive
                    ' modifier, clamped to -100..0 and shifted to 0..100. It is drawn even at zero
                    ' power. Example: -30 becomes 70, so cr = 34 - Int(23.8) = 11, and the white
                    ' fill has alpha 70 + 50 = 120.
                    cr = game.HandyFunctionsObj.GetAverageOffensiveMod(nr)
                    If cr < -100 Then cr = -100
                    If cr > 0 Then cr = 0
                    cr += 100

                    maxcr = 100
                    percent2 = Int(cr / maxcr * 100)

                    cr = CInt(34 - Int(cr / maxcr * 34))

                    rdn = percent2

                    rect1.X = tx + 3 + 1 + 7
                    rect1.Y = ty + 6 + 28
                    rect1.Width = 5
                    rect1.Height = 35

                    DrawBlock(g2, rect1.X, rect1.Y, rect1.Width, rect1.Height, 0, 0, 0, 158) 'border
                    DrawBlock(g2, rect1.X, rect1.Y + cr, rect1.Width, rect1.Height - cr, 255, 255, 255, CInt(100 * percent2 / 100) + 50)

                    DrawRectangle(g2, rect1.X, rect1.Y, rect1.Width, rect1.Height, 0, 0, 0, 205, 1)
                End If
            End If

            'Supply and stockpile display
            If OverruleHis = -1 And game.Data.RuleVar(334) = 0 AndAlso game.Data.Turn = game.Data.UnitObj(nr).Regime Then
                ' Stockpile and supply marks are drawn only for own units outside preview mode
                ' when RuleVar(334) is 0. The stockpile bar is skipped under the power-bar rule.
                ' It also needs a positive use per round and an art percentage of at least
                ' RuleVar(899). Example: 30 of a 120 maximum gives 25, coloured light blue, with a
                ' fill 32 * 0.25 = 8 px wide.
                If game.Data.RuleVar(434) And game.Data.Product >= 6 Then
                    'do nothing
                ElseIf game.HandyFunctionsObj.GetStockpileUsePerRound(nr) > 0 AndAlso game.HandyFunctionsObj.GetArtPercent(nr, True) >= game.Data.RuleVar(899) Then
                    cr = game.Data.UnitObj(nr).StockpileCurrent
                    maxcr = game.HandyFunctionsObj.GetMaxStockpile(nr)
                    CouRes = Int(cr * 100 / maxcr)
                    If CouRes >= 75 Then
                        er = 0
                        eg = 255
                        eb = 0
                    ElseIf CouRes >= 50 Then
                        er = 255
                        eg = 255
                        eb = 0
                    ElseIf CouRes >= 25 Then
                        er = 0
                        eg = 170
                        eb = 255
                    Else
                        er = 255
                        eg = 0
                        eb = 0
                    End If

                    DrawBlock(g2, tx + 29, ty + 70, 32, 4, 0, 0, 0, 148)
                    DrawBlock(g2, tx + 29, ty + 70, 32 * (CouRes / 100), 4, er, eg, eb, 200)

                    DrawRectangle(g2, tx + 29, ty + 70, 32, 4, 0, 0, 0, 200, 1)
                End If

                ' The supply square compares what arrived (SupplyIn plus FuelReceived) with what
                ' was requested; 45 of 60 gives 75, which is green. When the request sum is 0, or
                ' is below 0 for a unit without an HQ, the square is green; any other case is
                ' black. It sits at (7, 20) under RuleVar(847) 1 and at (5, 63) otherwise.
                If game.HandyFunctionsObj.UnitSupplyUse(nr, False, -1) > 0 Then
                    If game.Data.UnitObj(nr).SupplyInReq + game.Data.UnitObj(nr).FuelRequested > 0 Then
                        CouRes = Int(((game.Data.UnitObj(nr).SupplyIn + game.Data.UnitObj(nr).FuelReceived) * 100) / (game.Data.UnitObj(nr).SupplyInReq + game.Data.UnitObj(nr).FuelRequested))
                        If CouRes >= 75 Then
                            er = 0
                            eg = 255
                            eb = 0
                        ElseIf CouRes >= 50 Then
                            er = 255
                            eg = 255
                            eb = 0
                        ElseIf CouRes >= 25 Then
                            er = 0
                            eg = 170
                            eb = 255
                        Else
                            er = 255
                            eg = 0
                            eb = 0
                        End If
                    ElseIf game.Data.UnitObj(nr).HQ = -1 Or game.Data.UnitObj(nr).SupplyInReq + game.Data.UnitObj(nr).FuelRequested = 0 Then
                        er = 0
                        eg = 255
                        eb = 0
                    Else
                        er = 0
                        eg = 0
                        eb = 0
                    End If

                    If game.Data.RuleVar(847) = 1 Then  'new font
                        DrawBlock(g2, tx + 7, ty + 20, 6, 6, er, eg, eb, 255)
                        DrawRectangle(g2, tx + 7, ty + 20, 6, 6, 0, 0, 0, 200, 1)
                    Else
                        DrawBlock(g2, tx + 5, ty + 63, 6, 6, er, eg, eb, 255)
                        DrawRectangle(g2, tx + 5, ty + 63, 6, 6, 0, 0, 0, 200, 1)
                    End If

                End If
            End If

        End If

        ' coverresult is the alpha of the white 4 px marking frames.
        coverresult = 172
        ' ShowSameHistorical marks related units while a unit is selected. With RuleVar(976) at 1
        ' and a non-HQ selection, units sharing its HQ are framed, and so is that HQ itself.
        ' Otherwise, units sharing the selection's historical record are framed, but only when
        ' that record has more than one sub-unit.
        If game.EditObj.ShowSameHistorical AndAlso (game.Data.UnitObj(nr).Historical > -1 And game.EditObj.UnitSelected > -1) Then
            If game.Data.RuleVar(976) = 1 Then 'Show similar to hex commander
                If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = False Then
                    If game.Data.UnitObj(nr).HQ = game.Data.UnitObj(game.EditObj.UnitSelected).HQ Or game.Data.UnitObj(game.EditObj.UnitSelected).HQ = nr Then
                        DrawRectangle(g2, tx + 2, ty + 2, 71, 71, 255, 255, 255, coverresult, 4)
                    End If
                End If
            ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).Historical > -1 AndAlso game.Data.UnitObj(nr).Historical = game.Data.UnitObj(game.EditObj.UnitSelected).Historical AndAlso game.HandyFunctionsObj.GetHistoricalsSubUnitCount(game.Data.UnitObj(game.EditObj.UnitSelected).Historical) > 1 Then
                DrawRectangle(g2, tx + 2, ty + 2, 71, 71, 255, 255, 255, coverresult, 4)
            End If
        End If

        If OverruleHis = -1 Then


            ' On products below 4, own non-HQ units show a readiness gauge, but only with
            ' RuleVar(847) at 1. It is a 22 px column at x 64 filled from the bottom: readiness 60
            ' fills Int(13.2) = 13 px from ty + 29. In HideUnit mode 2, a small 5x10 swatch
            ' replaces the column.
            If game.Data.Product < 4 And game.Data.Turn = game.Data.UnitObj(nr).Regime And game.EditObj.PrefMinimalistCounter = False AndAlso game.Data.UnitObj(nr).IsHQ = False Then
                CouRes = game.HandyFunctionsObj.GetAverageRdn(nr)
                If CouRes >= 75 Then
                    er = 0
                    eg = 255
                    eb = 0
                ElseIf CouRes >= 50 Then
                    er = 255
                    eg = 255
                    eb = 0
                ElseIf CouRes >= 25 Then
                    er = 0
                    eg = 170
                    eb = 255
                Else
                    er = 255
                    eg = 0
                    eb = 0
                End If

                If game.Data.RuleVar(847) = 1 Then  'new font
                    If game.EditObj.HideUnit <> 2 Then
                        DrawBlock(g2, 64 + tx, ty + 20, 7, Int(22), 0, 0, 0, 150)
                        DrawBlock(g2, 64 + tx, ty + 20 + (22 - Int(22 * (CouRes / 100))), 7, Int(22 * (CouRes / 100)), er, eg, eb, 190)
                        DrawRectangle(g2, 64 + tx, ty + 20, 7, Int(22), 0, 0, 0, 150, 1)
                    Else
                        DrawBlock(g2, 67 + tx, ty + 6, 5, 10, er, eg, eb, 255)
                        DrawRectangle(g2, 67 + tx, ty + 6, 5, 10, 0, 0, 0, 255, 1)
                    End If
                End If
            End If

            If game.Data.Turn = game.Data.UnitObj(nr).Regime Then
                ' Own units serving under the selected HQ get the same white frame as the
                ' historical marking.
                If game.EditObj.ShowUnderHQ AndAlso game.EditObj.UnitSelected > -1 AndAlso game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ AndAlso game.Data.UnitObj(nr).HQ = game.EditObj.UnitSelected Then
                    er = 255
                    eg = 255
                    eb = 255
                    DrawRectangle(g2, tx + 2, ty + 2, 71, 71, er, eg, eb, 172, 4)
                End If

                If game.Data.RuleVar(983) > 0 Then
                    ' When RuleVar(983) is positive, an own unit that fails
                    ' CheckIfInCorrectFrontzone at its real position gets a red 77x77 frame, which
                    ' is larger than the 74 px counter.
                    If game.HandyFunctionsObj.CheckIfInCorrectFrontzone(nr, game.Data.UnitObj(nr).RealX(game), game.Data.UnitObj(nr).RealY(game)) = False Then
                        DrawRectangle(g2, tx, ty, 77, 77, 255, 0, 0, 172, 2)
                    End If
                End If
            End If

        End If


        If IsNothing(toG) Then
            ' Only the internally created Graphics is disposed; a caller's toG stays open. The
            ' internal path returns tmpbmp2b with the finished counter. With a caller surface, the
            ' result is tmpbmp3, a local this method never assigns, so the value is Nothing and
            ' the counter exists only on toG.
            g2.Dispose()
            Return tmpbmp2b
        Else
            Return tmpbmp3
        End If

    End Function

End Class
