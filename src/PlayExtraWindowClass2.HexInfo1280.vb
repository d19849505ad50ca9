' Draws the information panel for the currently selected hex on the 1280-wide layout. It adds two
' stacked tab buttons, Stat and Fire, with `currentView4` choosing which one is highlighted. It
' then draws a framed preview of the hex, the landscape name and the location name with
' coordinates. The right side shows either this turn's fire-log entries for the hex, read from the
' string list that rule var 485 names, or six placeholder terrain columns. Display flags on
' `game.EditObj` are saved, overridden for the preview render and restored, so the main map
' drawing keeps its settings.
Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass

    Public Sub DrawHexInfo1280(ByVal g As Drawing.Graphics)


        Dim tx As Integer
        Dim ty As Integer
        Dim tz As Integer
        Dim tw As Integer
        Dim tu As Integer

        Dim i1 As Integer
        Dim f1 As Boolean
        Dim f2 As Boolean
        Dim f5 As Boolean
        Dim tbpm As Bitmap
        Dim f3 As Boolean
        Dim i2 As Integer
        Dim i3 As Integer
        Dim fx As Integer
        Dim fy As Integer
        Dim fz As Integer
        Dim ts As String
        Dim tip As String
        Dim u As SizeF
        u = New SizeF()


        fx = -1
        fy = -1
        f3 = True
        ' A landscape type of -1 means there is nothing to describe, so the method leaves before
        ' adding any buttons or drawing anything.
        fz = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).LandscapeType
        If fz = -1 Then Exit Sub
        ' Location is an index into `LocObj`, or -1 when the hex has none; `fy` then stays -1 and
        ' the title falls back to "Hex".
        fx = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location
        If fx > -1 Then
            fy = game.Data.LocObj(fx).Type
        End If
        If game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Regime <> game.Data.Turn Then
            f3 = False
        End If


        'make the buttons

        Dim f4 As Boolean
        f4 = True
        Dim fb1 As Boolean
        fb1 = False
        Dim tpx As Integer

        tpx = (w - 1280) / 2
        ' The tab buttons sit in a 50-pixel column at the right edge; for example, `w` = 1280
        ' gives 1229 + 1 = 1230.
        tpx = w - 51
        tpx += 1
        fb1 = False
        f4 = True
        ' `fb1` highlights the button whose view is active, so exactly one of the two tabs appears
        ' selected for view 0 or 1.
        If currentView4 = 0 Then fb1 = True

        ' Stat occupies y 2 to 108 and Fire starts at y 106, so the two 106-pixel buttons form a
        ' vertical strip; the returned ids are kept in `midTab5` and `midTab6`.
        midTab5 = AddSubPart(New TextButtonPartClass2(1, "Stat", 50, "Click to view Hex statistical details", BackBitmap, tpx, 2, Not f4, fb1, 106, 15, Nothing), tpx, 2, 50, 106, 1)


        fb1 = False
        f4 = True
        If currentView4 = 1 Then fb1 = True
        midTab6 = AddSubPart(New TextButtonPartClass2(1, "Fire", 50, "Click to view Fire List details", BackBitmap, tpx, 106, Not f4, fb1, 106, 15, Nothing), tpx, 106, 50, 106, 1)

        '' draw the main window

        tpx = 0
        tpx += 33

        ' The gradient fill and frame start at x = 53 (33 + 20) and enclose the preview and both
        ' title lines.
        DrawMod.DrawBlockGradient2(g, tpx + 20, 5, 379, 204, game.MarcCol1, game.MarcCol2)
        DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, tpx + 20, 5, 380, 205)

        ' The current hide, raster, order and detail settings are saved and then forced off or on,
        ' so `DrawHex` renders only the bare hex without unit, order or grid overlays.
        i2 = game.EditObj.HideUnit
        game.EditObj.HideUnit = 0
        f5 = game.EditObj.HexRasterOn
        game.EditObj.HexRasterOn = False
        i3 = game.EditObj.OrderType
        game.EditObj.OrderType = 0
        Dim i4 As Integer = game.EditObj.udsUnitOrderMode
        game.EditObj.udsUnitOrderMode = 0
        f1 = game.EditObj.HideDetail
        game.EditObj.HideDetail = True
        f2 = game.EditObj.HideAS
        game.EditObj.HideAS = True

        tbpm = game.CustomBitmapObj.DrawHex(game.SelectX, game.SelectY, 0, True, True, False, Nothing, 0, 0, 0, 1, False, True, False, Nothing, False)

        ' The rendered hex is scaled into a 192 by 148 box at x = 63, y = 53.
        DrawMod.DrawScaled(g, tbpm, tpx + 30, 53, 192, 148, True)

        ' Every saved flag is written back here, after `DrawHex` has finished, so the main map
        ' keeps the user's settings.
        game.EditObj.HideUnit = i2
        game.EditObj.HexRasterOn = f5
        game.EditObj.OrderType = i3
        game.EditObj.udsUnitOrderMode = i4
        game.EditObj.HideDetail = f1
        game.EditObj.HideAS = f2

        ts = game.Data.LandscapeTypeObj(fz).Name



        ' The x position 33 + 30 + 96 = 159 is the horizontal centre of the 192-wide preview, so
        ' both title lines line up above it.
        DrawMod.DrawTextColouredMarcCenter(g, ts, game.MarcFont8b, tpx + 30 + 96, 14, Drawing.Color.White, False)
        If fx > -1 Then
            ts = game.Data.LocTypeObj(fy).Name
        Else
            ts = "Hex"
        End If
        ' This produces titles such as "Hex (12,7)", or the location type name followed by the
        ' same coordinates.
        ts = ts & " (" & game.SelectX.ToString & "," & game.SelectY.ToString & ")"
        DrawMod.DrawTextColouredMarcCenter(g, ts, game.MarcFont13, tpx + 30 + 96, 34, Drawing.Color.White, False)


        ' Everything for either tab is placed starting at x = 450, to the right of the preview
        ' frame.
        tpx = 450


        ''''' draw the rulevar 485 tab

        If currentView4 = 1 Then
            DrawMod.DrawTextColouredMarc(g, "FIRE LOG ENTRIES", game.MarcFont8b, tpx + 7, 11, Drawing.Color.White, False)
            ' The fire list is as wide as the screen minus 520 pixels.
            tx = game.ScreenWidth - 520
            ' Rule var 485 holds a string list ID, which `GetStringListByID` turns into an index
            ' into `StringListObj`; a negative result means no list is configured, and a single
            ' placeholder row is shown instead.
            ty = CInt(Val(game.Data.RuleVar(485)))
            ty = game.HandyFunctionsObj.GetStringListByID(ty)

            rlist6obj = New ListClass

            If ty < 0 Then 'if the applicable rulevar hasnt been set
                rlist6obj.add("Placeholder", -1, "", "", "", "", -1)
            Else
                ' The row columns are read as follows: 0 is the turn, 1 and 2 are the hex X and Y,
                ' 3 is the kind (1 = source, 2 = target), 4 is the firing regime, 5 is the other
                ' regime, 7 is the round, 8 is the logging turn and 9 is the text. A row is used
                ' only when X, Y and column 0 match the selected hex and the current turn.
                For i1 = 0 To game.Data.StringListObj(ty).Length
                    tz = CInt(Val(game.Data.StringListObj(ty).Data(i1, 1)))
                    If tz = game.SelectX Then
                        tw = CInt(Val(game.Data.StringListObj(ty).Data(i1, 2)))
                        If tw = game.SelectY Then
                            tu = CInt(Val(game.Data.StringListObj(ty).Data(i1, 0)))
                            If tu = game.Data.Turn Then
                                i2 = CInt(Val(game.Data.StringListObj(ty).Data(i1, 3)))
                                Dim i3b As Integer
                                Dim i4b As Integer
                                Dim i5b As Integer
                                i3b = CInt(Val(game.Data.StringListObj(ty).Data(i1, 4)))
                                i4b = CInt(Val(game.Data.StringListObj(ty).Data(i1, 5)))
                                i5b = CInt(Val(game.Data.StringListObj(ty).Data(i1, 7)))
                                Dim i6b As Integer
                                i6b = CInt(Val(game.Data.StringListObj(ty).Data(i1, 8)))
                                tip = game.Data.StringListObj(ty).Data(i1, 9)

                                Dim t1 As String
                                Dim t2 As String

                                t1 = game.Data.RegimeObj(i3b).Name
                                t2 = game.Data.RegimeObj(i4b).Name
                                Dim b1 As Boolean
                                Dim ts1 As String
                                b1 = False
                                ' An entry counts as this turn only when both its round and its
                                ' logging turn equal the current ones.
                                If i5b = game.Data.Round And i6b = game.Data.Turn Then
                                    b1 = True
                                End If
                                ts1 = ""
                                ' The entry is labelled "OUR" when the firing regime in column 4
                                ' is the regime whose turn it is.
                                If i3b = game.Data.Turn Then
                                    ts1 = "OUR"
                                Else
                                    ts1 = "ENEMY"
                                End If

                                Dim firedone As Boolean
                                firedone = False
                                ' When the firing regime equals the regime that logged the entry,
                                ' the fire is reported as ranged; otherwise it is reported as
                                ' intercept.
                                If i2 = 1 Then
                                    If i3b = i6b Then
                                        ts = "Hex is Source of " & ts1 & " Ranged Fire: " & tip
                                    Else
                                        ts = "Hex is Source of " & ts1 & " Intercept Fire: " & tip
                                    End If

                                ElseIf i2 = 2 Then
                                    If i3b = i6b Then
                                        ts = "Hex is Target of " & ts1 & " Ranged Fire: " & tip
                                    Else
                                        ts = "Hex is Target of " & ts1 & " Intercept Fire: " & tip
                                    End If
                                End If
                                If b1 = True Then
                                    ts = "This turn: " & ts
                                Else
                                    ts = "Previous turn: " & ts
                                End If

                                ' Our own fire from this turn is left out of the list, so only
                                ' enemy fire and older entries appear.
                                If b1 = True And ts1 = "OUR" Then
                                    firedone = True
                                End If

                                If firedone = False Then
                                    rlist6obj.add(ts, -1, "", "", "", "", -1)
                                End If




                            End If
                        End If
                    End If
                Next

            End If
            ' Unlike the terrain columns, this list is registered as a subpart at (450, 29) with a
            ' height of 180, and `rlist6id` keeps its id.
            rlist6id = AddSubPart(New ListSubPartClass(rlist6obj, 8, tx, -1, game, False, "", False, False, 0, True, 350, False, OwnBitmap, tpx, 29, True, game.MarcFont4, 20), tpx, 29, tx, 180, 0)
        End If



        ''' draw the main lt terrain ratios tab

        If currentView4 = 0 Then
            ' Six columns share the width to the right of x = 450. For example, `ScreenWidth` 1280
            ' gives 830 / 6, which is about 138, minus 10 = 128. That is below 160, so the gap
            ' stays at 5. `ScreenWidth` 1920 gives 245 − 10 = 235, which takes the 200 branch: a
            ' gap of 30 and a width of 210.
            tx = (game.ScreenWidth - 450) / 6
            ty = 5
            tx -= 10
            If tx >= 200 Then
                ty = 30
                tx -= 25
            ElseIf tx >= 180 Then
                ty = 20
                tx -= 15
            ElseIf tx >= 160 Then
                ty = 10
                tx -= 5
            End If

            tz = 60
            ' `tz` starts at 60 and grows by a third of any width above 230. For example, `tx` =
            ' 317 gives 60 + 87 / 3 = 89.
            If tx > 230 Then tz += (tx - 230) / 3

            Dim slist1 As ListClass
            Dim tlist As ListSubPartClass

            slist1 = New ListClass
            DrawMod.DrawTextColouredMarc(g, "LT MOVE", game.MarcFont8b, tpx + 7, 11, Drawing.Color.White, False)

            tip = "..."


            slist1.add("Placeholder", -1, tip, "", "", "", -1)
            ' Each column is painted once to a bitmap and drawn directly rather than registered
            ' with `AddSubPart`, so its list object is disposed straight after drawing.
            tlist = New ListSubPartClass(slist1, 10, tx, -1, game, False, "", False, False, 0, True, tz, False, OwnBitmap, tpx, 29, True, Nothing, 16)
            tbpm = tlist.Paint()
            DrawMod.DrawSimple(g, tbpm, tpx, 29)

            ' The next column begins one column width plus the gap further right.
            tpx += tx + ty
            tlist.Dispose()


            slist1 = New ListClass
            DrawMod.DrawTextColouredMarc(g, "LT COMBAT", game.MarcFont8b, tpx + 7, 11, Drawing.Color.White, False)

            tip = "..."
            slist1.add("Placeholder", -1, tip, "", "", "", -1)
            tlist = New ListSubPartClass(slist1, 10, tx, -1, game, False, "", False, False, 0, True, tz, False, OwnBitmap, tpx, 29, True, Nothing, 16)
            tbpm = tlist.Paint()
            DrawMod.DrawSimple(g, tbpm, tpx, 29)

            tpx += tx + ty
            tlist.Dispose()

            slist1 = New ListClass
            DrawMod.DrawTextColouredMarc(g, "LT ENTRECH", game.MarcFont8b, tpx + 7, 11, Drawing.Color.White, False)

            tip = "..."
            slist1.add("Placeholder", -1, tip, "", "", "", -1)
            tlist = New ListSubPartClass(slist1, 10, tx, -1, game, False, "", False, False, 0, True, tz, False, OwnBitmap, tpx, 29, True, Nothing, 16)
            tbpm = tlist.Paint()
            DrawMod.DrawSimple(g, tbpm, tpx, 29)


            tpx += tx + ty
            tlist.Dispose()

            slist1 = New ListClass
            DrawMod.DrawTextColouredMarc(g, "RIVER MOVE", game.MarcFont8b, tpx + 7, 11, Drawing.Color.White, False)

            tip = "..."
            slist1.add("Placeholder", -1, tip, "", "", "", -1)
            tlist = New ListSubPartClass(slist1, 10, tx, -1, game, False, "", False, False, 0, True, tz, False, OwnBitmap, tpx, 29, True, Nothing, 16)
            tbpm = tlist.Paint()
            DrawMod.DrawSimple(g, tbpm, tpx, 29)

            tpx += tx + ty
            tlist.Dispose()


            slist1 = New ListClass
            DrawMod.DrawTextColouredMarc(g, "RIVER COMBAT", game.MarcFont8b, tpx + 7, 11, Drawing.Color.White, False)

            tip = "..."
            slist1.add("Placeholder", -1, tip, "", "", "", -1)
            tlist = New ListSubPartClass(slist1, 10, tx, -1, game, False, "", False, False, 0, True, tz, False, OwnBitmap, tpx, 29, True, Nothing, 16)
            tbpm = tlist.Paint()
            DrawMod.DrawSimple(g, tbpm, tpx, 29)

            tpx += tx + ty
            tlist.Dispose()

            slist1 = New ListClass
            DrawMod.DrawTextColouredMarc(g, "ROAD MOVE", game.MarcFont8b, tpx + 7, 11, Drawing.Color.White, False)

            tip = "..."
            slist1.add("Placeholder", -1, tip, "", "", "", -1)
            tlist = New ListSubPartClass(slist1, 10, tx, -1, game, False, "", False, False, 0, True, tz, False, OwnBitmap, tpx, 29, True, Nothing, 16)
            tbpm = tlist.Paint()
            DrawMod.DrawSimple(g, tbpm, tpx, 29)
            ' ROAD MOVE is the last of the six columns, so `tpx` is not advanced after it.
            tlist.Dispose()
        End If
    End Sub
End Class
