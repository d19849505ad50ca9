' Draws the information panel for the location on the selected hex: a framed header with the
' location picture, name and type, value cells for supply, fuel and, for supply-base types,
' structure and logistical bonus, then five supply-base mode buttons and two stat lists. When rule
' variable 701 is positive and left/right click mode is on, DrawLocInfo1280 draws instead. Two
' flags control what is shown: ok1 (the hex belongs to the regime whose turn it is) makes the mode
' buttons clickable, and ok2 (ownership, or fog of war off) reveals values. AddMouse regions give
' tooltips and, for buttons, click codes.
Option Strict Off
Option Explicit On

Imports System.Math
Imports System.Drawing.Bitmap
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Web
Imports System.Xml.XPath
Imports ICSharpCode.SharpZipLib.Zip
Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass

    Sub DrawLocInfo(ByVal g As Graphics)
        ' Either condition alone is not enough; when both hold, the alternate layout is drawn and
        ' this method draws nothing else.
        If game.Data.RuleVar(701) > 0 And game.EditObj.useLeftRightClickMode = True Then
            DrawLocInfo1280(g)
            Exit Sub
        End If
        Dim ok1, ok2 As Boolean
        Dim i, loc, lt, xoff, offx1, l As Integer
        Dim a1, a2, a3, a4 As String
        Dim size As SizeF = Nothing
        Dim smallpic, baseTypeNr, supplyBaseMode As Integer, basefull As Boolean
        Dim c1, c2, c3 As Color
        loc = -1
        lt = -1
        ok1 = True
        ok2 = True

        ' Location2 on map 0 at the selected coordinates; -1 means the hex has no location, so the
        ' method returns before drawing anything, not even the frame.
        loc = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location2
        If loc = -1 Then
            Exit Sub
        End If
        lt = game.Data.LocObj(loc).Type

        ' A hex owned by another regime hides values and disables the buttons; the fog-of-war
        ' check below only restores ok2, so ok1 stays false for foreign hexes.
        If game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Regime <> game.Data.Turn Then
            ok1 = False
            ok2 = False
        End If

        ' With fog of war off, values are shown to everyone.
        If game.Data.FOWOn = False Then
            ok2 = True
        End If

        ' Centres a 1024-pixel-wide layout in the window width w; for example w = 1280 gives mx =
        ' 128.
        Dim mx As Integer = (w - 1024) / 2

        'frame
        DrawBlockGradient2(g, mx + 20, 5, 409, 99, game.BradatroCol1, game.BradatroCol2)
        DrawFrame(OwnBitmap, BackBitmap, g, mx + 20, 5, 410, 100)

        smallpic = game.Data.LocTypeObj(lt).SmallGraphic
        supplyBaseMode = game.Data.LocObj(loc).supplyBaseMode
        baseTypeNr = lt
        basefull = False

        ' Mode 1 with supply and fuel both at or above the type maximum counts as full. Both the
        ' full case and hidden values fall back to mode 0 for the picture.
        If supplyBaseMode = 1 Then
            If game.Data.LocObj(loc).supply >= game.Data.LocTypeObj(baseTypeNr).maxSupply Then
                If game.Data.LocObj(loc).fuel >= game.Data.LocTypeObj(baseTypeNr).maxFuel Then
                    basefull = True
                End If
            End If
        End If
        If basefull = True Then
            supplyBaseMode = 0
        End If
        If ok2 = False Then
            supplyBaseMode = 0
        End If

        Dim bmp As Bitmap = GetBitmap(game.Data.SmallPicNr(smallpic), 1)
        ' The small picture is a strip of 128x96 frames and the mode selects the column, e.g. mode
        ' 3 reads from source x = 384.
        Dim rect1 As Rectangle = New Rectangle((128 * (supplyBaseMode)), 0, 128, 96)
        Dim rect2 As Rectangle = New Rectangle(mx + 10, 5, 128, 96)
        DrawSimplePart2(g, bmp, rect1, rect2)

        'text frame
        a1 = game.Data.LocObj(loc).Name
        DrawTextColouredBradatro(g, a1, game.BradatroFont8b, mx + 20 + 108, 10, Color.White)

        a1 = game.Data.LocTypeObj(lt).Name
        DrawTextColouredBradatro(g, a1, game.BradatroFont13, mx + 20 + 108, 30, Color.White)

        xoff = 128
        ' A 2-pixel separator spans the cells, and the loop draws vertical dividers at xoff 128,
        ' 203, 278 and 353; it stops when xoff reaches 428.
        DrawBlock(g, mx + xoff, 50, 300, 2, game.BradatroCol3.R, game.BradatroCol3.G, game.BradatroCol3.B, 255)
        Do Until xoff >= 370
            Call DrawBlockGradient2(g, mx + xoff, 51, 2, 51, game.BradatroCol3, game.BradatroCol2)
            xoff += 75
        Loop

        ' offx1 marks the start of each 75-pixel cell. The value is centred at offx1 + 39, the
        ' icon sits at offx1 + 23, and the mouse region goes back to offx1 - 23. The later += 52
        ' completes the 75-pixel step to the next cell.
        offx1 = mx + 20 + 108
        ' Under Option Strict Off the numeric values are converted to strings implicitly, so they
        ' can be replaced by "?" when hidden.
        a1 = game.Data.LocObj(loc).supply
        a2 = game.Data.LocTypeObj(lt).maxSupply
        If ok2 = False Then
            a1 = "?"
            a2 = "?"
        End If
        size = g.MeasureString(a1, game.BradatroFont8b)
        xoff = (offx1 + 39) - (size.Width / 2)
        DrawTextColouredBradatro(g, a1, game.BradatroFont8b, xoff, 79, Color.White)

        'draw icon
        offx1 += 23

        bmp = GetBitmap(game.ICONSUP2, 0)
        DrawSimple(g, bmp, offx1, 58)
        ' The tooltip uses the same a1/a2, so hidden values appear as "?" here too.
        AddMouse(New Rectangle(offx1 - 23, 51, 75, 50), "SUPPLY POINTS", "This Supply Dump has " & a1 & " of its ideal " & a2 & " Supply reserves.")

        offx1 += 52

        a1 = game.Data.LocObj(loc).fuel
        a2 = game.Data.LocTypeObj(lt).maxFuel
        If ok2 = False Then
            a1 = "?"
            a2 = "?"
        End If
        size = g.MeasureString(a1, game.BradatroFont8b)
        xoff = (offx1 + 39) - (size.Width / 2)
        DrawTextColouredBradatro(g, a1, game.BradatroFont8b, xoff, 79, Color.White)

        'draw icon
        offx1 += 23

        bmp = GetBitmap(game.ICONSU1, 0)
        DrawSimple(g, bmp, offx1, 58)
        AddMouse(New Rectangle(offx1 - 23, 51, 75, 50), "FUEL POINTS", "This Supply Dump has " & a1 & " of its ideal " & a2 & " Fuel reserves.")


        offx1 += 52



        ' Only supply-base types get the structure and logistical-bonus cells; other types keep
        ' just the supply and fuel cells.
        If game.Data.LocTypeObj(lt).isSupplyBase = True Then
            a1 = game.Data.LocObj(loc).StructuralPts
            a2 = game.Data.LocTypeObj(lt).StructuralPts
            ' Structure as a percentage of the type ideal, e.g. 30 of 40 gives "75%".
            a3 = CInt(100 * game.Data.LocObj(loc).StructuralPts / game.Data.LocTypeObj(lt).StructuralPts) & "%"
            If ok2 = False Then
                a1 = "?"
                a2 = "?"
                a3 = "?"
            End If
            size = g.MeasureString(a3, game.BradatroFont8b)
            xoff = (offx1 + 39) - (size.Width / 2)
            DrawTextColouredBradatro(g, a3, game.BradatroFont8b, xoff, 79, Color.White)

            'draw icon
            offx1 += 23

            bmp = GetBitmap(game.ICONSTR, 0)
            DrawSimple(g, bmp, offx1, 58)
            AddMouse(New Rectangle(offx1 - 23, 51, 75, 50), "STRUCTURAL POINTS", "This Supply Dump has " & a1 & " of its ideal " & a2 & " Structural points.")


            offx1 += 52

            ' These percentages feed only the logistical tooltip. a2 holds supply and a1 holds
            ' fuel, matching the order used in the tooltip sentence.
            a1 = CInt(100 * (game.Data.LocObj(loc).fuel / game.Data.LocTypeObj(lt).maxFuel)) & "%"
            a2 = CInt(100 * (game.Data.LocObj(loc).supply / game.Data.LocTypeObj(lt).maxSupply)) & "%"
            a3 = CInt(100 * (game.Data.LocObj(loc).StructuralPts / game.Data.LocTypeObj(lt).StructuralPts)) & "%"
            ' The bonus scales the type's Logistical value by the structural ratio and rounds with
            ' CInt, e.g. Logistical 10 at 30/40 gives 7.5, which banker's rounding makes "+8".
            a4 = "+" & CInt(game.Data.LocTypeObj(lt).Logistical * (game.Data.LocObj(loc).StructuralPts / game.Data.LocTypeObj(lt).StructuralPts))
            Dim a5 As String = game.Data.LocTypeObj(lt).Logistical.ToString
            If ok2 = False Then
                a1 = "?"
                a2 = "?"
                a3 = "?"
                a4 = "?"
                a5 = "?"
            End If
            size = g.MeasureString(a4, game.BradatroFont8b)
            xoff = (offx1 + 39) - (size.Width / 2)
            DrawTextColouredBradatro(g, a4, game.BradatroFont8b, xoff, 79, Color.White)

            'draw icon
            offx1 += 23

            bmp = GetBitmap(game.ICONAP1, 0)
            DrawSimple(g, bmp, offx1, 58)

            AddMouse(New Rectangle(offx1 - 23, 51, 75, 50), "LOGISTICAL BONUS", _
                "This Supply Dump gives " & a4 & " of its ideal +" & a5 & " AP of Logistical Bonus. " & _
                "This is because the base has " & a2 & " Supply reserves and " & a1 & " Fuel reserves. " & _
                "Structural Points are at " & a3 & ".")

            offx1 += 52
        End If


        'and now the toggle buttons
        xoff = mx + 22
        ' Buttons and both stat lists are drawn only when values are visible, so a foreign hex
        ' under fog shows just the header cells.
        If ok2 = True Then
            If game.Data.LocTypeObj(lt).isSupplyBase = True Then

                ' Five mode buttons, each 75 pixels wide and 83 apart, starting at mx + 22. The
                ' loop index i is the mode number compared against supplyBaseMode.
                For i = 1 To 5


                    c1 = game.BradatroCol1
                    c2 = game.BradatroCol2
                    c3 = Color.White
                    ' The current mode keeps full colours. Other buttons are darkened, and much
                    ' more strongly when the mode is fixed, to show they cannot be chosen.
                    If game.Data.LocObj(loc).supplyBaseFixed > 0 Then
                        If i <> game.Data.LocObj(loc).supplyBaseMode Then
                            c1 = LightenColor(c1, -130)
                            c2 = LightenColor(c2, -130)
                            c3 = LightenColor(c3, -150)
                        End If
                    Else
                        If i <> game.Data.LocObj(loc).supplyBaseMode Then
                            c1 = LightenColor(c1, -70)
                            c2 = LightenColor(c2, -70)
                            c3 = LightenColor(c3, -70)
                        End If
                    End If
                    'draw button
                    'button frame
                    DrawBlockGradient2(g, xoff, 110, 75, 99, c1, c2)
                    DrawFrame(OwnBitmap, BackBitmap, g, xoff, 110, 75, 100)

                    a1 = ""
                    If i = 1 Then a1 = "Regular"
                    If i = 2 Then a1 = "Build-Up"
                    If i = 3 Then a1 = "Deplete"
                    If i = 4 Then a1 = "Evacuate"
                    If i = 5 Then a1 = "Destroy"

                    size = g.MeasureString(a1, game.BradatroFont8b)
                    offx1 = (xoff + 37) - (size.Width / 2)
                    DrawTextColouredBradatro(g, a1, game.BradatroFont8b, offx1, 120, c3)

                    ' The flag icon marks the active mode. "FIXED" is added below it only when the
                    ' base's mode is locked.
                    If i = game.Data.LocObj(loc).supplyBaseMode Then
                        'show flag

                        bmp = GetBitmap(game.ICONFLAG, 0)
                        DrawSimple(g, bmp, xoff + 24, 140)

                    End If

                    If game.Data.LocObj(loc).supplyBaseFixed > 0 And i = game.Data.LocObj(loc).supplyBaseMode Then
                        a4 = "FIXED"
                        size = g.MeasureString(a4, game.BradatroFont8b)
                        offx1 = (xoff + 37) - (size.Width / 2)
                        DrawTextColouredBradatro(g, a4, game.BradatroFont8b, offx1, 182, c3)
                    End If

                    ' Click code is 200 plus the mode, e.g. Build-Up gives 202. It becomes -1,
                    ' meaning no action, for the active mode or whenever the mode is fixed.
                    l = 200 + i
                    If i = game.Data.LocObj(loc).supplyBaseMode Then l = -1
                    If game.Data.LocObj(loc).supplyBaseFixed > 0 Then l = -1

                    If i = 1 Then a3 = "The Supply Base functions as a Logistical Node. It will NOT request any missing Supply or Fuel."
                    If i = 2 Then a3 = "The Supply Base functions as a Logistical Node. It will request any missing Supply or Fuel."
                    If i = 3 Then a3 = "The Supply Base has no Logistical function. Its Supply and Fuel will be used by your Units."
                    If i = 4 Then a3 = "The Supply Base has no Logistical function. Its Supply and Fuel will be transferred back to high command HQs."
                    If i = 5 Then a3 = "The Supply Base has no Logistical function. Its Supply and Fuel will be destroyed."

                    ' With fog off an enemy base still shows its buttons, but without ownership
                    ' they get no tooltip or click region.
                    If ok1 = True Then

                        AddMouse(New Rectangle(xoff, 110, 75, 100), a1.ToUpper, a3, l)

                    End If

                    xoff += 83

                Next

            End If

            'draw supply base stats
            mx = (w - 1024) / 2
            ' The live stats list sits 460 pixels right of the layout origin, beside the header
            ' frame.
            mx += 460

            ' Rows carry a label and a value string; the remaining add arguments are left as empty
            ' or -1 placeholders throughout.
            Dim list1 As New ListClass
            DrawTextColouredBradatro(g, "SUPPLY STATS", game.BradatroFont8b, mx + 7, 11, Color.White)
            'listbox!!!
            If game.Data.LocTypeObj(lt).isSupplyBase = True Then
                a1 = game.Data.LocObj(loc).supply.ToString
                list1.add("Supply reserves", -1, a1, "", "", "", -1, Nothing, -1)

                a1 = game.Data.LocObj(loc).fuel.ToString
                list1.add("Fuel reserves", -1, a1, "", "", "", -1, Nothing, -1)

                ' In/Req pairs show amount received against amount requested, e.g. "40/100".
                a1 = game.Data.LocObj(loc).supplyIn.ToString & "/" & game.Data.LocObj(loc).supplyReq.ToString
                list1.add("Supply In/Req", -1, a1, "", "", "", -1, Nothing, -1)


                a1 = game.Data.LocObj(loc).fuelIn.ToString & "/" & game.Data.LocObj(loc).fuelReq.ToString
                list1.add("Fuel In/Req", -1, a1, "", "", "", -1, Nothing, -1)

                a1 = game.Data.LocObj(loc).supplyOutUnits.ToString
                list1.add("Supply to Units", -1, a1, "", "", "", -1, Nothing, -1)


                a1 = game.Data.LocObj(loc).fuelOutUnits.ToString
                list1.add("Fuel to Units", -1, a1, "", "", "", -1, Nothing, -1)

                a1 = game.Data.LocObj(loc).supplyEvacuated.ToString
                list1.add("Supply evacuated", -1, a1, "", "", "", -1, Nothing, -1)

                a1 = game.Data.LocObj(loc).fuelEvacuated.ToString
                list1.add("Fuel evacuated", -1, a1, "", "", "", -1, Nothing, -1)

                a1 = game.Data.LocObj(loc).supplyDestroyed.ToString
                list1.add("Supply destroyed", -1, a1, "", "", "", -1, Nothing, -1)


                a1 = game.Data.LocObj(loc).fuelDestroyed.ToString
                list1.add("Fuel destroyed", -1, a1, "", "", "", -1, Nothing, -1)

            End If

            ' Supply sources list their off-map reserves and inflow. A type flagged as both base
            ' and source would append both sets of rows to the same list.
            If game.Data.LocTypeObj(lt).isSupplySource = True Then


                a1 = game.Data.LocObj(loc).supply.ToString
                list1.add("Supply reserves Off-Map", -1, a1, "", "", "", -1, Nothing, -1)

                a1 = game.Data.LocObj(loc).fuel.ToString
                list1.add("Fuel reserves Off Map", -1, a1, "", "", "", -1, Nothing, -1)

                a1 = game.Data.LocObj(loc).supplyIn.ToString
                list1.add("Supply In", -1, a1, "", "", "", -1, Nothing, -1)


                a1 = game.Data.LocObj(loc).fuelIn.ToString
                list1.add("Fuel In", -1, a1, "", "", "", -1, Nothing, -1)

                a1 = game.Data.LocObj(loc).supplyOutUnits.ToString
                list1.add("Supply to Units", -1, a1, "", "", "", -1, Nothing, -1)


                a1 = game.Data.LocObj(loc).fuelOutUnits.ToString
                list1.add("Fuel to Units", -1, a1, "", "", "", -1, Nothing, -1)

                a1 = game.Data.LocObj(loc).supplyEvacuated.ToString
                list1.add("Supply evacuated", -1, a1, "", "", "", -1, Nothing, -1)

                a1 = game.Data.LocObj(loc).fuelEvacuated.ToString
                list1.add("Fuel evacuated", -1, a1, "", "", "", -1, Nothing, -1)


            End If

            ' The list part paints to its own bitmap, which is copied onto g at (mx, 29) and then
            ' disposed. It is only needed for this one paint.
            Dim list1Container As New ListSubPartClass(list1, 10, 270, -1, game, False, "", False, False, 0, True, 60, False, OwnBitmap, mx, 29, True, Nothing, 16)
            bmp = list1Container.Paint
            DrawSimple(g, bmp, mx, 29)
            list1Container.Dispose()

            ' A fresh list holds the type's fixed maximums, drawn 285 pixels further right, and
            ' only for supply-base types.
            list1 = New ListClass
            If game.Data.LocTypeObj(lt).isSupplyBase = True Then

                mx += 285
                DrawTextColouredBradatro(g, "SUPPLY BASE TYPE STATS", game.BradatroFont8b, mx + 7, 11, Color.White)

                ' Type values are integers turned into strings implicitly. Range gets an " AP"
                ' suffix and the evacuate and destroy limits get "%".
                a1 = game.Data.LocTypeObj(lt).maxSupply
                list1.add("Max Supply reserve", -1, a1, "", "", "", -1, Nothing, -1)

                a1 = game.Data.LocTypeObj(lt).maxFuel
                list1.add("Max Fuel reserve", -1, a1, "", "", "", -1, Nothing, -1)

                a1 = game.Data.LocTypeObj(lt).Logistical
                list1.add("Max Logistical bonus", -1, a1, "", "", "", -1, Nothing, -1)

                a1 = game.Data.LocTypeObj(lt).StructuralPts
                list1.add("Ideal Structural points", -1, a1, "", "", "", -1, Nothing, -1)

                a1 = game.Data.LocTypeObj(lt).AutoRecoverPts
                list1.add("Auto-Repair", -1, a1, "", "", "", -1, Nothing, -1)

                a1 = game.Data.LocTypeObj(lt).supplyRange.ToString & " AP"
                list1.add("Supply Range", -1, a1, "", "", "", -1, Nothing, -1)


                a1 = game.Data.LocTypeObj(lt).maxEvacuate.ToString & "%"
                list1.add("Max Evacuate per Turn", -1, a1, "", "", "", -1, Nothing, -1)

                a1 = game.Data.LocTypeObj(lt).maxDestroy.ToString & "%"
                list1.add("Max Destroy per Turn", -1, a1, "", "", "", -1, Nothing, -1)

                list1Container = New ListSubPartClass(list1, 10, 270, -1, game, False, "", False, False, 0, True, 60, False, OwnBitmap, mx, 29, True, Nothing, 16)
                bmp = list1Container.Paint
                DrawSimple(g, bmp, mx, 29)
                list1Container.Dispose()

            End If
        End If


    End Sub
End Class
