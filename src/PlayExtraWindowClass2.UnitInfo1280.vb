' Draws the unit information panel for unit unr onto g, and registers its clickable regions and
' tooltips through AddMouse and AddSubPart. A recon level is worked out first, and it decides for
' every later section whether values are shown in full, as noisy estimates or as "?". The panel is
' built in a fixed order: the move-mode, fire-mode and retreat-mode buttons, then the portrait
' with its recon labels, then the name, HQ and warning lines, then a row of stat columns spaced 41
' pixels apart. The stand1, stand1b, stand2 and stand3 fields receive what AddSubPart returns for
' the buttons. The locals rt, nt, sf, strtxt and txt are reused from section to section, so each
' section must be done with a value before a later one overwrites it.
Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass


    ''' <summary>
    ''' unr indexes game.Data.UnitObj, but the mode buttons, HQ power, supply modifiers and the HQ
    ''' jump check read game.EditObj.UnitSelected instead, so those parts describe unr only when it
    ''' is the selected unit.
    ''' </summary>
    Public Sub DrawUnitInfo1280(ByVal g As System.Drawing.Graphics, ByVal unr As Integer)


        Dim txt As String
        Dim leftpct As Single
        Dim playerpct As Single
        Dim corrpct As Single

        Dim btncolor As Color
        Dim btncolor2 As Color
        Dim sprect As Rectangle

        Dim vis As Coordinate
        Dim Vis2 As Coordinate

        ' yOff is added to x positions; it is raised to 15 after the portrait, which moves the
        ' name, HQ and stat blocks right.
        Dim yOff As Integer = 0


        Dim maxw As Integer
        Dim bmp As Bitmap
        Dim strtxt As String

        Dim x As Integer
        Dim w As Integer

        Dim yInc2 As Integer
        ' doShrink is set to 41 before the stat row and used there as the pitch between columns.
        Dim doShrink As Integer

        Dim sf As Integer

        Dim sftot As Integer

        Dim rt As Integer
        Dim brk As Integer
        Dim nt As Integer
        Dim otd As Integer
        Dim otdpow As Integer
        Dim pri As Integer
        Dim sf2 As Integer
        Dim person As Integer
        Dim maxrdn As Integer


        Dim tsl As SimpleList
        Dim tsl2 As SimpleList

        ' .............................................................................
        ' IDENTIFIED / RECON
        ' .............................................................................
        Vis = New Coordinate()
        Vis2 = New Coordinate()
        ' For an own unit, for round 0 or with fog of war off, both levels are forced to 3, so
        ' every section below shows exact values.
        If game.Data.UnitObj(unr).Regime = game.Data.Turn Or game.Data.Round = 0 Or game.Data.FOWOn = False Then
            Vis.x = 3
            Vis2.x = 3
        Else
            ' Vis drives what values are shown, and Vis.y also feeds the noise formula used at
            ' level 2; Vis2 only chooses the "Full/Partial/Minimal/No info" label under the
            ' portrait.
            Vis = Me.game.HandyFunctionsObj.GetReconMinusHide(unr, game.Data.Turn, False)
            Vis2 = Me.game.HandyFunctionsObj.GetReconMinusHide(unr, game.Data.Turn, True)
        End If

        ' The background block is drawn first so that every later drawing lands on top of it.
        DrawBlock(g, 5, 13, 660, 134, 0, 0, 0, 128)

        ' .............................................................................
        ' MOVEMODE
        ' .............................................................................
        txt = ""
        Dim canchg As Integer
        canchg = 1
        ' The move-mode button appears only at recon level 3 or above.
        If Vis.x >= 3 Then
            Dim vis3 As Coordinate = game.HandyFunctionsObj.GetMoveTypeLogo(unr, Vis, True)
            ' vis3.x is passed as the button picture and vis3.y indexes SFObj, so both must be
            ' non-negative before either is used.
            If vis3.x > -1 And vis3.y > -1 Then
                Dim canmovefree As Boolean
                canmovefree = False
                If game.HandyFunctionsObj.CanUnitMoveFreeCheck(unr, True) = True Then
                    If game.HandyFunctionsObj.CanUnitMoveFreeCheck(unr, False) = False Then
                        canmovefree = True
                    End If
                End If
                ' A MoveType of -1 on the subformation falls back to the default MoveType of its
                ' SF type.
                If game.Data.SFObj(vis3.y).MoveType > -1 Then
                    strtxt = game.Data.TempString(game.Data.SFObj(vis3.y).MoveType)
                Else
                    strtxt = game.Data.TempString(game.Data.SFTypeObj(game.Data.SFObj(vis3.y).Type).MoveType)
                End If
                canchg = 1
                Dim btntxt2 As Boolean = False
                Dim head1 As String = ""
                Dim head2 As String = ""
                ' Transport is checked before the mode, so an attached unit never gets a clickable
                ' button, whatever its moveMode.
                If game.Data.UnitObj(game.EditObj.UnitSelected).attachedTo > -1 Then
                    btncolor = Color.DarkRed
                    btncolor2 = Color.Red
                    txt = "Unit is currently being TRANSPORTED." & vbNewLine & "This unit normally moves as '" & strtxt & "'."
                    If game.Data.UnitObj(game.EditObj.UnitSelected).moveMode = 0 Then
                        txt = txt & vbNewLine & "When de-attached it will move in COMBAT MODE."
                    ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).moveMode = 1 Then
                        txt = txt & vbNewLine & "When de-attached it will move in MARCH MODE."
                    End If
                    txt = txt & vbNewLine & "You cannot change the move mode of attached (transported) Units."
                    canchg = 0
                    btntxt2 = True
                    head1 = "In"
                    head2 = "trans"
                ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).moveMode = 0 Then
                    btncolor = Color.Black
                    btncolor2 = Color.FromArgb(255, 40, 40, 40)
                    txt = "Unit is currently in COMBAT MODE." & vbNewLine & "This unit normally moves as '" & strtxt & "'."
                    ' Switching from combat to march needs a lowest AP of at least 25, which
                    ' matches the cost named in the tooltip.
                    If game.HandyFunctionsObj.GetLowestAp(game.EditObj.UnitSelected, False) < 25 Then
                        txt = txt & vbNewLine & "Unit does not have the required 25 AP to switch to MARCH Mode."
                        canchg = 0
                    ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).attachedTo > -1 Then
                        txt = txt & vbNewLine & "You cannot change the move mode of attached (transported) Units."
                        canchg = 0
                    Else
                        txt = txt & vbNewLine & "Click to switch to MARCH Mode. Costs 25 AP."
                    End If
                ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).moveMode = 1 Then
                    btncolor = Color.LightGray
                    btncolor2 = Color.FromArgb(255, 160, 160, 160)
                    txt = "Unit is currently in MARCH MODE." & vbNewLine & "This unit normally moves as '" & strtxt & "'."
                    If game.Data.UnitObj(game.EditObj.UnitSelected).attachedTo > -1 Then
                        txt = txt & vbNewLine & "You cannot change the move mode of attached (transported) Units."
                        canchg = 0
                    Else
                        txt = txt & vbNewLine & "Click to switch to COMBAT Mode. This switch is free of cost."
                    End If
                End If
                ' An autoMoveX of -1 means there is no destination, so the line is only added when
                ' it is set.
                If game.Data.UnitObj(game.EditObj.UnitSelected).autoMoveX > -1 Then
                    txt = txt & vbNewLine & "Auto-move destination: " & game.Data.UnitObj(game.EditObj.UnitSelected).autoMoveX.ToString & "," & game.Data.UnitObj(game.EditObj.UnitSelected).autoMoveY.ToString & "."
                End If
                ' This button sits at x 472 and y 29, left of the fire button at 525 and the
                ' retreat button at 573.
                Dim btnrect As New Rectangle(0 + 392 + 80, 11 + 18, 40, 40)

                ' A transported unit gets only a painted "In trans" circle with a tooltip, and no
                ' button part.
                If btntxt2 Then
                    DrawFilledCircle(g, btnrect.X, btnrect.Y, 40, 40, 70, 70, 70, 255)
                    DrawTextColouredConsoleCenter(g, head1, game.BradatroFont13, btnrect.X + 20, btnrect.Y + 5, Color.LightGray)
                    DrawTextColouredConsoleCenter(g, head2, game.BradatroFont13, btnrect.X + 20, btnrect.Y + CInt(25 - 5), Color.LightGray)
                    AddMouse(btnrect, "", txt, -1, -1)
                ElseIf canchg = 0 Then
                    stand1b = AddSubPart(New CircleButtonPartClass(vis3.x, New Rectangle(0, 0, 35, 17), btnrect, btncolor, btncolor2, txt, OwnBitmap, btnrect.X, btnrect.Y, game.Data.SFObj(vis3.y).Type, game.Data.SFObj(vis3.y).People), btnrect.X, btnrect.Y, btnrect.Width, btnrect.Height, canchg)
                Else
                    stand1 = AddSubPart(New CircleButtonPartClass(vis3.x, New Rectangle(0, 0, 35, 17), btnrect, btncolor, btncolor2, txt, OwnBitmap, btnrect.X, btnrect.Y, game.Data.SFObj(vis3.y).Type, game.Data.SFObj(vis3.y).People), btnrect.X, btnrect.Y, btnrect.Width, btnrect.Height, canchg)
                End If
            ElseIf vis3.x > -1 Then
                'hidden
            End If
        End If

        ' .............................................................................
        ' FIRE ACTION
        ' .............................................................................
        If Vis.x >= 3 Then
            ' The fire-mode button needs rule variable 428 above 0 and a direct or artillery range
            ' above 0; otherwise a black "No ranged" circle is painted in the same place.
            If game.Data.RuleVar(428) > 0 And (game.HandyFunctionsObj.GetMaxDirectRange(game.EditObj.UnitSelected, 0) > 0 Or game.HandyFunctionsObj.GetMaxArtRange(game.EditObj.UnitSelected, 0) > 0) Then
                canchg = 1
                btncolor = Color.Black
                btncolor2 = Color.FromArgb(255, 40, 40, 40)
                ' Thresholds are checked from the top down, and each mode selects a source
                ' rectangle 46 pixels lower than the one before. For example, SOInterceptFire 50
                ' fails the 100 and 66 tests and matches 33, so it gives REGULAR with row y 47.
                If game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire >= 100 Then
                    sprect = New Rectangle(0 + 1, 0 + 0 + 139, 34, 36)
                    txt = "Intercept Fire Mode is NEVER."
                ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire >= 66 Then
                    sprect = New Rectangle(0 + 1, 0 + 0 + 93, 34, 36)
                    txt = "Intercept Fire Mode is CONSERVATIVE."
                ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire >= 33 Then
                    sprect = New Rectangle(0 + 1, 0 + 0 + 47, 34, 36)
                    txt = "Intercept Fire Mode is REGULAR."
                ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire >= 0 Then
                    sprect = New Rectangle(0 + 1, 0 + 0 + 1, 34, 36)
                    txt = "Intercept Fire Mode is TRIGGER HAPPY."
                End If
                Dim btnrect As New Rectangle(0 + 485 + 40, 11 + 18, 40, 40)
                stand2 = AddSubPart(New CircleButtonPartClass(game.DC4_FIREMODE, sprect, btnrect, btncolor, btncolor2, txt, OwnBitmap, btnrect.X, btnrect.Y, -1, -1), btnrect.X, btnrect.Y, btnrect.Width, btnrect.Height, canchg)
            Else
                DrawFilledCircle(g, 0 + 485 + 40, 11 + 18, 40, 40, 0, 0, 0, 255)
                DrawTextColouredConsoleCenter(g, "No", game.BradatroFont13, 0 + 470 + 35 + 40, 8 + 18 + 10, Color.LightGray)
                DrawTextColouredConsoleCenter(g, "ranged", game.BradatroFont13, 0 + 470 + 35 + 40, 8 + 18 + 25, Color.LightGray)
            End If
        End If

        ' .............................................................................
        ' RETREAT ACTION
        ' .............................................................................
        If Vis.x >= 3 Then
            canchg = 1
            btncolor = Color.Black
            btncolor2 = Color.FromArgb(255, 40, 40, 40)
            ' 100 minus SODefendPercent is the loss percentage after which retreat is allowed.
            ' SODefendPercent 25 gives 75, STUBBORN; 80 gives 20, FLEXIBLE. Only exactly 100, 75
            ' and 50, or anything at or below 25, select a mode.
            If 100 - game.Data.UnitObj(game.EditObj.UnitSelected).SODefendPercent = 100 Then
                sprect = New Rectangle(0 + 1, 0 + 0 + 1, 34, 36)
                txt = "Retreat Mode is FIGHT TILL LAST MAN."
            ElseIf 100 - game.Data.UnitObj(game.EditObj.UnitSelected).SODefendPercent = 75 Then
                sprect = New Rectangle(0 + 1, 0 + 0 + 47, 34, 36)
                txt = "Retreat Mode is STUBBORN. Authorized after 75% losses."
            ElseIf 100 - game.Data.UnitObj(game.EditObj.UnitSelected).SODefendPercent = 50 Then
                sprect = New Rectangle(0 + 1, 0 + 0 + 93, 34, 36)
                txt = "Retreat Mode is REGULAR. Authorized after 50% losses."
            ElseIf 100 - game.Data.UnitObj(game.EditObj.UnitSelected).SODefendPercent <= 25 Then
                sprect = New Rectangle(0 + 1, 0 + 0 + 139, 34, 36)
                txt = "Retreat Mode is FLEXIBLE. Authorized after 25% losses."
            End If
            Dim btnrect As New Rectangle(0 + 573, 11 + 18, 40, 40)
            ' The retreat button is always added with canchg 1, so it is clickable at any recon
            ' level of 3 or above.
            stand3 = AddSubPart(New CircleButtonPartClass(game.DC4_DEFMODE, sprect, btnrect, btncolor, btncolor2, txt, OwnBitmap, btnrect.X, btnrect.Y, -1, -1), btnrect.X, btnrect.Y, btnrect.Width, btnrect.Height, canchg)
        End If

        ' ...............................................................
        ' UNIT
        game.CustomBitmapObj.DrawUnitBig(unr, True, g, 0 + 26, 22 + 18, True, -1, -1, -1, False)

        ' All three branches register the same 76×76 portrait area; only an HQ that belongs to the
        ' current regime, or any HQ before round 1, gets the click action.
        If game.Data.UnitObj(unr).IsHQ = True Then
            If game.Data.UnitObj(unr).IsHQ And (game.Data.UnitObj(unr).Regime = game.Data.Turn Or game.Data.Round < 1) Then
                AddMouse(New Rectangle(0 + 26, 22 + 18, 76, 76), "HQ COLOR", "Click to change color of HQ", 5, -1)
            Else
                AddMouse(New Rectangle(0 + 26, 22 + 18, 76, 76), "HQ COLOR", "You can only change the color of your own HQ units.", -1, -1)
            End If
        Else
            AddMouse(New Rectangle(0 + 26, 22 + 18, 76, 76), "", "You can only change the color of HQs.", -1, -1)
        End If


        ' These labels are shown only for units of other regimes, and they use Vis2 rather than
        ' Vis; the levels run 3, 2, 1, then anything lower.
        If Vis2.x >= 3 And Not game.Data.UnitObj(unr).Regime = game.Data.Turn Then
            DrawTextColouredConsoleCenter(g, "Full info", game.BradatroFont13, 0 + 26 + 38, 18 + 18 + 76 + 5, Color.LightGray)
        ElseIf Vis2.x >= 2 And Not game.Data.UnitObj(unr).Regime = game.Data.Turn Then
            DrawTextColouredConsoleCenter(g, "Partial info", game.BradatroFont13, 0 + 26 + 38, 18 + 18 + 76 + 5, Color.LightGray)
        ElseIf Vis2.x >= 1 And Not game.Data.UnitObj(unr).Regime = game.Data.Turn Then
            DrawTextColouredConsoleCenter(g, "Minimal info", game.BradatroFont13, 0 + 26 + 38, 18 + 18 + 76 + 5, Color.LightGray)
        ElseIf Not game.Data.UnitObj(unr).Regime = game.Data.Turn Then
            DrawTextColouredConsoleCenter(g, "No info", game.BradatroFont13, 0 + 26 + 38, 18 + 18 + 76 + 5, Color.LightGray)
        End If
        ' Identified takes precedence over Spotted, so only one of the two lines is drawn.
        If Not game.Data.UnitObj(unr).Regime = game.Data.Turn Then
            If game.Data.UnitObj(unr).Identified = True Then
                DrawTextColouredConsoleCenter(g, "+ Identified", game.BradatroFont13, 0 + 26 + 38, 18 + 31 + 76 + 5, Color.LightGray)
            ElseIf game.Data.UnitObj(unr).Spotted = True Then
                DrawTextColouredConsoleCenter(g, "+ Spotted", game.BradatroFont13, 0 + 26 + 38, 18 + 31 + 76 + 5, Color.LightGray)
            End If
        End If

        ' From here on, x positions include the 15-pixel yOff.
        yOff += 15

        ' .............................................................................
        ' MISC 1
        ' .............................................................................
        strtxt = game.Data.UnitObj(unr).Name
        ' Below recon level 2 even the name is hidden.
        If Vis.x < 2 Then
            strtxt = "?"
        End If
        Dim size As SizeF = g.MeasureString(strtxt, game.BradatroFont6)
        Dim doShrink2 As Integer
        doShrink2 = 0
        ' The name loses one character at a time until it measures 330 pixels or less, and "..."
        ' is then added; a name measuring 340 pixels ends one or more characters shorter, with the
        ' ellipsis.
        Do While size.Width > 330
            doShrink2 = 1
            strtxt = Strings.Left(strtxt, Len(strtxt) - 1)
            size = g.MeasureString(strtxt, game.BradatroFont6)
        Loop
        If doShrink2 = 1 Then
            strtxt = strtxt & "..."
        End If
        DrawTextColouredBradatro(g, strtxt, game.BradatroFont6, yOff + 0 + 110, 14 + 18 + 0, Color.White, False)

        ' maxw tracks the wider of the name and HQ lines, and the warning triangle is placed just
        ' right of it.
        maxw = 0
        If size.Width > maxw Then maxw = CInt(size.Width)

        ' Renaming is offered only for own units that have a Historical entry, through click
        ' action 40.
        If game.Data.Turn = game.Data.UnitObj(unr).Regime Then
            If game.Data.UnitObj(unr).Historical > -1 Then
                AddMouse(New Rectangle(yOff + 0 + 110, 14 + 18 + 0, size.Width, 15), "", "Click to change name of unit", 40, -1)
            End If
        End If
        ' An HQ with a negative X is reported as offmap; below recon level 2 both branches
        ' collapse to "HQ: ?".
        If game.Data.UnitObj(unr).HQ > -1 Then
            If game.Data.UnitObj(game.Data.UnitObj(unr).HQ).X < 0 Then
                strtxt = "HQ offmap: " & game.Data.UnitObj(game.Data.UnitObj(unr).HQ).Name
            Else
                strtxt = "HQ: " & game.Data.UnitObj(game.Data.UnitObj(unr).HQ).Name
            End If
            If Vis.x < 2 Then
                strtxt = "HQ: ?"
            End If
        Else
            strtxt = "(has no HQ)"
            If Vis.x < 2 Then
                strtxt = "HQ: ?"
            End If
        End If
        DrawTextColouredBradatro(g, strtxt, game.BradatroFont8, yOff + 0 + 110, 14 + 18 + 21, Color.LightGray, False)
        size = g.MeasureString(strtxt, game.BradatroFont8)
        If size.Width > maxw Then maxw = CInt(size.Width)

        ' The HQ click region needs an HQ and a regime that is allied or self for the selected
        ' unit, or round 0; an offmap HQ gets an info-only tooltip, while an onmap HQ gets click
        ' action 1.
        If game.Data.UnitObj(unr).HQ > -1 And (game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(game.EditObj.UnitSelected).Regime, game.Data.Turn, False) Or game.Data.Round = 0) Then
            If game.Data.UnitObj(game.Data.UnitObj(unr).HQ).X < 0 Then
                AddMouse(New Rectangle(yOff + 0 + 110, 14 + 18 + 21, size.Width, 15), "HQ is offmap", "It will probably arrive soon.", -1, -1)
            Else
                AddMouse(New Rectangle(yOff + 0 + 110, 14 + 18 + 21, size.Width, 15), "HQ", "Click to jump to its map location.", 1, -1)
            End If
        End If

        ' Warnings
        If IsNothing(game.Data.UnitObj(unr).txtLog) Then game.Data.UnitObj(unr).txtLog = ""
        ' Logs of one character or less are treated as empty and no triangle is drawn.
        If game.Data.UnitObj(unr).txtLog.Length > 1 Then
            strtxt = ""
            Dim phase(0) As String
            phase(0) = "#£#"
            ' Entries in the log are separated by "#£#" and shown with a blank line between them.
            ' The Length > 1 test keeps blank lines from going in front of the first entry, so
            ' "A#£#B" becomes "A", a blank line, then "B".
            If InStr(game.Data.UnitObj(unr).txtLog, "#£#") > 0 Then
                Dim s2Info() As String = game.Data.UnitObj(unr).txtLog.Split(phase, StringSplitOptions.None)
                Dim i As Integer
                For i = 0 To s2Info.GetUpperBound(0)
                    If strtxt.Length > 1 Then
                        strtxt &= vbNewLine & vbNewLine
                    End If
                    strtxt &= s2Info(i)
                Next
            Else
                strtxt = game.Data.UnitObj(unr).txtLog
            End If
            ' The triangle's x is 113 + maxw past yOff, so it moves with the width of the name or
            ' HQ text above.
            bmp = BitmapStore.GetBitmap(game.WARNINGTRIANGLE, 1)
            DrawSimple(g, bmp, yOff + 0 + 113 + maxw, 16 + 18 + 0)
            AddMouse(New Rectangle(yOff + 0 + 113 + maxw, 16 + 18 + 0, 36, 36), "UNIT WARNINGS", strtxt, -1, -1)
        End If

        ' The text centre of stat column k is yOff + 72 + 36 + 41k + 18; with yOff 15 that is 141
        ' + 41k, so column 3 is centred at 264.
        doShrink = 41

        ' .............................................................................
        ' MISC 2
        ' .............................................................................
        x = yOff + 72 + 36 - 35 + 4
        w = 108

        ' The variant with AP reserve shows the lowest AP plus a smaller "+reserve" line under it,
        ' and needs Product 6 or above, a positive reserve and recon level 3.
        If game.Data.Product >= 6 And game.Data.UnitObj(unr).apReserve > 0 And Vis.x >= 3 Then
            strtxt = Trim(Str(Me.game.HandyFunctionsObj.GetLowestAp(unr, False)))
            size = g.MeasureString(strtxt, game.BradatroFont8b)
            ' doShrink * 0 makes this column 0; subtracting half the measured width centres the
            ' number on the column.
            w = CInt(yOff + 72 + 36 + doShrink * 0 + 18 - size.Width / 2)
            DrawTextColouredBradatro(g, strtxt, game.BradatroFont8b, w, 88 + 18 + 0, Color.White, False)

            strtxt = "+" & Trim(Str(game.Data.UnitObj(unr).apReserve))
            size = g.MeasureString(strtxt, game.BradatroFont13)
            w = CInt(yOff + 72 + 36 + doShrink * 0 + 18 - size.Width / 2)
            DrawTextColouredBradatro(g, strtxt, game.BradatroFont13, w, 104 + 18 + 0, Color.LightGray, False)

            x += 35
            bmp = BitmapStore.GetBitmap(game.ICONAP1, 0)
            DrawSimple(g, bmp, x + 0, 64 + 18 + 0)
            AddMouse(New Rectangle(x + 0 - 4, 60 + 18 + 0, 35, 50), "ACTION POINTS", "You have " & game.Data.UnitObj(unr).apReserve.ToString & " AP Reserve points that can help with lowering AP costs for the first Hex moved.", 0, -1)
        Else
            strtxt = Trim(Str(Me.game.HandyFunctionsObj.GetLowestAp(unr, False)))
            ' AP is hidden at recon level 2 and below.
            If Vis.x = 2 Then strtxt = "?"
            If Vis.x < 2 Then strtxt = "?"
            size = g.MeasureString(strtxt, game.BradatroFont8b)
            w = CInt(yOff + 72 + 36 + doShrink * 0 + 18 - size.Width / 2)
            DrawTextColouredBradatro(g, strtxt, game.BradatroFont8b, w, 88 + 18 + 0, Color.White, False)

            x += 35
            bmp = BitmapStore.GetBitmap(game.ICONAP1, 0)
            DrawSimple(g, bmp, x + 0, 64 + 18 + 0)
            AddMouse(New Rectangle(x + 0 - 4, 60 + 18 + 0, 35, 50), "ACTION POINTS", "Neccessary for movement and combat.", 0, -1)
        End If

        ' Str puts a leading space in front of non-negative numbers; the Trim calls elsewhere
        ' strip it, and these columns centre the text on its measured width, space included.
        sf = Me.game.HandyFunctionsObj.Gethqpow(game.EditObj.UnitSelected, False)
        strtxt = Str(sf)
        ' HQ power is hidden at level 2 as well as below it, unlike the noisy readiness-type
        ' columns.
        If Vis.x <= 2 Then strtxt = "?"
        size = g.MeasureString(strtxt, game.BradatroFont8b)
        w = CInt(yOff + 72 + 36 + doShrink * 1 + 18 - size.Width / 2)
        DrawTextColouredBradatro(g, strtxt, game.BradatroFont8b, w, 88 + 18 + 0, Color.White, False)
        x += doShrink
        bmp = BitmapStore.GetBitmap(game.ICONHQPOW, 0)
        DrawSimple(g, bmp, x + 0, 64 + 18 + 0)
        AddMouse(New Rectangle(x + 0 - 4, 60 + 18 + 0, 35, 50), "HQ POWER", "The % of control power the HQ has over the Unit. Lower than 100% reduces HQ bonuses.", 0, -1)

        strtxt = Trim(Str(game.Data.UnitObj(unr).SupplyConsume))
        If Vis.x = 2 Then strtxt = "?"
        If Vis.x < 2 Then strtxt = "?"
        size = g.MeasureString(strtxt, game.BradatroFont8b)
        w = CInt(yOff + 72 + 36 + doShrink * 2 + 18 - size.Width / 2)
        DrawTextColouredBradatro(g, strtxt, game.BradatroFont8b, w, 88 + 18 + 0, Color.White, False)
        x += doShrink
        bmp = BitmapStore.GetBitmap(game.ICONSU1, 0)
        DrawSimple(g, bmp, x + 0, 64 + 18 + 0)
        AddMouse(New Rectangle(x + 0 - 4, 60 + 18 + 0, 35, 50), "SUPPLY CONSUMPTION", "Percentage of supply consumed for optimal functioning.", 0, -1)

        sf = Me.game.HandyFunctionsObj.GetAverageOffensiveMod_SupplyOnly(game.EditObj.UnitSelected, True, True)
        strtxt = Str(sf)
        If Vis.x <= 2 Then strtxt = "?"
        size = g.MeasureString(strtxt, game.BradatroFont8b)
        w = CInt(yOff + 72 + 36 + doShrink * 3 + 18 - size.Width / 2)
        ' A non-negative supply modifier is drawn as "OK", nudged 3 pixels left and 1 down. A
        ' negative one, such as -20, is printed in OrangeRed, and a hidden "?" also goes through
        ' this else branch.
        If sf >= 0 And Not strtxt = "?" Then
            DrawTextColouredBradatro(g, "OK", game.BradatroFont8b, w - 3, 88 + 1 + 18 + 0, Color.White, False)
        Else
            DrawTextColouredBradatro(g, strtxt, game.BradatroFont8b, w, 88 + 18 + 0, Color.OrangeRed, False)
        End If
        x += doShrink
        bmp = BitmapStore.GetBitmap(game.ICONSUPATT, 0)
        DrawSimple(g, bmp, x + 0, 64 + 18 + 0)
        AddMouse(New Rectangle(x + 0 - 4, 60 + 18 + 0, 35, 50), "SUPPLY ATTACK MODIFIER", "The percentage of effectiveness of the Unit in offensive operations. If below 0 the unit is low on supplies/fuel.", 0, -1)

        sf = Me.game.HandyFunctionsObj.GetAverageDefensiveMod_SupplyOnly(game.EditObj.UnitSelected)
        strtxt = Str(sf)
        If Vis.x <= 2 Then strtxt = "?"
        size = g.MeasureString(strtxt, game.BradatroFont8b)
        w = CInt(yOff + 72 + 36 + doShrink * 4 + 18 - size.Width / 2)
        ' This follows the same rule as the attack modifier, except that negatives are drawn in
        ' LightSteelBlue.
        If sf >= 0 And Not strtxt = "?" Then
            DrawTextColouredBradatro(g, "OK", game.BradatroFont8b, w - 3, 88 + 1 + 18 + 0, Color.White, False)
        Else
            DrawTextColouredBradatro(g, strtxt, game.BradatroFont8b, w, 88 + 18 + 0, Color.LightSteelBlue, False)
        End If
        x += doShrink
        bmp = BitmapStore.GetBitmap(game.ICONSUPDEF, 0)
        DrawSimple(g, bmp, x + 0, 64 + 18 + 0)
        AddMouse(New Rectangle(x + 0 - 4, 60 + 18 + 0, 35, 50), "SUPPLY DEFENSIVE MODIFIER", "The percentage of effectiveness of the Unit in defensive operations.  If below 0 the unit is low on supplies/fuel.", 0, -1)

        ' Integrity is current power points over start power, capped at 100: pri 150 and nt 200
        ' give 75. A battlegroup has pri forced to 0, and a start power of 0 shows 100.
        brk = Me.game.HandyFunctionsObj.GetBreakPercent(unr)
        pri = Me.game.HandyFunctionsObj.GetPowerPtsAbsolute(unr, False, True)
        If Me.game.HandyFunctionsObj.CheckIsBattlegroup(unr) Then pri = 0
        otd = CInt(game.Data.RuleVar(307))
        nt = Me.game.HandyFunctionsObj.GetStartPower(unr)
        rt = nt * (brk / 100)
        If nt = 0 Then
            ' The integer 100 is converted to the string "100" by implicit conversion.
            strtxt = 100
        Else
            strtxt = Math.Min(100, CInt(pri / nt * 100))
        End If
        yInc2 = 0
        ' A battlegroup shows "BG" one pixel lower in place of a percentage.
        If Me.game.HandyFunctionsObj.CheckIsBattlegroup(unr) Then
            strtxt = "BG"
            yInc2 = 1
        End If
        ' At recon level 2 and below strtxt becomes "?", so the later "BG" test fails and the
        ' plain integrity tooltip is used.
        If Vis.x = 2 Then strtxt = "?"
        If Vis.x < 2 Then strtxt = "?"
        size = g.MeasureString(strtxt, game.BradatroFont8b)
        w = CInt(yOff + 72 + 36 + doShrink * 5 + 18 - size.Width / 2)
        DrawTextColouredBradatro(g, strtxt, game.BradatroFont8b, w, 88 + yInc2 + 18 + 0, Color.White, False)
        x += doShrink
        bmp = BitmapStore.GetBitmap(game.ICONIN1, 0)
        DrawSimple(g, bmp, x + 0, 64 + 18 + 0)
        txt = ""
        ' The TOE table is built only for own units with a Historical entry; for all other units
        ' txt stays empty.
        If game.Data.UnitObj(unr).Regime = game.Data.Turn And game.Data.UnitObj(unr).Historical > -1 Then
            ' rt now takes the historical sub-part; a value of -1 leaves both lists empty, which
            ' leads to the "irregular" note for non-battlegroups.
            rt = game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).SubParts(game.Data.UnitObj(unr).HistoricalSubPart)
            tsl = New SimpleList
            If rt > -1 Then
                ' GetPreDef gives a unit whose subformations define the ideal strength; SFCount is
                ' used as an inclusive upper index.
                nt = Me.game.HandyFunctionsObj.GetPreDef(rt)

                For sftot = 0 To game.Data.UnitObj(nt).SFCount
                    otdpow = game.Data.UnitObj(nt).SFList(sftot)
                    sf2 = game.Data.SFObj(otdpow).Type
                    person = game.Data.SFObj(otdpow).People
                    If game.Data.SFTypeObj(sf2).ReinforcementType > -1 Then
                        ' Quantities are summed per reinforcement type and people, with people
                        ' held as Data1; subformations whose type has ReinforcementType -1 are
                        ' left out.
                        tsl.AddWeight(game.Data.SFTypeObj(sf2).ReinforcementType, game.Data.SFObj(otdpow).Qty, person, 0, 0, 0, 0, True, True, False)
                    End If
                Next
            End If
            ' tsl2 collects the same totals for the unit as it is now, so that each ideal row can
            ' be matched to a current count.
            tsl2 = New SimpleList
            If rt > -1 Then
                nt = unr
                For sftot = 0 To game.Data.UnitObj(nt).SFCount
                    otdpow = game.Data.UnitObj(nt).SFList(sftot)
                    sf2 = game.Data.SFObj(otdpow).Type
                    person = game.Data.SFObj(otdpow).People
                    If game.Data.SFTypeObj(sf2).ReinforcementType > -1 Then
                        tsl2.AddWeight(game.Data.SFTypeObj(sf2).ReinforcementType, game.Data.SFObj(otdpow).Qty, person, 0, 0, 0, 0, True, True, False)
                    End If
                Next
            End If
            If tsl.Counter > -1 Then
                txt = txt & vbNewLine
                txt = txt & vbNewLine
                txt = txt & "Table of equipment and organization (TOE)" & vbNewLine
                tsl.ReverseSort()


                txt = txt & "CUR" & vbTab & "IDEAL" & vbTab & "REINFORCEMENT TYPE" & vbNewLine
                For sftot = 0 To tsl.Counter
                    ' Rows with a negative id are left out of the table.
                    If tsl.Id(sftot) > -1 Then
                        ' Both counts are scaled by the type's ReinfRatio; an ideal weight of 4
                        ' with ratio 3 shows 12. The current count is looked up by the same id and
                        ' people.
                        rt = tsl.Weight(sftot) * game.Data.ReinfRatio(tsl.Id(sftot))
                        nt = tsl2.FindWeight(tsl.Id(sftot), tsl.Data1(sftot), -1, -1, -1, -1) * game.Data.ReinfRatio(tsl.Id(sftot))
                        txt = txt & nt.ToString & vbTab & rt.ToString & vbTab & game.Data.ReinfName(tsl.Id(sftot)) & vbNewLine
                    End If
                Next
            Else

                ' An own unit with neither a TOE nor battlegroup status gets the
                ' irregular-settings note appended.
                If Not Me.game.HandyFunctionsObj.CheckIsBattlegroup(unr) Then
                    txt = txt & vbNewLine
                    txt = txt & vbNewLine
                    txt = txt & "Note: Irregular settings. Unit is neither a battlegroup nor has it a TOE."
                End If
            End If
        End If
        ' An empty txt, meaning no TOE was built, marks a short-term battlegroup; a built TOE
        ' marks a long-term one, and the TOE table is kept after the sentence.
        If strtxt = "BG" Then
            If txt = "" Then
                txt = vbNewLine & vbNewLine & "This is a short-term battlegroup (SBG) that has been created by player during scenario play."
            Else
                txt = vbNewLine & vbNewLine & "This is a long-term battlegroup (LBG) that existed before scenario start. It will receive replacement troops. " & txt
            End If
            AddMouse(New Rectangle(x + 0 - 4, 60 + 18 + 0, 35, 50), "INTEGRITY", "Unit is a battlegroup (BG) and will break if it panicks." & txt, 0, -1)
        Else
            ' brk comes from GetBreakPercent and is shown as the threshold below which a panicking
            ' unit may break.
            AddMouse(New Rectangle(x + 0 - 4, 60 + 18 + 0, 35, 50), "INTEGRITY", "Current integrity is " & strtxt & "%." & vbNewLine & "If unit drops below " & Trim(Str(brk)) & "% it has a chance to break when panicking." & vbNewLine & "Note that any unit can break when retreating (orderly or panick) below 50 power points." & txt, 0, -1)
        End If


        ' The vigor column is drawn only when rule variable 399 is above 0.
        If game.Data.RuleVar(399) > 0 Then
            sf = Me.game.HandyFunctionsObj.GetAverageVigor(unr)
            If Vis.x = 2 Then
                Me.game.HandyFunctionsObj.RandomizeForUnit(unr, sf)
                ' At recon level 2 the true value is scaled by a random factor in [leftpct, 2 −
                ' leftpct), centred on 1. With leftpct 0.5 the factor lies in [0.5, 1.5), so a
                ' vigor of 60 shows as somewhere from 30 to 89 before clamping to 0–100.
                leftpct = Vis.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
                playerpct = (1 - leftpct) * 2
                corrpct = (Rnd() * playerpct) + leftpct
                sf = Int(sf * corrpct)
                If sf < 0 Then sf = 0
                If sf > 100 Then sf = 100
            End If
            ' Maximum readiness is ceil(√vigor × 10) capped at 100: vigor 49 gives 70, vigor 30
            ' gives 55, and vigor 121 gives 110, clamped to 100.
            maxrdn = CInt(Math.Ceiling(Math.Ceiling(Math.Sqrt(sf) * 10)))
            If maxrdn > 100 Then
                maxrdn = 100
            End If
            strtxt = Str(maxrdn)
            If Vis.x < 2 Then strtxt = "?"
            size = g.MeasureString(strtxt, game.BradatroFont8b)
            w = CInt(yOff + 72 + 36 + doShrink * 6 + 18 - size.Width / 2)
            yInc2 = -1
            DrawTextColouredBradatro(g, strtxt, game.BradatroFont8b, w, 88 + yInc2 + 18 + 0, Color.White, False)
            x += doShrink
            bmp = BitmapStore.GetBitmap(game.ICONVIGOR, 0)
            DrawSimple(g, bmp, x + 0, 64 + 18 + 0)
            ' The tooltip prints sf as it stands after the noise, so at level 2 the vigor shown
            ' there is the estimate too.
            AddMouse(New Rectangle(x + 0 - 4, 60 + 18 + 0, 35, 50), "MAX READINESS", "Vigor (" & sf.ToString & ") limits the maximum readiness. Vigor can be recovered by not moving and not initiating combat, preferably without being attacked and outside enemy ZOC and at night.", 0, -1)
        End If
        ' Readiness uses the same level-2 noise and 0–100 clamp as vigor.
        sf = Me.game.HandyFunctionsObj.GetAverageRdn(unr)
        If Vis.x = 2 Then
            Me.game.HandyFunctionsObj.RandomizeForUnit(unr, sf)
            leftpct = Vis.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
            playerpct = (1 - leftpct) * 2
            corrpct = (Rnd() * playerpct) + leftpct
            sf = Int(sf * corrpct)
            If sf < 0 Then sf = 0
            If sf > 100 Then sf = 100
        End If
        strtxt = Str(sf)
        If Vis.x < 2 Then strtxt = "?"
        size = g.MeasureString(strtxt, game.BradatroFont8b)
        w = CInt(yOff + 72 + 36 + doShrink * 7 + 18 - size.Width / 2)
        ' yInc2 of -1 raises the text one pixel, and this value carries on into the experience,
        ' morale, entrenchment and EP columns.
        yInc2 = -1
        DrawTextColouredBradatro(g, strtxt, game.BradatroFont8b, w, 88 + yInc2 + 18 + 0, Color.White, False)
        x += doShrink
        bmp = BitmapStore.GetBitmap(game.ICONRD1, 0)
        DrawSimple(g, bmp, x + 0, 64 + 18 + 0)
        AddMouse(New Rectangle(x + 0 - 4, 60 + 18 + 0, 35, 50), "READINESS", "Vital for offensive combat.", 0, -1)

        ' Experience uses the same noise and clamp as readiness.
        sf = Me.game.HandyFunctionsObj.GetAverageXp(unr)
        If Vis.x = 2 Then
            Me.game.HandyFunctionsObj.RandomizeForUnit(unr, sf)
            leftpct = Vis.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
            playerpct = (1 - leftpct) * 2
            corrpct = (Rnd() * playerpct) + leftpct
            sf = Int(sf * corrpct)
            If sf < 0 Then sf = 0
            If sf > 100 Then sf = 100
        End If
        strtxt = Str(sf)
        If Vis.x < 2 Then strtxt = "?"
        size = g.MeasureString(strtxt, game.BradatroFont8b)
        w = CInt(yOff + 72 + 36 + doShrink * 8 + 18 - size.Width / 2)
        DrawTextColouredBradatro(g, strtxt, game.BradatroFont8b, w, 88 + yInc2 + 18 + 0, Color.White, False)
        x += doShrink
        ' The varied icon strip is cut into 32-pixel frames chosen by experience. 10 or less gives
        ' frame 0 and 11 to 20 gives frame 1; 33 gives 1 + ceil(2.6) = 4, and 60 gives 9, capped
        ' at 8.
        If game.Data.Product >= 6 And game.ICONEX1_VARIED > 0 Then
            If sf <= 10 Then rt = 0
            If sf >= 11 And sf <= 20 Then rt = 1
            If sf >= 21 Then rt = 1 + Val(Math.Ceiling((sf - 20) / 5))
            If rt < 0 Then rt = 0
            If rt > 8 Then rt = 8
            bmp = BitmapStore.GetBitmap(game.ICONEX1_VARIED, 0)
            DrawSimplePart2(g, bmp, New Rectangle(32 * rt, 0, 32, 44), New Rectangle(x + 0, 64 + 18 + 0, 32, 44))


        Else
            ' Without the varied strip, a single experience icon is drawn one pixel higher through
            ' yInc2.
            bmp = BitmapStore.GetBitmap(game.ICONEX1, 0)
            DrawSimple(g, bmp, x + 0, 64 + yInc2 + 18 + 0)
        End If


        AddMouse(New Rectangle(x + 0 - 4, 60 + 18 + 0, 35, 50), "EXPERIENCE", "Improves combat stats.", 0, -1)

        sf = Me.game.HandyFunctionsObj.GetAverageMor(unr)
        If Vis.x = 2 Then
            Me.game.HandyFunctionsObj.RandomizeForUnit(unr, sf)
            leftpct = Vis.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
            playerpct = (1 - leftpct) * 2
            corrpct = (Rnd() * playerpct) + leftpct
            sf = Int(sf * corrpct)
            If sf < 0 Then sf = 0
            If sf > 100 Then sf = 100
        End If
        strtxt = Str(sf)
        If Vis.x < 2 Then strtxt = "?"
        size = g.MeasureString(strtxt, game.BradatroFont8b)
        w = CInt(yOff + 72 + 36 + doShrink * 9 + 18 - size.Width / 2)
        DrawTextColouredBradatro(g, strtxt, game.BradatroFont8b, w, 88 + yInc2 + 18 + 0, Color.White, False)
        x += doShrink
        bmp = BitmapStore.GetBitmap(game.ICONMO1, 0)
        DrawSimple(g, bmp, x + 0, 64 + 18 + 0)
        ' Base morale is added to the tooltip as returned by GetAverageBaseMor, without the
        ' level-2 noise.
        AddMouse(New Rectangle(x + 0 - 4, 60 + 18 + 0, 35, 50), "MORALE", "High morale reduces chance on unit panicking." & vbNewLine & "Base morale is " & Me.game.HandyFunctionsObj.GetAverageBaseMor(unr).ToString & ".", 0, -1)

        sf = Me.game.HandyFunctionsObj.GetAverageEntrench(unr)
        If Vis.x = 2 Then
            Me.game.HandyFunctionsObj.RandomizeForUnit(unr, sf)
            leftpct = Vis.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
            playerpct = (1 - leftpct) * 2
            corrpct = (Rnd() * playerpct) + leftpct
            sf = Int(sf * corrpct)
            If sf < 0 Then sf = 0
            ' Entrenchment is clamped to 999 instead of 100, since it is not a percentage.
            If sf > 999 Then sf = 999
        End If
        strtxt = Str(sf)
        If Vis.x < 2 Then strtxt = "?"
        size = g.MeasureString(strtxt, game.BradatroFont8b)
        w = CInt(yOff + 72 + 36 + doShrink * 10 + 15 - size.Width / 2)
        DrawTextColouredBradatro(g, strtxt, game.BradatroFont8b, w, 88 + yInc2 + 18 + 0, Color.White, False)
        x += doShrink
        bmp = BitmapStore.GetBitmap(game.ICONEN1, 0)
        DrawSimple(g, bmp, x + 0, 64 + 18 + 0)
        AddMouse(New Rectangle(x + 0 - 4, 60 + 18 + 0, 35, 50), "ENTRENCHMENT", "Improves defensive combat stats.", 0, -1)

        ' Engineer points are the sum of positive EP over all subformations, counted from index 0
        ' to SFCount inclusive.
        sf = 0
        For rt = 0 To game.Data.UnitObj(unr).SFCount
            nt = game.Data.UnitObj(unr).SFList(rt)
            If game.Data.SFObj(nt).EP > 0 Then
                sf += game.Data.SFObj(nt).EP
            End If
        Next
        ' The summed EP gets the same level-2 scaling as the other stats.
        If Vis.x = 2 Then
            Me.game.HandyFunctionsObj.RandomizeForUnit(unr, 0)
            leftpct = Vis.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
            playerpct = (1 - leftpct) * 2
            corrpct = (Rnd() * playerpct) + leftpct
            sf = Int(sf * corrpct)
            If rt < 0 Then rt = 0
            If rt > 999 Then rt = 999
        End If
        strtxt = Str(sf)
        doShrink2 = 0

        ' EP is shown only at recon level 3 or above; doShrink2 moves the "?" down one pixel.
        If Vis.x < 3 Then
            strtxt = "?"
            doShrink2 = 1
        End If
        size = g.MeasureString(strtxt, game.BradatroFont8b)
        w = CInt(yOff + 72 + 36 + doShrink * 11 + 15 - size.Width / 2)
        DrawTextColouredBradatro(g, strtxt, game.BradatroFont8b, w, 88 + yInc2 + doShrink2 + 18 + 0, Color.White, False)
        x += doShrink
        bmp = BitmapStore.GetBitmap(game.ICONEP, 0)
        DrawSimple(g, bmp, x + 0, 64 + 18 + 0)
        strtxt = "EP are needed to repair bridges."
        ' dooneEP marks repair costs that are already listed, so each cost appears once. Indexes
        ' up to 9998 are reachable, because costs of 9999 or more take the "never" branch.
        Dim dooneEP() As Integer = New Integer(9999) {}
        For nt = 0 To game.Data.RiverTypeCounter
            ' A river type's repair cost is its BridgeCostModifier times the EPCost of
            ' BridgeObj(0), rounded by CInt; for example, a modifier of 1.5 with EPCost 20 gives
            ' 30 EP.
            rt = CInt(game.Data.RiverTypeObj(nt).BridgeCostModifier * game.Data.BridgeObj(0).EPCost)
            If rt >= 9999 Then
                strtxt &= vbNewLine & "Bridge over " & game.Data.RiverTypeObj(nt).Name & " can never be repaired. No matter the EP available."
            ElseIf rt > 0 Then
                ' When several river types share a cost, only the first one's name is listed for
                ' it; a cost of 0 or less lists nothing.
                If dooneEP(rt) = 0 Then
                    dooneEP(rt) = 1
                    strtxt &= vbNewLine & "Bridge over " & game.Data.RiverTypeObj(nt).Name & " can be repaired for " & rt.ToString & " EP."
                End If
            End If
        Next
        AddMouse(New Rectangle(x + 0 - 4, 60 + 18 + 0, 35, 50), "ENGINEER POINTS", strtxt, 0, -1)


        ' The uncertainty column is drawn only for own units, and only when uncertainty is on.
        If game.Data.UncertaintyOn And game.Data.UnitObj(unr).Regime = game.Data.Turn Then

            If game.Data.UnitObj(unr).uncertaintyRollsCount > 0 Then
                ' The average roll is a Double rounded to the nearest integer on assignment to rt,
                ' so a total of 17 over 4 rolls gives 4.25 and shows 4; with no rolls it is 0.
                rt = game.Data.UnitObj(unr).uncertaintyRolls / game.Data.UnitObj(unr).uncertaintyRollsCount
            Else
                rt = 0
            End If

            ' The column position subtracts half of size.Width, and size still holds the
            ' measurement of the EP column's text at this point.
            w = CInt(yOff + 72 + 36 + doShrink * 12 + 18 - size.Width / 2)

            ' A thin 4-pixel strip is drawn above a 22×22 box that holds the average roll.
            DrawBlock(g, w, 62 + 18 + 0 - 3, 22, 4, 60, 60, 0, 255)
            DrawBlock(g, w, 66 + 18 + 0 - 3, 22, 22, 120, 120, 60, 255)

            strtxt = rt.ToString
            ' An average of 0 is shown as "?" and gets the no-clue tooltip, whether there are no
            ' rolls or the average rounds to 0.
            If rt = 0 Then strtxt = "?"
            DrawTextColouredBradatroCenter(g, strtxt, game.BradatroFont3, w + 12, 67 + 18 + 0 - 3, Color.FromArgb(255, 255, 255, 255), False)

            strtxt = "During uncertainty roll will probably roll a " & rt.ToString & "."
            If rt = 0 Then strtxt = "Unit has not yet seen performance in combat and we have no clue at all of what it will probably roll."
            AddMouse(New Rectangle(w, 62 + 18 + 0, 22, 48), "AVERAGE UNCERTAINTY ROLL", strtxt & vbNewLine & "Based on " & game.Data.UnitObj(unr).uncertaintyRollsCount.ToString & " combat rolls.", 0, -1)

            ' The roll count is printed under the box, centred on w + 11 by half its measured
            ' width.
            strtxt = Str(game.Data.UnitObj(unr).uncertaintyRollsCount)
            If Vis.x < 2 Then strtxt = "?"
            size = g.MeasureString(strtxt, game.BradatroFont8b)
            w = CInt(w + (11 - size.Width / 2))
            DrawTextColouredBradatro(g, strtxt, game.BradatroFont8b, w - 1, 88 + 18 + 0, Color.LightGray, False)

            x += doShrink
        End If

    End Sub

End Class
