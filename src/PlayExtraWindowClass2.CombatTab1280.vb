' Draws the combat tab for the 1280-wide layout as two stacked panels: a target panel holding the
' units in the target hex that the current turn's side can see, and an attacking panel holding the
' units in the temporary unit list. Both panels lay unit icons in rows of eight, highlight the
' selected unit and register a mouse region for each icon. game.EditObj must already hold the
' selected map, the target coordinates and TempUnitList before this is called.
Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass

#Region "Combat Tab"

    Public Sub CombatTab1280(ByVal g As Graphics)
        Dim i As Integer, tx As Integer, ty As Integer, t2 As Integer, ts As SizeF = Nothing, un As Integer, dx As Integer, ux As Integer, n As Integer, f As Boolean
        Dim x As Integer = 790 : Dim y As Integer = 0

        DrawMod.DrawTextColouredMarc(g, "TARGET", game.MarcFont4, x - 90, 35, Color.White, False)
        DrawMod.DrawTextColouredMarc(g, "HEX", game.MarcFont4, x - 80, 55, Color.White, False)

        DrawMod.DrawTextColouredMarc(g, "ATTACKING", game.MarcFont4, x - 105, 140, Color.White, False)
        DrawMod.DrawTextColouredMarc(g, "UNITS", game.MarcFont4, x - 85, 160, Color.White, False)


        ' tx and ty must both be non-negative before icons are drawn in the target panel.
        tx = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).LandscapeType
        ty = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).SpriteNr
        ' This first pass only counts visible units, so n ends as the count minus one and stays -1
        ' when none are visible.
        n = -1
        For i = 0 To game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).UnitCounter
            ux = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).UnitList(i)
            If game.HandyFunctionsObj.CanWeSeeUnit(ux, game.Data.Turn) > 0 Then n += 1
        Next
        ' Both branches draw the same empty panel frame, but icons are drawn only for a valid hex
        ' with at least one visible unit.
        If tx > -1 And ty > -1 And n > -1 Then
            Dim x1 As Integer = game.Data.LandscapeTypeObj(tx).BasicPicID(ty)

            DrawMod.DrawLeather(g, x + 20, 5, 410, 110)
            DrawMod.DrawBlockGradient2(g, x + 20, 5, 399, 99, game.MarcCol1, game.MarcCol2)
            DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, x + 20, 5, 400, 100, -1, -1)

            ' n is reset so it numbers visible units only; hidden units leave no gap in the icon
            ' row.
            t2 = n : n = -1
            For i = 0 To game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).UnitCounter
                ux = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).UnitList(i)
                If game.HandyFunctionsObj.CanWeSeeUnit(ux, game.Data.Turn) > 0 Then
                    n += 1
                    ' Slots 0 to 7 go on the top row at y 10 and later slots wrap to y 55; for
                    ' example n = 9 gives dx = 790 + 30 + 48 = 868.
                    If n <= 7 Then dx = x + 30 + n * 48 : un = 10 Else dx = x + 30 + (n - 8) * 48 : un = 55
                    f = False : If game.EditObj.UnitSelected = ux Then f = True
                    game.CustomBitmapObj.DrawUnit(ux, f, g, dx, un, True, -1, -1, -1, False, -1)

                    If game.EditObj.UnitSelected = ux Then
                        AddMouse(New Rectangle(dx, un, 37, 37), "TARGET UNIT", "You are currently viewing this unit.", 0, -1)
                    Else
                        ' The mouse code is 10000 plus the unit number, so unit 12 gives 10012,
                        ' while the selected unit's region gets code 0.
                        AddMouse(New Rectangle(dx, un, 37, 37), "TARGET UNIT", "Click for details.", 10000 + ux, -1)
                    End If
                End If
            Next

        Else
            Dim x1 As Integer = -1
            If tx > -1 And ty > -1 Then x1 = game.Data.LandscapeTypeObj(tx).BasicPicID(ty)

            DrawMod.DrawLeather(g, x + 20, 5, 410, 110)
            DrawMod.DrawBlockGradient2(g, x + 20, 5, 399, 99, game.MarcCol1, game.MarcCol2)
            DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, x + 20, 5, 400, 100, -1, -1)
        End If

        x = 790 : y = 0

        Dim dy As Integer = -1
        ' dy ends equal to TempUnitList.counter, so it stays -1 when the list is empty.
        For i = 0 To game.EditObj.TempUnitList.counter
            ux = game.EditObj.TempUnitList.unr(i)
            dy += 1
        Next

        ' The attacking panel sits 105 pixels below the target panel and is drawn even when the
        ' list is empty.
        DrawMod.DrawLeather(g, x + 20, 110, 410, 110)
        DrawMod.DrawBlockGradient2(g, x + 20, 110, 399, 99, game.MarcCol1, game.MarcCol2)
        DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, x + 20, 110, 400, 100, -1, -1)

        If dy > -1 Then
            t2 = dy : dy = -1
            For i = 0 To game.EditObj.TempUnitList.counter
                ux = game.EditObj.TempUnitList.unr(i)
                dy += 1
                ' This uses the same eight-per-row layout, with rows at y 115 and y 160.
                If dy <= 7 Then dx = x + 30 + dy * 48 : un = 115 Else dx = x + 30 + (dy - 8) * 48 : un = 160
                f = False : If game.EditObj.UnitSelected = ux Then f = True
                game.CustomBitmapObj.DrawUnit(ux, f, g, dx, un, True, -1, -1, -1, False, -1)

                If game.EditObj.UnitSelected = ux Then
                    AddMouse(New Rectangle(dx, un, 37, 37), "ATTACKING UNIT", "You are currently viewing this unit.", 0, -1)
                Else
                    AddMouse(New Rectangle(dx, un, 37, 37), "ATTACKING UNIT", "Click for details.", 10000 + ux, -1)
                End If
            Next
        End If

    End Sub

#End Region

End Class
