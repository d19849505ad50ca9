' Draws the unit information header and the tab strips of the play window, registering hover and
' click regions through AddMouse or AddSubPart as it draws. DrawUnitInfo paints a 300x100 block
' for the unit: move-type icon, historical badges, name, HQ, unit symbol and seven stat columns.
' It hands off to DrawUnitInfo1280 when rule 701 is positive and left/right click mode is on. What
' the viewer may see depends on a recon level held in tempCo.x: 3 shows exact values, 2 shows
' hidden or randomized values, and below 2 shows "?". DrawLeftTabs1280 and DrawMidTabs1280 rebuild
' the leftTab1..3 and midTab1..4 buttons, enabling each one from the selection, the selected hex,
' the order type or the unit's historical commander.
Option Strict Off
Option Explicit On
Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass

#Region "Unit Info Panel Update"
    ''' <summary>
    ''' Lays out against a 1024-wide design centred in the window, so for w = 1280 the offset x is
    ''' 128 and every position below is x plus a fixed offset.
    ''' </summary>
    Public Sub DrawUnitInfo(ByVal g As System.Drawing.Graphics, ByVal unr As Integer)

        ' Both conditions are evaluated because And does not short-circuit; the 1280 layout
        ' replaces this whole routine.
        If game.Data.RuleVar(701) > 0 And game.EditObj.useLeftRightClickMode = True Then
            Call DrawUnitInfo1280(g, unr)
            Exit Sub
        End If

        Dim scrapInt, textHeight As Integer
        Dim targX, zoomInt As Integer
        Dim scrapCo As Coordinate
        Dim f1, f2, f3 As Single
        Dim textOut As String
        Dim OneSize As SizeF
        Dim zz1, zz2, zz3, zz4, zz5 As Integer
        Dim smallX As Integer
        Dim smallPic, smallWidth As Integer

        Dim tempCo As Coordinate
        OneSize = New SizeF
        Dim x As Integer = CInt((w - 1024) / 2)

        '--------------------unit name area------------------
        'check if owner of unit
        If game.Data.UnitObj(unr).Regime = game.Data.Turn Or game.Data.Round = 0 Or game.Data.FOWOn = False Then
            ' Own units, round 0, and fog of war switched off all give full knowledge, level 3.
            ' tempCo.y is not set on this path.
            tempCo.x = 3
        Else
            ' For other units the recon-minus-hide result supplies the knowledge level in x and a
            ' value in y, and y is used later to scale the randomized stats.
            tempCo = game.HandyFunctionsObj.GetReconMinusHide(unr, game.Data.Turn, False)
        End If

        ' The gradient is one pixel smaller than the 300x100 frame drawn over it.
        DrawBlockGradient2(g, x + 20, 5, 299, 99, game.BradatroCol1, game.BradatroCol2)
        DrawFrame(OwnBitmap, BackBitmap, g, x + 20, 5, 300, 100, -1, -1)

        'movetype
        scrapCo = game.HandyFunctionsObj.GetMoveTypeLogo(unr, tempCo, True)
        Dim showSupplyShort As Boolean
        ' Both parts are valid: x is the icon bitmap and y indexes SFObj for the move-type lookup.
        If scrapCo.x > -1 And scrapCo.y > -1 Then
            'exists move type
            showSupplyShort = False
            ' Supply shortage is flagged only when the check passes with True and fails with
            ' False; in that case the icon moves up to y 10 and the supplies symbol is drawn
            ' beneath it at y 30.
            If game.HandyFunctionsObj.CanUnitMoveFreeCheck(unr, True) = True Then
                If game.HandyFunctionsObj.CanUnitMoveFreeCheck(unr, False) = False Then
                    showSupplyShort = True
                End If
            End If
            If showSupplyShort = True Then
                DrawSimple(g, BitmapStore.GetBitmap(scrapCo.x, 0), x + 25, 10)
                DrawSimple(g, BitmapStore.GetBitmap(CInt(game.SUPPLIESSYMBOL), 0), x + 25, 30)
            Else
                DrawSimple(g, BitmapStore.GetBitmap(scrapCo.x, 0), x + 25, 18)
            End If

            ' A move type set on the subformation itself wins; otherwise the move type of its SF
            ' type is used.
            If game.Data.SFObj(scrapCo.y).MoveType > -1 Then
                textOut = game.Data.TempString(game.Data.SFObj(scrapCo.y).MoveType)
            Else
                textOut = game.Data.TempString(game.Data.SFTypeObj(game.Data.SFObj(scrapCo.y).Type).MoveType)
            End If
            If showSupplyShort = True Then
                textOut += vbCrLf + "Unit has not enough fuel available which causes movement problems."
            End If

            AddMouse(New Rectangle(x + 25, 10, 37, 37), "MOVE TYPE", "This unit normally moves as movetype:" + vbCrLf + textOut, 0, -1)
        Else
            ' A valid icon with a negative index is the supply-overstack case, and it gets its own
            ' tooltip.
            If scrapCo.x > -1 Then
                'unit overstacked with supply
                DrawSimple(g, BitmapStore.GetBitmap(scrapCo.x, 0), x + 25, 18)
                AddMouse(New Rectangle(x + 25, 10, 37, 37), "SUPPLY DUMP MOVE TYPE", "This unit is overstacked with supply." + vbCrLf + "It moves with supplydump speed.", 0, -1)
            Else
                DrawTextColouredBradatro(g, "?", game.BradatroFont8, x + 42, 23, Color.White, False)
                AddMouse(New Rectangle(x + 25, 10, 37, 37), "MOVE TYPE UNKNOWN", "We got not enough recon on this unit" + vbCrLf + "and thus cannot determine its move type.", 0, -1)

            End If
        End If

        'do we display historical special var
        smallX = 0
        ' Badges are placed right to left from x+320, and each one shifts further left by its
        ' width; smallX accumulates the total width they use.
        If game.Data.UnitObj(unr).Historical > -1 Then
            ' Runs from HisVarCount down to 0, so index HisVarCount itself is included.
            For zz5 = game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).HisVarCount To 0 Step -1
                scrapInt = game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).HisVarType(zz5)
                If scrapInt >= 0 And scrapInt <= 99 Then
                    ' Only var types 0..99 whose TempString(1400+type) flag is "1" show a badge,
                    ' and the tooltip text comes from TempString(1200+type).
                    If game.Data.TempString(1400 + scrapInt) = "1" Then
                        smallPic = game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).HisVarSmall(zz5)
                        If smallPic > -1 Then
                            smallWidth = BitmapStore.GetWidth(game.Data.SmallPicNr(smallPic), 0)
                            textHeight = BitmapStore.Getheight(game.Data.SmallPicNr(smallPic), 0)
                            smallX += smallWidth
                            DrawSimple(g, BitmapStore.GetBitmap(game.Data.SmallPicNr(smallPic), 0), (x + 70 + 250) - smallX, 10)
                            AddMouse(New Rectangle((x + 70 + 250) - smallX, 10, smallWidth, textHeight), "", game.Data.TempString(1200 + scrapInt), -1, -1)
                        End If
                    End If
                End If
            Next zz5
        End If

        ' Caps the space reserved for badges so that the name always keeps at least 230-120 = 110
        ' px.
        If smallX > 120 Then smallX = 120

        textOut = game.Data.UnitObj(unr).Name
        If tempCo.x < 2 Then textOut = "?"
        textOut = UCase(textOut)
        OneSize = g.MeasureString(textOut, game.BradatroFont8b)
        zz1 = 0
        ' Drops one trailing character per pass until the text fits beside the badges; zz1 records
        ' that truncation happened. The measured width excludes the "..." added afterwards.
        Do Until OneSize.Width <= 230 - smallX
            zz1 = 1
            textOut = Left(textOut, Len(textOut) - 1)
            OneSize = g.MeasureString(textOut, game.BradatroFont8b)
        Loop
        If zz1 = 1 Then
            textOut += "..."
        End If

        DrawTextColouredBradatro(g, textOut, game.BradatroFont8b, x + 70, 10, Color.White, False)
        ' Renaming (action 40) is offered only on the player's own turn, and only for units that
        ' have a historical record.
        If game.Data.Turn = game.Data.UnitObj(unr).Regime Then
            If game.Data.UnitObj(unr).Historical > -1 Then
                AddMouse(New Rectangle(x + 70, 10, CInt(OneSize.Width), 15), "", "Click to change name of unit", 40, -1)
            End If
        End If

        'hq text
        If game.Data.UnitObj(unr).HQ > -1 Then
            ' The HQ is itself a unit, so its name is read from UnitObj. With knowledge below 2
            ' the HQ is masked either way.
            textOut = "HQ: " + game.Data.UnitObj(game.Data.UnitObj(unr).HQ).Name
            If tempCo.x < 2 Then textOut = "HQ: ?"
        Else
            textOut = "(has no HQ)"
            If tempCo.x < 2 Then textOut = "HQ: ?"
        End If
        textOut = UCase(textOut)
        DrawTextColouredBradatro(g, textOut, game.BradatroFont13, x + 70, 30, Color.White, False)
        OneSize = g.MeasureString(textOut, game.BradatroFont13)

        ' The jump link tests the regime of EditObj.UnitSelected, not unr, against the current
        ' turn; in round 0 it is always offered.
        If (game.Data.UnitObj(unr).HQ > -1 And game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(game.EditObj.UnitSelected).Regime, game.Data.Turn, False) = True) _
        Or game.Data.Round = 0 Then
            AddMouse(New Rectangle(x + 70, 30, CInt(OneSize.Width), 15), "HQ", "Click to jump to its map location.", 1, -1)
        End If

        ' Draws the unit symbol at the 38x38 spot that the colour-click regions below cover.
        game.CustomBitmapObj.DrawUnit(unr, True, g, x + 25, 57, True, -1, -1, -1, False, -1)

        If game.Data.UnitObj(unr).IsHQ = True Then
            ' Colour changing (action 5) needs an HQ owned by the current turn, or a round below
            ' 1.
            If game.Data.UnitObj(unr).IsHQ = True And (game.Data.UnitObj(unr).Regime = game.Data.Turn Or game.Data.Round < 1) Then
                AddMouse(New Rectangle(x + 25, 57, 38, 38), "HQ COLOR", "Click to change color of HQ", 5, -1)
            Else
                AddMouse(New Rectangle(x + 25, 57, 38, 38), "HQ COLOR", "You can only change the color of your own HQ units.", -1, -1)
            End If
        Else
            AddMouse(New Rectangle(x + 25, 57, 38, 38), "", "You can only change the color of HQs.", -1, -1)
        End If

        zoomInt = 72
        targX = x + 72 - 35 + 4


        '50-99 territory: morale entrenchment
        'starlines
        DrawBlock(g, x + zoomInt, 50, 247, 2, game.BradatroCol3.R, game.BradatroCol3.G, game.BradatroCol3.B, 255)
        Do Until zoomInt >= 300
            DrawBlockGradient2(g, x + zoomInt, 51, 2, 51, game.BradatroCol3, game.BradatroCol2)
            zoomInt += 35
        Loop

        '50-99 territory: morale entrenchment
        If game.Data.Product >= 6 And game.Data.UnitObj(unr).apReserve > 0 And tempCo.x >= 3 Then


            ' Each column centres its text on x+72+35*i+18, where i is the column index; this one
            ' is i = 0.
            textOut = Trim(Str(game.HandyFunctionsObj.GetLowestAp(unr, False)))
            OneSize = g.MeasureString(textOut, game.BradatroFont8b)
            zoomInt = CInt(x + 72 + 0 + 18 - OneSize.Width / 2)
            DrawTextColouredBradatro(g, textOut, game.BradatroFont8b, zoomInt, 74, Color.White, False)

            textOut = "+" + Trim(Str(game.Data.UnitObj(unr).apReserve))
            OneSize = g.MeasureString(textOut, game.BradatroFont13)
            zoomInt = CInt(x + 72 + 0 + 18 - OneSize.Width / 2)
            DrawTextColouredBradatro(g, textOut, game.BradatroFont13, zoomInt, 89, Color.White, False)

            targX += 35
            DrawSimple(g, BitmapStore.GetBitmap(CInt(game.ICONAP1), 0), targX, 54)
            AddMouse(New Rectangle(targX - 4, 50, 35, 50), "ACTION POINTS", "You have " + game.Data.UnitObj(unr).apReserve.ToString + " AP Reserve points that can help with lowering AP costs for the first Hex moved.", 0, -1)
        Else

            textOut = Trim(Str(game.HandyFunctionsObj.GetLowestAp(unr, False)))
            ' Both level 2 and lower hide AP; only full knowledge shows the number.
            If tempCo.x = 2 Then textOut = "?"
            If tempCo.x < 2 Then textOut = "?"
            OneSize = g.MeasureString(textOut, game.BradatroFont8b)
            zoomInt = CInt(x + 72 + 0 + 18 - OneSize.Width / 2)
            DrawTextColouredBradatro(g, textOut, game.BradatroFont8b, zoomInt, 78, Color.White, False)

            targX += 35
            DrawSimple(g, BitmapStore.GetBitmap(CInt(game.ICONAP1), 0), targX, 54)
            AddMouse(New Rectangle(targX - 4, 50, 35, 50), "ACTION POINTS", "Neccessary for movement and combat.", 0, -1)

        End If

        ' Supply consumption, column 1, is also hidden unless the knowledge level is 3.
        textOut = Trim(Str(game.Data.UnitObj(unr).SupplyConsume))
        If tempCo.x = 2 Then textOut = "?"
        If tempCo.x < 2 Then textOut = "?"
        OneSize = g.MeasureString(textOut, game.BradatroFont8b)
        zoomInt = CInt(x + 72 + 35 + 18 - OneSize.Width / 2)
        DrawTextColouredBradatro(g, textOut, game.BradatroFont8b, zoomInt, 78, Color.White, False)

        targX += 35
        DrawSimple(g, BitmapStore.GetBitmap(CInt(game.ICONSU1), 0), targX, 54)
        AddMouse(New Rectangle(targX - 4, 50, 35, 50), "SUPPLY CONSUMPTION", "Percentage of supply consumed for optimal functioning.", 0, -1)

        ' Integrity is current power as a percentage of start power, capped at 100; battlegroups
        ' count current power as 0. Example: 45 of 60 gives 75. A start power of 0 shows "100" and
        ' avoids division by zero.
        scrapInt = game.HandyFunctionsObj.GetBreakPercent(unr)
        zz3 = game.HandyFunctionsObj.GetPowerPtsAbsolute(unr, False, True)
        If game.HandyFunctionsObj.CheckIsBattlegroup(unr) = True Then
            zz3 = 0
        End If
        zz4 = CInt(game.Data.RuleVar(307))
        zz2 = game.HandyFunctionsObj.GetStartPower(unr)
        zz1 = CInt(zz2 * (scrapInt / 100))
        If zz2 = 0 Then
            textOut = "100"
        Else
            ' With Option Strict Off the integer result is converted to the string implicitly.
            textOut = Math.Min(100, CInt(zz3 / zz2 * 100))
        End If
        If tempCo.x = 2 Then textOut = "?"
        If tempCo.x < 2 Then textOut = "?"
        OneSize = g.MeasureString(textOut, game.BradatroFont8b)
        zoomInt = CInt(x + 72 + (35 * 2) + 18 - OneSize.Width / 2)
        DrawTextColouredBradatro(g, textOut, game.BradatroFont8b, zoomInt, 78, Color.White, False)

        targX += 35
        DrawSimple(g, BitmapStore.GetBitmap(CInt(game.ICONIN1), 0), targX, 54)
        ' The tooltip gives the break threshold from GetBreakPercent, even when the value itself
        ' is hidden.
        AddMouse(New Rectangle(targX - 4, 50, 35, 50), "INTEGRITY", "If unit drops below " + Trim(Str(scrapInt)) + "%" + vbCrLf + "it can break.", 0, -1)

        ' At level 2 the readiness is shown distorted rather than hidden. RandomizeForUnit is
        ' called with the unit and the value before Rnd is drawn.
        textHeight = game.HandyFunctionsObj.GetAverageRdn(unr)
        If tempCo.x = 2 Then
            game.HandyFunctionsObj.RandomizeForUnit(unr, textHeight)
            ' f1 is recon y over the rule 56 − rule 55 span, and f3 is uniform in [f1, 2−f1).
            ' Example: f1 = 0.5 puts a true 60 anywhere from 30 to 89, then clamps it to 0..100.
            f1 = tempCo.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
            f2 = (1.0F - f1) * 2.0F
            f3 = Rnd() * f2 + f1
            textHeight = CInt(Int(textHeight * f3))
            If textHeight < 0 Then textHeight = 0
            If textHeight > 100 Then textHeight = 100

        End If
        ' Str leaves a leading space for non-negative numbers, and that space is part of the width
        ' measured for centring.
        textOut = Str(textHeight)
        If tempCo.x < 2 Then textOut = "?"
        OneSize = g.MeasureString(textOut, game.BradatroFont8b)
        zoomInt = CInt(x + 72 + (35 * 3) + 18 - OneSize.Width / 2)
        DrawTextColouredBradatro(g, textOut, game.BradatroFont8b, zoomInt, 78, Color.White, False)

        targX += 35
        DrawSimple(g, BitmapStore.GetBitmap(CInt(game.ICONRD1), 0), targX, 54)
        AddMouse(New Rectangle(targX - 4, 50, 35, 50), "READINESS", "Vital for offensive combat.", 0, -1)

        ' Experience, column 4, uses the same level-2 distortion and the same 0..100 clamp as
        ' readiness.
        textHeight = game.HandyFunctionsObj.GetAverageXp(unr)
        If tempCo.x = 2 Then
            game.HandyFunctionsObj.RandomizeForUnit(unr, textHeight)
            f1 = tempCo.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
            f2 = (1.0F - f1) * 2.0F
            f3 = Rnd() * f2 + f1
            textHeight = CInt(Int(textHeight * f3))
            If textHeight < 0 Then textHeight = 0
            If textHeight > 100 Then textHeight = 100

        End If
        textOut = Str(textHeight)
        If tempCo.x < 2 Then textOut = "?"
        OneSize = g.MeasureString(textOut, game.BradatroFont8b)
        zoomInt = CInt(x + 72 + (35 * 4) + 18 - OneSize.Width / 2)
        DrawTextColouredBradatro(g, textOut, game.BradatroFont8b, zoomInt, 78, Color.White, False)

        targX += 35
        DrawSimple(g, BitmapStore.GetBitmap(CInt(game.ICONEX1), 0), targX, 54)
        AddMouse(New Rectangle(targX - 4, 50, 35, 50), "EXPERIENCE", "Improves combat stats.", 0, -1)

        ' Morale, column 5, is distorted in the same way; its tooltip adds the base morale, which
        ' is never masked.
        textHeight = game.HandyFunctionsObj.GetAverageMor(unr)
        If tempCo.x = 2 Then
            game.HandyFunctionsObj.RandomizeForUnit(unr, textHeight)
            f1 = tempCo.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
            f2 = (1.0F - f1) * 2.0F
            f3 = Rnd() * f2 + f1
            textHeight = CInt(Int(textHeight * f3))
            If textHeight < 0 Then textHeight = 0
            If textHeight > 100 Then textHeight = 100

        End If
        textOut = Str(textHeight)
        If tempCo.x < 2 Then textOut = "?"
        OneSize = g.MeasureString(textOut, game.BradatroFont8b)
        zoomInt = CInt(x + 72 + (35 * 5) + 18 - OneSize.Width / 2)
        DrawTextColouredBradatro(g, textOut, game.BradatroFont8b, zoomInt, 78, Color.White, False)

        targX += 35
        DrawSimple(g, BitmapStore.GetBitmap(CInt(game.ICONMO1), 0), targX, 54)
        AddMouse(New Rectangle(targX - 4, 50, 35, 50), "MORALE", "High morale reduces chance on unit panicking." + vbCrLf + "Base morale is " + game.HandyFunctionsObj.GetAverageBaseMor(unr).ToString + ".", 0, -1)

        ' Entrenchment, column 6, is distorted the same way but clamps to 999 instead of 100.
        textHeight = game.HandyFunctionsObj.GetAverageEntrench(unr)
        If tempCo.x = 2 Then
            game.HandyFunctionsObj.RandomizeForUnit(unr, textHeight)
            f1 = tempCo.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
            f2 = (1.0F - f1) * 2.0F
            f3 = Rnd() * f2 + f1
            textHeight = CInt(Int(textHeight * f3))
            If textHeight < 0 Then textHeight = 0
            If textHeight > 999 Then textHeight = 999

        End If
        textOut = Str(textHeight)
        If tempCo.x < 2 Then textOut = "?"
        OneSize = g.MeasureString(textOut, game.BradatroFont8b)
        zoomInt = CInt(x + 72 + (35 * 6) + 18 - OneSize.Width / 2)
        DrawTextColouredBradatro(g, textOut, game.BradatroFont8b, zoomInt, 78, Color.White, False)

        targX += 35
        DrawSimple(g, BitmapStore.GetBitmap(CInt(game.ICONEN1), 0), targX, 54)
        AddMouse(New Rectangle(targX - 4, 50, 35, 50), "ENTRENCHMENT", "Improves defensive combat stats.", 0, -1)

    End Sub

    ''' <summary>
    ''' Builds three tabs stacked at x 1, at y 2, 74 and 149: Unit (view 0), Sup (view 101) and Hex
    ''' (view 102). The tab whose view matches currentView is active.
    ''' </summary>
    Public Sub DrawLeftTabs1280(ByVal g As Graphics, ByVal currentView As Integer)
        Dim showTab, activeTab As Boolean
        Dim xx As Integer
        Dim showSupplyPart As Boolean = False

        'decide if to show supply tab
        If game.Data.Product > 5 AndAlso game.Data.RuleVar(461) > 0 Then
            If game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location2 > -1 Then
                If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location2).Type).isSupplyBase = True Then
                    showSupplyPart = True
                End If
                If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location2).Type).isSupplySource = True Then
                    showSupplyPart = True
                End If
            End If
        End If

        '39 height, left tabs starline, tabs height 15
        showTab = True : activeTab = False
        xx = CInt((w - 1280) / 2)
        ' The x position is fixed at 1, so the centring value from the line above is not used.
        xx = 1 'on top of starline
        If currentView = 0 Then activeTab = True
        If game.EditObj.UnitSelected = -1 Then
            showTab = False
        End If
        ' The part receives Not showTab, so a false showTab is passed in as its inverted flag;
        ' with no unit selected the Unit tab gets that flag.
        leftTab1 = AddSubPart(New TextButtonPartClass2(1, "Unit", 50, "Click to view Units", BackBitmap, xx, 2, Not showTab, activeTab, 74, 15, Nothing), xx, 2, 50, 74, 1)

        activeTab = False : showTab = True : If currentView = 101 Then activeTab = True
        If showSupplyPart = False Then showTab = False


        leftTab2 = AddSubPart(New TextButtonPartClass2(1, "Sup", 50, "Click to view Supply Base / Dump info", BackBitmap, xx, 74, Not showTab, activeTab, 75, 15, Nothing), xx, 74, 50, 75, 1)

        activeTab = False : showTab = True : If currentView = 102 Then activeTab = True
        ' The Hex tab has no condition, so it is always built with showTab True.
        leftTab3 = AddSubPart(New TextButtonPartClass2(1, "Hex", 50, "Click to view Hex info", BackBitmap, xx, 149, Not showTab, activeTab, 75, 15, Nothing), xx, 149, 50, 75, 1)


    End Sub

    ''' <summary>
    ''' Builds four tabs in a column at the right edge (x = w−50), at y 2, 56, 112 and 168: Trp
    ''' (view 0), Det (view 1), Com (view 2) and Off (view 3).
    ''' </summary>
    Public Sub DrawMidTabs1280(ByVal g As Graphics, ByVal currentView As Integer)
        Dim xx As Integer
        Dim showTab, activeTab, showComSubtab As Boolean
        Dim showDupeCom As Boolean = False
        Dim scrapInt As Integer
        Dim s2 As String

        '---------- commander tab conditions ---------
        showComSubtab = False
        ' The combat setup tab is enabled only for order types 2, 11, 12, 13, 14 and 15.
        If game.EditObj.OrderType = 14 Then showComSubtab = True
        If game.EditObj.OrderType = 15 Then showComSubtab = True
        If game.EditObj.OrderType = 2 Then showComSubtab = True
        If game.EditObj.OrderType = 12 Then showComSubtab = True
        If game.EditObj.OrderType = 11 Then showComSubtab = True
        If game.EditObj.OrderType = 13 Then showComSubtab = True

        '--------- officer tab conditions ----------
        'display officer tab if commander name is present
        showDupeCom = False
        If game.EditObj.UnitSelected > -1 Then
            scrapInt = game.Data.UnitObj(game.EditObj.UnitSelected).Historical
            If scrapInt > -1 Then
                ' The officer tab needs a historical commander name at least two characters long.
                If game.Data.HistoricalUnitObj(scrapInt).CommanderName.Length > 1 Then
                    showDupeCom = True
                End If
            End If
        End If


        '50 height, mid tabs starline, tabs height 15
        showTab = True : activeTab = False
        xx = CInt((w - 1280) / 2)
        xx = w - 51
        xx += 1 'on top of starline
        activeTab = False : showTab = True : If currentView = 0 Then activeTab = True
        If game.EditObj.UnitSelected = -1 Then
            showTab = False
        End If
        s2 = "Trp"
        ' The count is subformations plus passengers plus one. Example: SFCount 5 and 2 passengers
        ' give 8, which is above 7, so "[>8]" is appended.
        If game.EditObj.UnitSelected > -1 AndAlso game.Data.UnitObj(game.EditObj.UnitSelected).SFCount + 1 + game.Data.UnitObj(game.EditObj.UnitSelected).PassengerCounter > 7 Then
            s2 += vbCrLf + "[>8]"
        End If
        ' The Trp and Det tabs are both disabled whenever no unit is selected.
        midTab1 = AddSubPart(New TextButtonPartClass2(1, s2, 50, "Click to view Troops", BackBitmap, xx, 2, Not showTab, activeTab, 56, 15, Nothing), xx, 2, 50, 56, 1)
        activeTab = False : showTab = True : If currentView = 1 Then activeTab = True
        If game.EditObj.UnitSelected = -1 Then
            showTab = False
        End If
        midTab2 = AddSubPart(New TextButtonPartClass2(1, "Det", 50, "Click to view Details", BackBitmap, xx, 56, Not showTab, activeTab, 56, 15, Nothing), xx, 56, 50, 56, 1)
        activeTab = False : showTab = True : If currentView = 2 Then activeTab = True
        If showComSubtab = False Then showTab = False
        ' The Com tab stays visible but is passed as disabled unless the order type allowed it
        ' above.
        midTab3 = AddSubPart(New TextButtonPartClass2(1, "Com", 50, "Click to view Combat Setup", BackBitmap, xx, 112, Not showTab, activeTab, 56, 15, Nothing), xx, 112, 50, 56, 1)
        activeTab = False : showTab = True : If currentView = 3 Then activeTab = True
        If showDupeCom = False Then showTab = False
        midTab4 = AddSubPart(New TextButtonPartClass2(1, "Off", 50, "Click to view Officer", BackBitmap, xx, 168, Not showTab, activeTab, 56, 15, Nothing), xx, 168, 50, 56, 1)

    End Sub


#End Region

End Class
