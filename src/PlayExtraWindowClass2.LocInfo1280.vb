' Draws the information panel for the location on the selected hex of map 0, as part of a window
' class split over partial files. DrawLocInfo1280 reads the location and its type from game.Data.
' It decides from the hex owner and the fog-of-war flag whether figures are shown or replaced by
' "?". It then paints a framed top strip with a portrait, names and up to four value cells, each
' with its own hover region. For visible locations it adds five supply-stance buttons for supply
' bases, then one or two stat lists painted through ListSubPartClass at fixed x positions.
Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass

    Public Sub DrawLocInfo1280(ByVal g As Graphics)
        Dim LocNr As Integer = -1
        Dim LocTypeNr As Integer = -1
        ' These defaults are overwritten below before use. hotkey decides whether the stance
        ' buttons get hover and click regions, and invisible decides whether figures are masked.
        Dim hotkey As Boolean = True
        Dim invisible As Boolean = True

        ' The location is looked up on map 0 at the selected hex, and nothing is drawn when the
        ' hex carries none.
        LocNr = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location2
        If LocNr = -1 Then
            Exit Sub
        End If
        LocTypeNr = game.Data.LocObj(LocNr).Type
        ' Only the regime whose turn it is sees real values and gets clickable stance buttons.
        ' Every other owner gets masked values and no button regions.
        If game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Regime = game.Data.Turn Then
            hotkey = True
            invisible = False
        Else
            hotkey = False
            invisible = True
        End If
        ' With fog of war off, values are unmasked for every owner, but hotkey stays False for
        ' other regimes.
        If game.Data.FOWOn = False Then invisible = False

        Dim ww As Integer = CInt((w - 1280) / 2)
        ww = 0
        ' The left offset always ends at 33 pixels whatever the window width w, so the top panel
        ' starts at x = 53.
        ww = ww + 33

        Dim s As String
        Dim i, x As Integer
        ' The gradient block is one pixel smaller in each direction than the 410 by 100 frame
        ' drawn over it.
        DrawMod.DrawBlockGradient2(g, ww + 20, 5, 409, 99, game.BradatroCol1, game.BradatroCol2)
        DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, ww + 20, 5, 410, 100, -1, -1)

        '---portrait
        Dim ID As Integer = game.Data.LocTypeObj(LocTypeNr).SmallGraphic
        Dim x1 As Integer = game.Data.LocObj(LocNr).supplyBaseMode
        ' The sprite sheet column index equals supplyBaseMode, except that mode 1 with both supply
        ' and fuel at or above their maxima falls back to column 0, as do masked locations.
        ' Example: mode 3 gives a source rectangle starting at x = 384, and mode 1 with 500 of 600
        ' supply gives x = 128.
        If x1 = 1 AndAlso game.Data.LocObj(LocNr).supply >= game.Data.LocTypeObj(LocTypeNr).maxSupply AndAlso game.Data.LocObj(LocNr).fuel >= game.Data.LocTypeObj(LocTypeNr).maxFuel Then
            x1 = 0
        End If
        If invisible = True Then
            x1 = 0
        End If
        Dim ABitmap As Bitmap
        ABitmap = BitmapStore.GetBitmap(game.Data.SmallPicNr(ID), 1)
        Dim GraphicRectangle2 As Rectangle = New Rectangle(128 * x1, 0, 128, 96)
        ' The portrait is drawn at ww + 10, so it overlaps the left edge of the frame that starts
        ' at ww + 20.
        Dim GraphicRectangle3 As Rectangle = New Rectangle(ww + 10, 5, 128, 96)
        DrawMod.DrawSimplePart2(g, ABitmap, GraphicRectangle2, GraphicRectangle3)
        s = game.Data.LocObj(LocNr).Name
        DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont8b, ww + 20 + 108, 10, Color.White, False)
        s = game.Data.LocTypeObj(LocTypeNr).Name
        DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont13, ww + 20 + 108, 30, Color.White, False)
        ' A 300-pixel rule at y = 50 and vertical dividers every 75 pixels from x = 128 (128, 203,
        ' 278, 353) mark out the value cells filled below. The loop stops once x reaches 428.
        x = 128
        DrawMod.DrawBlock(g, ww + x, 50, 300, 2, game.BradatroCol3.R, game.BradatroCol3.G, game.BradatroCol3.B, 255)
        Do While x < 370
            DrawMod.DrawBlockGradient2(g, ww + x, 51, 2, 51, game.BradatroCol3, game.BradatroCol2)
            x = x + 75
        Loop

        '---Supply
        Dim s2 As String = ""
        Dim s3 As String = ""
        Dim ItemSize As SizeF = New SizeF(0.0F, 0.0F)
        ' Each cell spans 75 pixels: the value is centred on x + 39, the icon sits 23 pixels in,
        ' and the next cell starts 52 pixels after that. Example: with ww = 33 the first cell
        ' starts at 161, so a value 20 pixels wide is drawn from 161 + 39 - 10 = 190.
        x = ww + 20 + 88 + 20
        s = CStr(game.Data.LocObj(LocNr).supply)
        s2 = CStr(game.Data.LocTypeObj(LocTypeNr).maxSupply)
        ' Masking happens after the real numbers are read, so both the cell text and the tooltip
        ' show ? for a location the player may not see.
        If invisible = True Then
            s = "?"
            s2 = "?"
        End If
        ItemSize = g.MeasureString(s, game.BradatroFont8b)
        i = CInt(x + 39 - (ItemSize.Width) / 2)
        DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont8b, i, 79, Color.White, False)
        x = x + 23
        ABitmap = BitmapStore.GetBitmap(game.ICONSUP2, 0)
        DrawMod.DrawSimple(g, ABitmap, x, 58)
        ' The hover rectangle starts back at the cell's left edge (x - 23) and covers the whole 75
        ' by 50 cell below the rule.
        AddMouse(New Rectangle(x - 23, 51, 75, 50), "SUPPLY POINTS", "This Supply Dump has " & s & " of its ideal " & s2 & " Supply reserves.", 0, -1)
        x = x + 52
        s = CStr(game.Data.LocObj(LocNr).fuel)
        s2 = CStr(game.Data.LocTypeObj(LocTypeNr).maxFuel)
        If invisible = True Then
            s = "?"
            s2 = "?"
        End If
        ItemSize = g.MeasureString(s, game.BradatroFont8b)
        i = CInt(x + 39 - (ItemSize.Width) / 2)
        DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont8b, i, 79, Color.White, False)
        x = x + 23
        ABitmap = BitmapStore.GetBitmap(game.ICONSU1, 0)
        DrawMod.DrawSimple(g, ABitmap, x, 58)
        AddMouse(New Rectangle(x - 23, 51, 75, 50), "FUEL POINTS", "This Supply Dump has " & s & " of its ideal " & s2 & " Fuel reserves.", 0, -1)
        x = x + 52
        ' The structural and logistical cells appear only for supply base types. Otherwise the top
        ' strip holds just the supply and fuel cells.
        If game.Data.LocTypeObj(LocTypeNr).isSupplyBase = True Then
            s = CStr(game.Data.LocObj(LocNr).StructuralPts)
            s2 = CStr(game.Data.LocTypeObj(LocTypeNr).StructuralPts)
            ' The ratio is computed in Double and rounded by CInt, so 45 of 60 points shows 75%.
            ' It expects the type's StructuralPts to be above zero.
            s3 = CStr(CInt((100 * game.Data.LocObj(LocNr).StructuralPts) / (game.Data.LocTypeObj(LocTypeNr).StructuralPts))) & "%"
            If invisible = True Then
                s = "?"
                s2 = "?"
                s3 = "?"
            End If
            ItemSize = g.MeasureString(s3, game.BradatroFont8b)
            i = CInt(x + 39 - (ItemSize.Width) / 2)
            DrawMod.DrawTextColouredBradatro(g, s3, game.BradatroFont8b, i, 79, Color.White, False)
            x = x + 23
            ABitmap = BitmapStore.GetBitmap(game.ICONSTR, 0)
            DrawMod.DrawSimple(g, ABitmap, x, 58)
            AddMouse(New Rectangle(x - 23, 51, 75, 50), "STRUCTURAL POINTS", "This Supply Dump has " & s & " of its ideal " & s2 & " Structural points.", 0, -1)
            x = x + 52
            ' The fuel and supply percentages are used only in the tooltip text. CInt rounds
            ' halves to even, so 62.5% shows as 62%.
            s = CStr(CInt(100 * (CDbl(game.Data.LocObj(LocNr).fuel) / CDbl(game.Data.LocTypeObj(LocTypeNr).maxFuel)))) & "%"
            s2 = CStr(CInt(100 * (CDbl(game.Data.LocObj(LocNr).supply) / CDbl(game.Data.LocTypeObj(LocTypeNr).maxSupply)))) & "%"
            Dim s4 As String = CStr(CInt(100 * (CDbl(game.Data.LocObj(LocNr).StructuralPts) / CDbl(game.Data.LocTypeObj(LocTypeNr).StructuralPts)))) & "%"
            ' The displayed bonus scales the type's Logistical value by the structural ratio
            ' alone, rounded by CInt. Example: Logistical 4 with 30 of 60 structural points gives
            ' +2.
            s3 = "+" & CStr(CInt(game.Data.LocTypeObj(LocTypeNr).Logistical * (CDbl(game.Data.LocObj(LocNr).StructuralPts) / CDbl(game.Data.LocTypeObj(LocTypeNr).StructuralPts))))
            Dim s5 As String = CStr(game.Data.LocTypeObj(LocTypeNr).Logistical)
            ' All parts of the logistical tooltip are masked.
            If invisible = True Then
                s = "?"
                s2 = "?"
                s3 = "?"
                s4 = "?"
                s5 = "?"
            End If
            ItemSize = g.MeasureString(s3, game.BradatroFont8b)
            i = CInt(x + 39 - (ItemSize.Width) / 2)
            DrawMod.DrawTextColouredBradatro(g, s3, game.BradatroFont8b, i, 79, Color.White, False)
            x = x + 23
            ABitmap = BitmapStore.GetBitmap(game.ICONAP1, 0)
            DrawMod.DrawSimple(g, ABitmap, x, 58)
            ' The tooltip puts s2 into the Supply slot and s into the Fuel slot, matching how they
            ' were computed above.
            AddMouse(New Rectangle(x - 23, 51, 75, 50), "LOGISTICAL BONUS", "This Supply Dump gives " & s3 & " of its ideal +" & s5 & " AP of Logistical Bonus. This is because the base has " & s2 & " Supply reserves and " & s & " Fuel reserves. Structural Points are at " & s4 & ".", 0, -1)
            x = x + 52
        End If

        ' The stance row starts 2 pixels right of the top panel and sits below it at y = 110. It
        ' and both stat lists are skipped entirely for masked locations.
        x = ww + 22
        If invisible = False Then
            '--supply stance
            If game.Data.LocTypeObj(LocTypeNr).isSupplyBase = True Then
                For ii As Integer = 1 To 5
                    Dim c1, c2, c3 As Color
                    c1 = game.BradatroCol1
                    c2 = game.BradatroCol2
                    c3 = Color.White
                    ' A fixed stance dims the other buttons more strongly (-130 background, -150
                    ' text) than an unfixed one (-70).
                    If game.Data.LocObj(LocNr).supplyBaseFixed > 0 Then
                        If ii <> game.Data.LocObj(LocNr).supplyBaseMode Then
                            c1 = DrawMod.LightenColor(c1, -130)
                            c2 = DrawMod.LightenColor(c2, -130)
                            c3 = DrawMod.LightenColor(c3, -150)
                        End If
                    Else
                        If ii <> game.Data.LocObj(LocNr).supplyBaseMode Then
                            c1 = DrawMod.LightenColor(c1, -70)
                            c2 = DrawMod.LightenColor(c2, -70)
                            c3 = DrawMod.LightenColor(c3, -70)
                        End If
                    End If

                    DrawMod.DrawBlockGradient2(g, x, 110, 75, 99, c1, c2)
                    DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, x, 110, 75, 100, -1, -1)
                    s = ""
                    If ii = 1 Then s = "Regular"
                    If ii = 2 Then s = "Build-Up"
                    If ii = 3 Then s = "Deplete"
                    If ii = 4 Then s = "Evacuate"
                    If ii = 5 Then s = "Destroy"
                    ItemSize = g.MeasureString(s, game.BradatroFont8b)
                    i = CInt(x + 37 - (ItemSize.Width) / 2)
                    DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont8b, i, 120, c3, False)
                    ' The flag icon marks the current stance, and FIXED is written under it only
                    ' when supplyBaseFixed is positive.
                    If ii = game.Data.LocObj(LocNr).supplyBaseMode Then
                        ABitmap = BitmapStore.GetBitmap(game.ICONFLAG, 0)
                        DrawMod.DrawSimple(g, ABitmap, x + 24, 140)
                    End If
                    '--fixed
                    If game.Data.LocObj(LocNr).supplyBaseFixed > 0 And ii = game.Data.LocObj(LocNr).supplyBaseMode Then
                        s3 = "FIXED"
                        ItemSize = g.MeasureString(s3, game.BradatroFont8b)
                        i = CInt(x + 37 - (ItemSize.Width) / 2)
                        DrawMod.DrawTextColouredBradatro(g, s3, game.BradatroFont8b, i, 182, c3, False)
                    End If
                    ' Each button reports key 200 + ii, so Regular to Destroy map to 201 to 205.
                    ' The current stance and every button of a fixed base get -1 instead.
                    Dim keyNr As Integer = 200 + ii
                    If ii = game.Data.LocObj(LocNr).supplyBaseMode Then keyNr = -1
                    If game.Data.LocObj(LocNr).supplyBaseFixed > 0 Then keyNr = -1
                    If ii = 1 Then s2 = "The Supply Base functions as a Logistical Node. It will NOT request any missing Supply or Fuel."
                    If ii = 2 Then s2 = "The Supply Base functions as a Logistical Node. It will request any missing Supply or Fuel."
                    If ii = 3 Then s2 = "The Supply Base has not Logistical function. Its Supply and Fuel will be used by your Units."
                    If ii = 4 Then s2 = "The Supply Base has not Logistical function. Its Supply and Fuel will be transferred back to high command HQs."
                    If ii = 5 Then s2 = "The Supply Base has not Logistical function. Its Supply and Fuel will be destroyed."
                    ' With fog of war off, other regimes see this row drawn but get no hover or
                    ' click regions for it.
                    If hotkey = True Then
                        AddMouse(New Rectangle(x, 110, 75, 100), s.ToUpper, s2, keyNr, -1)
                    End If
                    ' Buttons are 75 pixels wide with an 8-pixel gap, so with ww = 33 they start
                    ' at x = 55, 138, 221, 304 and 387.
                    x = x + 83
                Next
            End If

            ' The stat lists use absolute x positions rather than the panel offset, so they sit at
            ' 700 and, for supply bases, at 985.
            ww = 700
            Dim List As ListClass = New ListClass
            ' The heading and list are painted even when the type is neither a supply base nor a
            ' supply source, leaving the list empty. A type with both flags gets both groups of
            ' rows.
            DrawMod.DrawTextColouredBradatro(g, "SUPPLY STATS", game.BradatroFont8b, ww + 7, 11, Color.White, False)
            If game.Data.LocTypeObj(LocTypeNr).isSupplyBase = True Then
                s = CStr(game.Data.LocObj(LocNr).supply)
                List.add("Supply reserves", -1, s, "", "", "", -1, Nothing, -1)
                s = CStr(game.Data.LocObj(LocNr).fuel)
                List.add("Fuel reserves", -1, s, "", "", "", -1, Nothing, -1)
                s = CStr(game.Data.LocObj(LocNr).supplyIn) & "/" & CStr(game.Data.LocObj(LocNr).supplyReq)
                List.add("Supply In/Req", -1, s, "", "", "", -1, Nothing, -1)
                s = CStr(game.Data.LocObj(LocNr).fuelIn) & "/" & CStr(game.Data.LocObj(LocNr).fuelReq)
                List.add("Fuel In/Req", -1, s, "", "", "", -1, Nothing, -1)
                s = CStr(game.Data.LocObj(LocNr).supplyOutUnits)
                List.add("Supply to Units", -1, s, "", "", "", -1, Nothing, -1)
                s = CStr(game.Data.LocObj(LocNr).fuelOutUnits)
                List.add("Fuel to Units", -1, s, "", "", "", -1, Nothing, -1)
                s = CStr(game.Data.LocObj(LocNr).supplyEvacuated)
                List.add("Supply evacuated", -1, s, "", "", "", -1, Nothing, -1)
                s = CStr(game.Data.LocObj(LocNr).fuelEvacuated)
                List.add("Fuel evacuated", -1, s, "", "", "", -1, Nothing, -1)
                s = CStr(game.Data.LocObj(LocNr).supplyDestroyed)
                List.add("Supply destroyed", -1, s, "", "", "", -1, Nothing, -1)
                s = CStr(game.Data.LocObj(LocNr).fuelDestroyed)
                List.add("Fuel destroyed", -1, s, "", "", "", -1, Nothing, -1)
            End If
            ' Supply source rows reuse the supply and fuel fields but label them as off-map
            ' reserves and leave out the request figures.
            If game.Data.LocTypeObj(LocTypeNr).isSupplySource = True Then
                s = CStr(game.Data.LocObj(LocNr).supply)
                List.add("Supply reserves Off-Map", -1, s, "", "", "", -1, Nothing, -1)
                s = CStr(game.Data.LocObj(LocNr).fuel)
                List.add("Fuel reserves Off Map", -1, s, "", "", "", -1, Nothing, -1)
                s = CStr(game.Data.LocObj(LocNr).supplyIn)
                List.add("Supply In", -1, s, "", "", "", -1, Nothing, -1)
                s = CStr(game.Data.LocObj(LocNr).fuelIn)
                List.add("Fuel In", -1, s, "", "", "", -1, Nothing, -1)
                s = CStr(game.Data.LocObj(LocNr).supplyOutUnits)
                List.add("Supply to Units", -1, s, "", "", "", -1, Nothing, -1)
                s = CStr(game.Data.LocObj(LocNr).fuelOutUnits)
                List.add("Fuel to Units", -1, s, "", "", "", -1, Nothing, -1)
                s = CStr(game.Data.LocObj(LocNr).supplyEvacuated)
                List.add("Supply evacuated", -1, s, "", "", "", -1, Nothing, -1)
                s = CStr(game.Data.LocObj(LocNr).fuelEvacuated)
                List.add("Fuel evacuated", -1, s, "", "", "", -1, Nothing, -1)
            End If
            Dim ListSub As ListSubPartClass
            ' The list is rendered to its own bitmap, copied onto g at the position it was created
            ' with, and disposed right after, so no list part outlives this call.
            ListSub = New ListSubPartClass(List, 10, 270, -1, game, False, "", False, False, 0, True, 60, False, OwnBitmap, ww, 29, True, Nothing, 16)
            ABitmap = ListSub.Paint()
            DrawMod.DrawSimple(g, ABitmap, ww, 29)
            ListSub.Dispose()

            '--supplyBase
            List = New ListClass
            ' A fresh list is started so the type stats do not repeat the rows above. This second
            ' column appears only for supply base types, 285 pixels right of the first.
            If game.Data.LocTypeObj(LocTypeNr).isSupplyBase = True Then
                ww = ww + 285
                DrawMod.DrawTextColouredBradatro(g, "SUPPLY BASE TYPE STATS", game.BradatroFont8b, ww + 7, 11, Color.White, False)
                s = CStr(game.Data.LocTypeObj(LocTypeNr).maxSupply)
                List.add("Max Supply reserve", -1, s, "", "", "", -1, Nothing, -1)
                s = CStr(game.Data.LocTypeObj(LocTypeNr).maxFuel)
                List.add("Max Fuel reserve", -1, s, "", "", "", -1, Nothing, -1)
                s = CStr(game.Data.LocTypeObj(LocTypeNr).Logistical)
                List.add("Max Logistical bonus", -1, s, "", "", "", -1, Nothing, -1)
                s = CStr(game.Data.LocTypeObj(LocTypeNr).StructuralPts)
                List.add("Ideal Structural points", -1, s, "", "", "", -1, Nothing, -1)
                s = CStr(game.Data.LocTypeObj(LocTypeNr).AutoRecoverPts)
                List.add("Auto-Repair", -1, s, "", "", "", -1, Nothing, -1)
                ' Supply range is labelled in AP, and the evacuate and destroy limits as per-turn
                ' percentages, taken as stored on the location type.
                s = CStr(game.Data.LocTypeObj(LocTypeNr).supplyRange) & " AP"
                List.add("Supply Range", -1, s, "", "", "", -1, Nothing, -1)
                s = CStr(game.Data.LocTypeObj(LocTypeNr).maxEvacuate) & "%"
                List.add("Max Evacuate per Turn", -1, s, "", "", "", -1, Nothing, -1)
                s = CStr(game.Data.LocTypeObj(LocTypeNr).maxDestroy) & "%"
                List.add("Max Destroy per Turn", -1, s, "", "", "", -1, Nothing, -1)
                ListSub = New ListSubPartClass(List, 10, 270, -1, game, False, "", False, False, 0, True, 60, False, OwnBitmap, ww, 29, True, Nothing, 16)
                ABitmap = ListSub.Paint()
                DrawMod.DrawSimple(g, ABitmap, ww, 29)
                ListSub.Dispose()
            End If
        End If

    End Sub

End Class
