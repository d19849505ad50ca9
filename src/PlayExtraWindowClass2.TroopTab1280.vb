' Draws the troop tab for the selected unit. It sorts the unit's subformations into numbered slots
' and lays out one illustrated card per slot on the current page, each with a tooltip mouse
' region. The unit's visibility level decides three things: whether anything beyond the
' merged/split toggle button is drawn, whether quantities are randomly blurred, and whether attack
' and defence modifiers appear. Layout first works out how many leading slots fit as wide cards,
' and the rest are stacked two per column as small cards. The page number in pageNr and the button
' ids in sfid1, sfid2, sfid3, sfid2b and sfid3b are shared with the rest of the window class.
Imports System.Drawing.Drawing2D
Imports System.Math

Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass

    ''' <summary>
    ''' Renders onto g in a fixed order: toggle button, layout sums, one card per slot, then paging
    ''' controls. Clipping is reset before the paging controls are drawn.
    ''' </summary>
    Public Sub TroopTab1280(ByVal g As Graphics)
        ' Several locals are reused for unrelated jobs. i1 ends as the last wide slot and later
        ' holds the page count. i2 is a loop counter, then the page size, then the card height. x
        ' and y hold layer indices, counts or text widths.
        Dim a, b, c, d, i1, i2, i3, subformationid, artcode, people, oc As Integer
        Dim a3i, a3y, a3z As Single
        Dim text1, word, word2, sfname As String
        Dim text1o As SizeF = New SizeF
        Dim typ, qty As Integer
        Dim maxSFnr, perPage, perLine As Integer
        Dim srch, srcy, arth, offy, arty, troopcount, troopqty As Integer

        a = 0 : b = 5
        Dim unitid As Integer = game.EditObj.UnitSelected
        Dim recon As Coordinate, x, y, sprite As Integer
        Dim checkx As Boolean
        ' recon.x = 3 means full detail: the unit is the player's own, fog of war is off, or it is
        ' round 0. Below 2 nothing but the toggle is drawn. At exactly 2 quantities are blurred.
        If game.Data.UnitObj(unitid).Regime = game.Data.Turn Or game.Data.FOWOn = False Or game.Data.Round = 0 Then
            recon.x = 3
        Else
            recon = game.HandyFunctionsObj.GetReconMinusHide(unitid, game.Data.Turn, False)
        End If

        Dim dx, dy As Integer
        ' The toggle sits 40 px from the right edge of the window, 11 px down.
        dx = w - 40 : dy = 11
        Dim newy1 As Integer = 38
        Dim showname As String
        ' In merged mode the toggle shows ◰; in split mode it shows ◻◻. The tooltip text describes
        ' the current mode.
        If game.EditObj.SubformationListMode = False Then
            showname = "◰"
            word = "Currently in merged mode. We can show multiple trooptypes as 1 illustration."
        Else
            showname = "◻◻"
            word = "Currently in split mode. We show each trooptype in its own illustration. Even if this gives multiple pages."
        End If
        sfid1 = AddSubPart(New TextButtonPartClass2(2, showname, newy1, word, BackBitmap, dx, dy, False, False, 35, 13, Nothing), dx, dy, newy1, 35, 1)

        ' The usable width grows with the screen beyond 1280. At 1280 wide, maxw = 580, so perPage
        ' = Floor(580/145)*2 = 8. At 1920 wide, maxw = 1220 and perPage = 16.
        Dim maxw As Integer = 580 + Max(0, game.ScreenWidth - 1280)
        perPage = Floor(maxw / 145) * 2
        perLine = Floor(maxw / 293)

        ' Marks that the troop tab is the view currently rendered.
        viewingtrooptab = True

        g.SmoothingMode = SmoothingMode.AntiAlias
        g.PixelOffsetMode = PixelOffsetMode.HighQuality
        g.InterpolationMode = InterpolationMode.HighQualityBicubic

        ' With too little recon the whole card area and the paging controls are skipped.
        If recon.x >= 2 Then
            Dim troops As SimpleList
            If game.EditObj.SubformationListMode = True Then
                ' The Boolean asks for split or merged entries. Below, Data1 is read as the slot
                ' number and Id as the subformation index. Data3 and Data4 pick the entry kind and
                ' an alternate quantity.
                troops = game.HandyFunctionsObj.Get8Subformations(unitid, 0, True)
            Else
                troops = game.HandyFunctionsObj.Get8Subformations(unitid, 0, False)
            End If
            ' maxSFnr is the highest slot number. It stays -1 for an empty list, and then the fit
            ' loop below gives up after its first pass.
            maxSFnr = -1
            For c = 0 To troops.Counter
                If troops.Data1(c) > maxSFnr Then maxSFnr = troops.Data1(c)
            Next
            'position of last troop that is fully visible when showing all.
            i1 = -1 : i2 = -1
            ' Finds i1, the largest slot index such that slots 0..i1 drawn wide (293 px each) plus
            ' the rest paired as half-width columns (145 px) fit in maxw. With maxw = 580 and
            ' slots 0..1: i2 = 0 gives 293 + 145 = 438, which fits. i2 = 1 gives 586, which does
            ' not, so i1 = 0.
            checkx = True
            Do While checkx = True
                checkx = False : i2 += 1
                ' Ceiling turns the leftover small cards into columns of two. Three leftovers need
                ' two columns.
                x = (i2 + 1) * 293 + Ceiling(((maxSFnr + 1) - (i2 + 1)) / 2) * 145
                If x <= maxw Then
                    i1 = i2 : checkx = True
                End If
                ' Stops after testing the last slot even while everything still fits. With 4 slots
                ' at maxw = 1220, all four end up wide.
                If i2 >= maxSFnr Then Exit Do
            Loop

            ' P is the highest slot in the list. PtPrime and PtSecondary are the lowest and
            ' highest slots drawn on this page. They decide which paging buttons appear.
            Dim P, PtPrime, PtSecondary As Integer
            P = -1 : PtSecondary = -1 : PtPrime = -1
            ' Clamps the page. With perPage = 8, maxSFnr = 5 and pageNr = 2, the page would start
            ' at slot 8, so it resets to 1.
            If pageNr < 1 Then pageNr = 1
            If (pageNr - 1) * perPage > maxSFnr Then pageNr = 1

            dx = 720 : checkx = True
            ' From here checkx means the current small-card column already has its bottom half
            ' filled, so the next small card opens a new column. With no wide cards, the first
            ' small card takes the top and the next goes below it.
            If i1 = -1 Then checkx = False
            ' The first entry of each slot number gets Data2 = 1. Only entries with Data2 = 1 are
            ' drawn below.
            For c = 0 To troops.Counter
                ' OrElse keeps Data1(c - 1) from being read when c = 0. Only the first of a run is
                ' marked, so entries of one slot are expected to sit next to each other.
                If c = 0 OrElse troops.Data1(c) <> troops.Data1(c - 1) Then
                    troops.Data2(c) = 1
                End If
            Next
            ' The x position of the first card on every page.
            dx = 670
            For c = 0 To troops.Counter
                If troops.Data2(c) = 1 Then
                    subformationid = troops.Data1(c)
                    If subformationid > P Then P = subformationid
                    i2 = 8
                    ' Merged mode uses a fixed page size of 8; split mode uses the width-based
                    ' perPage. With perPage = 8 and pageNr = 2, slots 8..15 pass the test below.
                    If game.EditObj.SubformationListMode = True Then i2 = perPage
                    If subformationid >= i2 * (pageNr - 1) And subformationid < i2 * pageNr Then
                        If PtPrime = -1 Then
                            PtPrime = subformationid
                        End If

                        If subformationid > PtSecondary Then PtSecondary = subformationid
                        newy1 = 5 + b
                        ' The first slot of a page keeps the starting position. Later slots move
                        ' right by 285 after a wide card, or by 142 to open a new small column.
                        ' Otherwise they drop to the lower row at y = 77.
                        If subformationid > i2 * (pageNr - 1) Then
                            If i1 >= subformationid - 1 Then
                                newy1 = 5 + b : dx += 285 : checkx = False
                            ElseIf checkx = True Then
                                checkx = False : dx += 142 : newy1 = 5 + b
                            Else
                                checkx = True : newy1 = 72 + b
                            End If
                        End If

                        ' i3 is the subformation index; artcode starts as the type's default
                        ' picture.
                        i3 = troops.Id(c) : typ = game.Data.SFObj(i3).Type : people = game.Data.SFObj(i3).People
                        artcode = game.Data.SFTypeObj(typ).PicSpriteID
                        ' A regime's extra-graphics code takes precedence over the people's. If
                        ' several extras match, the last match in the list wins.
                        If game.Data.RegimeObj(game.Data.UnitObj(unitid).Regime).ExtraGraphicUse > -1 Then
                            For d = 0 To game.Data.SFTypeObj(typ).ExtraCounter
                                If game.Data.SFTypeObj(typ).ExtraCode(d) = game.Data.RegimeObj(game.Data.UnitObj(unitid).Regime).ExtraGraphicUse Then
                                    artcode = game.Data.SFTypeObj(typ).ExtraPicSpriteID(d)
                                End If
                            Next
                        Else
                            If game.Data.PeopleObj(people).ExtraGraphicUse > -1 Then
                                For d = 0 To game.Data.SFTypeObj(typ).ExtraCounter
                                    If game.Data.SFTypeObj(typ).ExtraCode(d) = game.Data.PeopleObj(people).ExtraGraphicUse Then
                                        artcode = game.Data.SFTypeObj(typ).ExtraPicSpriteID(d)
                                    End If
                                Next
                            End If
                        End If
                        qty = game.Data.SFObj(i3).Qty
                        ' Blurring applies only to foreign units under fog of war with recon below
                        ' 3. The factor a3z is uniform in [a3i, 2 - a3i), where a3i = recon.y over
                        ' the RuleVar(56) - RuleVar(55) span. With a3i = 0.5 and qty 10, the shown
                        ' value is 5..14, never below 1.
                        If recon.x < 3 AndAlso (game.Data.FOWOn = True And game.Data.UnitObj(unitid).Regime <> game.Data.Turn) Then
                            game.HandyFunctionsObj.RandomizeForUnit(unitid, troops.Id(c))
                            If recon.x = 2 Then
                                game.HandyFunctionsObj.RandomizeForUnit(unitid, troops.Id(c))
                                a3i = recon.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
                                a3y = (1 - a3i) * 2
                                a3z = (Rnd() * (a3y)) + (a3i)
                                qty = Int(a3z * qty) : If qty < 1 Then qty = 1
                                ' Randomize() with no argument reseeds VB's generator from the
                                ' system timer after the blurred value is taken.
                                Randomize()
                            End If
                        End If
                        ' When Data3 = 0, the entry is an ordinary subformation. Its quantity is
                        ' multiplied by the type's Ratio, and its name is overridden by an
                        ' extra-graphics name only when ModelID <= 0.
                        If troops.Data3(c) = 0 Then
                            If game.Data.SFTypeObj(typ).Ratio > 0 Then
                                qty = qty * game.Data.SFTypeObj(typ).Ratio
                            End If
                            sfname = game.Data.SFTypeObj(typ).Name
                            If game.Data.SFTypeObj(typ).ModelID <= 0 Then
                                If game.Data.RegimeObj(game.Data.UnitObj(unitid).Regime).ExtraGraphicUse > -1 Then
                                    For d = 0 To game.Data.SFTypeObj(typ).ExtraCounter
                                        If game.Data.SFTypeObj(typ).ExtraCode(d) = game.Data.RegimeObj(game.Data.UnitObj(unitid).Regime).ExtraGraphicUse Then
                                            sfname = game.Data.SFTypeObj(typ).ExtraName(d)
                                        End If
                                    Next
                                ElseIf game.Data.PeopleObj(game.Data.SFObj(i3).People).ExtraGraphicUse > -1 Then
                                    For d = 0 To game.Data.SFTypeObj(typ).ExtraCounter
                                        If game.Data.SFTypeObj(typ).ExtraCode(d) = game.Data.PeopleObj(game.Data.SFObj(i3).People).ExtraGraphicUse Then
                                            sfname = game.Data.SFTypeObj(typ).ExtraName(d)
                                        End If
                                    Next
                                End If
                            End If
                        Else
                            ' Other entry kinds take their quantity from Data4 instead. They are
                            ' named either by reinforcement type or by the type's unit-group
                            ' string.
                            If troops.Data3(c) = 1 And game.Data.SFTypeObj(typ).ReinforcementType > -1 Then
                                sfname = game.Data.ReinfName(game.Data.SFTypeObj(typ).ReinforcementType)
                                qty = troops.Data4(c)
                            Else
                                sfname = game.Data.TempString(game.Data.SFTypeObj(typ).UnitGroup + 400)
                                qty = troops.Data4(c)
                            End If
                        End If

                        ' These are the small-card sizes: 140×67 destination, art 82 tall raised 5
                        ' px. The source crop is rows 40..240 of a 240-tall backdrop cell.
                        oc = 140 : i2 = 67
                        srch = 200 : srcy = 40
                        arth = 82 : offy = 0
                        arty = -5
                        ' Slots up to i1 are wide: 280×135, art 165 tall raised 10 px. Clipping
                        ' keeps each card's art inside its rectangle.
                        If i1 >= subformationid Then
                            oc = 280 : i2 = 135
                            arth = 165 : srcy = 40
                            srch = 200 : offy = 0
                            arty = -10
                            g.SetClip(New Rectangle(dx, newy1, oc, 135))
                        Else
                            g.SetClip(New Rectangle(dx, newy1, oc, i2))
                        End If

                        g.SmoothingMode = SmoothingMode.AntiAlias
                        g.InterpolationMode = InterpolationMode.HighQualityBicubic
                        ' Names longer than 20 characters are cut to 20 and given a trailing ".".
                        If sfname.Length > 20 Then sfname = Left(sfname, 20) & "."

                        ' When RuleVar(845) > 0, the card is layered from the selected hex's
                        ' landscape. The layers go sky, background, weather background, troop,
                        ' foreground, weather foreground. Otherwise artcode's picture is stretched
                        ' into the card.
                        If game.Data.RuleVar(845) > 0 Then
                            'draw art
                            Dim useevents As Boolean = False
                            If game.Data.RuleVar(491) > 0 And game.Data.Product >= 6 Then
                                useevents = True
                                d = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType
                                If game.Data.LandscapeTypeObj(d).NewGfxSkyEventPic < 0 Then
                                    useevents = False
                                End If
                            End If


                            ' Each layer is skipped when its event picture index is -1. Sheet
                            ' cells are 420×240. X = 1, Y = 2 gives the source rectangle (420,
                            ' 520, 420, 200) when srcy = 40.
                            d = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType
                            x = game.Data.LandscapeTypeObj(d).NewGfxSkyEventPic
                            y = game.Data.LandscapeTypeObj(d).NewGfxSkyX
                            sprite = game.Data.LandscapeTypeObj(d).NewGfxSkyY
                            If x > -1 Then
                                DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(game.Data.EventPicNr(x), 0), New Rectangle(y * 420, sprite * 240 + srcy, 420, srch), New Rectangle(dx, newy1 + offy, oc, i2))
                            End If

                            x = game.Data.LandscapeTypeObj(d).NewGfxBackgroundEventPic
                            y = game.Data.LandscapeTypeObj(d).NewGfxBackgroundX
                            sprite = game.Data.LandscapeTypeObj(d).NewGfxBackgroundY
                            If x > -1 Then
                                DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(game.Data.EventPicNr(x), 0), New Rectangle(y * 420, sprite * 240 + srcy, 420, srch), New Rectangle(dx, newy1 + offy, oc, i2))
                            End If
                            x = game.Data.LandscapeTypeObj(d).NewGfxWeatherBackgroundEventPic
                            y = game.Data.LandscapeTypeObj(d).NewGfxWeatherBackgroundX
                            sprite = game.Data.LandscapeTypeObj(d).NewGfxWeatherBackgroundY
                            If x > -1 Then
                                DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(game.Data.EventPicNr(x), 0), New Rectangle(y * 420, sprite * 240 + srcy, 420, srch), New Rectangle(dx, newy1 + offy, oc, i2))
                            End If



                            ' The layered path always uses the sideways sprite. The extra-graphics
                            ' choice made above only affects the plain picture branch.
                            artcode = game.Data.SFTypeObj(typ).SidewaysSpriteID

                            If game.Data.RegimeObj(game.Data.UnitObj(unitid).Regime).Mirror = True Then
                                ' Translate is prepended, so x maps to 2*dx + oc - x. The card
                                ' edges dx and dx + oc swap, flipping the troop within its own
                                ' card. ResetTransform keeps the foreground layers unflipped.
                                Dim mir As Matrix = New Matrix
                                mir.Scale(-1.0!, 1.0!)
                                mir.Translate(-((2 * dx + oc)), 0)
                                g.Transform = mir
                                DrawMod.DrawWithArtCode(g, BitmapStore.GetBitmap(artcode, 0), 420, 240, typ, people, dx, newy1 + offy + arty, oc, arth)
                                g.ResetTransform()
                            Else
                                DrawMod.DrawWithArtCode(g, BitmapStore.GetBitmap(artcode, 0), 420, 240, typ, people, dx, newy1 + offy + arty, oc, arth)
                            End If

                            d = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType
                            x = game.Data.LandscapeTypeObj(d).NewGfxForegroundEventPic
                            y = game.Data.LandscapeTypeObj(d).NewGfxForegroundX
                            sprite = game.Data.LandscapeTypeObj(d).NewGfxForegroundY
                            If x > -1 Then
                                DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(game.Data.EventPicNr(x), 0), New Rectangle(y * 420, sprite * 240 + srcy, 420, srch), New Rectangle(dx, newy1 + offy, oc, i2))
                            End If

                            x = game.Data.LandscapeTypeObj(d).NewGfxWeatherForegroundEventPic
                            y = game.Data.LandscapeTypeObj(d).NewGfxWeatherForegroundX
                            sprite = game.Data.LandscapeTypeObj(d).NewGfxWeatherForegroundY
                            If x > -1 Then
                                DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(game.Data.EventPicNr(x), 0), New Rectangle(y * 420, sprite * 240 + srcy, 420, srch), New Rectangle(dx, newy1 + offy, oc, i2))
                            End If
                        Else
                            'draw art
                            DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(artcode, 0), New Rectangle(0, 0, BitmapStore.GetWidth(artcode, 0), BitmapStore.Getheight(artcode, 0)), New Rectangle(dx, newy1 + offy, oc, i2))
                        End If
                        'draw text

                        text1 = "" : word2 = "" : word = ""
                        x = 0 : y = 0

                        ' Builds the tooltip from every entry sharing this slot, walking
                        ' backwards. x counts them, and word ends as the name of the first entry
                        ' in list order.
                        For d = troops.Counter To 0 Step -1
                            If troops.Data1(c) = troops.Data1(d) Then
                                If x > 0 Then
                                    word2 = word2 & vbCrLf
                                End If
                                x += 1 : y = game.Data.SFObj(troops.Id(d)).Type
                                troopqty = game.Data.SFObj(troops.Id(d)).Qty
                                ' Each tooltip line gets the same blurring as the card quantity.
                                If recon.x < 3 AndAlso (game.Data.FOWOn = True And game.Data.UnitObj(unitid).Regime <> game.Data.Turn) Then
                                    game.HandyFunctionsObj.RandomizeForUnit(unitid, troops.Id(d))
                                    If recon.x = 2 Then
                                        game.HandyFunctionsObj.RandomizeForUnit(unitid, troops.Id(d))
                                        a3i = recon.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
                                        a3y = (1 - a3i) * 2
                                        a3z = (Rnd() * (a3y)) + (a3i)
                                        troopqty = Int(a3z * troopqty) : If troopqty < 1 Then troopqty = 1
                                        Randomize()
                                    End If
                                End If
                                If game.Data.SFTypeObj(y).Ratio > 0 Then troopqty = troopqty * game.Data.SFTypeObj(y).Ratio
                                word = game.Data.SFTypeObj(y).Name
                                word2 = word2 & "•" & troopqty.ToString & "x " & game.Data.SFTypeObj(y).Name & " (" & game.Data.PeopleObj(game.Data.SFObj(troops.Id(d)).People).Name & ")"
                                ' XP and RDN are appended only when the unit belongs to the side
                                ' whose turn it is.
                                If game.Data.Turn = game.Data.UnitObj(unitid).Regime Then
                                    word2 = word2 & " have " & game.Data.SFObj(troops.Id(d)).Xp.ToString & " XP and " & game.Data.SFObj(troops.Id(d)).Rdn.ToString & " RDN."
                                End If
                            End If
                        Next
                        troopcount = x
                        ' More than one entry in a slot titles the tooltip "Mixed Troops". On a
                        ' wide card the name also gets a ◰ mark.
                        If x > 1 Then
                            text1 = "Mixed Troops"
                            word2 = word2 & vbCrLf & vbCrLf & "Click to get more information on the top listed troops."
                        Else
                            text1 = word
                            word2 = word2 & vbCrLf & vbCrLf & "Click to get more information on these troops."
                        End If

                        ' On a wide card the quantity is set in font 6, followed by the name in
                        ' font 8. The name width is capped so both fit 190 px: with x = 30 and y =
                        ' 180, y becomes 160. The label tab is x + y + 25 wide.
                        If subformationid <= i1 Then
                            word = Trim(Str(qty)) & "x"
                            text1o = g.MeasureString(word, game.BradatroFont6)
                            x = CInt(text1o.Width)
                            If troopcount > 1 Then sfname = sfname & " ◰"
                            text1o = g.MeasureString(sfname, game.BradatroFont8)
                            y = CInt(text1o.Width)
                            If x + y > 190 Then y = 190 - x
                            DrawMod.DrawDc4TroopFrame(OwnBitmap, BackBitmap, g, dx - 1, newy1 - 2, oc + 2, 139, x + y + 5 + 20, 24)
                            DrawMod.DrawTextColouredBradatro(g, word, game.BradatroFont6, dx - 1 + 20, newy1 + 2, Color.White, False)
                            DrawMod.DrawTextColouredBradatro(g, sfname, game.BradatroFont8, dx - 1 + 20 + x, newy1 + 4, Color.White, False)

                            ' Modifiers are shown only at full recon: attack as a red badge,
                            ' defence as a blue one below it. A zero modifier draws no badge.
                            If recon.x = 3 Then
                                If game.Data.SFObj(i3).OffMod > 0 Then
                                    showname = "+" & Trim(Str(game.Data.SFObj(i3).OffMod)) & "%"
                                    DrawMod.DrawBlockGradient2(g, dx + 11, newy1 + 35 + 2, 40, 16, Color.Red, Color.DarkRed)
                                    DrawMod.DrawTextColouredBradatro(g, showname, game.BradatroFont4, dx + 11, newy1 + 35, Color.White, False)
                                ElseIf game.Data.SFObj(i3).OffMod < 0 Then
                                    showname = Trim(Str(game.Data.SFObj(i3).OffMod)) & "%"
                                    DrawMod.DrawBlockGradient2(g, dx + 11, newy1 + 35 + 2, 40, 16, Color.Red, Color.DarkRed)
                                    DrawMod.DrawTextColouredBradatro(g, showname, game.BradatroFont4, dx + 11, newy1 + 35, Color.White, False)
                                End If
                                If game.Data.SFObj(i3).DefMod > 0 Then
                                    showname = "+" & Trim(Str(game.Data.SFObj(i3).DefMod)) & "%"
                                    DrawMod.DrawBlockGradient2(g, dx + 11, newy1 + 55 + 2, 40, 16, Color.Blue, Color.DarkBlue)
                                    DrawMod.DrawTextColouredBradatro(g, showname, game.BradatroFont4, dx + 11, newy1 + 55, Color.White, False)
                                ElseIf game.Data.SFObj(i3).DefMod < 0 Then
                                    showname = Trim(Str(game.Data.SFObj(i3).DefMod)) & "%"
                                    DrawMod.DrawBlockGradient2(g, dx + 11, newy1 + 55 + 2, 40, 16, Color.Blue, Color.DarkBlue)
                                    DrawMod.DrawTextColouredBradatro(g, showname, game.BradatroFont4, dx + 11, newy1 + 55, Color.White, False)
                                End If
                            End If

                            ' People whose national file is "systemgraphics/trans.bmp" show the
                            ' regime's icon instead. A historical unit's UsePeopleGfx overrides
                            ' both choices.
                            If game.Data.PeopleObj(game.Data.SFObj(i3).People).NationalFileName = "systemgraphics/trans.bmp" Then
                                sprite = game.Data.RegimeObj(game.Data.UnitObj(unitid).Regime).NationalIconSprite
                            Else
                                sprite = game.Data.PeopleObj(game.Data.SFObj(i3).People).NationalSpriteID
                            End If
                            If game.Data.UnitObj(unitid).Historical > -1 Then
                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(unitid).Historical).UsePeopleGfx > -1 Then
                                    sprite = game.Data.PeopleObj(game.Data.HistoricalUnitObj(game.Data.UnitObj(unitid).Historical).UsePeopleGfx).NationalSpriteID
                                End If
                            End If
                            DrawMod.DrawScaled(g, BitmapStore.GetBitmap(sprite, 1), dx + 1, newy1 + 5, 16, 16, False)

                            ' The mouse region carries 99000 plus the subformation index of the
                            ' slot's first entry.
                            AddMouse(New Rectangle(dx, newy1, oc, i2 + offy), text1, word2, 99000 + troops.Id(c), -1)
                        Else

                            ' A small card shows only the quantity, in font 8. Its badges sit
                            ' higher, and the national icon is drawn unscaled.
                            word = Trim(Str(qty)) & "x"
                            text1o = g.MeasureString(word, game.BradatroFont8)
                            x = CInt(text1o.Width)

                            DrawMod.DrawDc4TroopFrame(OwnBitmap, BackBitmap, g, dx - 1, newy1 - 2, oc + 2, 72, 20 + x, 14)
                            DrawMod.DrawTextColouredBradatro(g, word, game.BradatroFont8, dx - 1 + 20, newy1, Color.White, False)

                            If recon.x = 3 Then
                                If game.Data.SFObj(i3).OffMod > 0 Then
                                    showname = "+" & Trim(Str(game.Data.SFObj(i3).OffMod)) & "%"
                                    DrawMod.DrawBlockGradient2(g, dx + 9, newy1 + 24, 40, 16, Color.Red, Color.DarkRed)
                                    DrawMod.DrawTextColouredBradatro(g, showname, game.BradatroFont4, dx + 9, newy1 + 22, Color.White, False)
                                ElseIf game.Data.SFObj(i3).OffMod < 0 Then
                                    showname = Trim(Str(game.Data.SFObj(i3).OffMod)) & "%"
                                    DrawMod.DrawBlockGradient2(g, dx + 9, newy1 + 24, 40, 16, Color.Red, Color.DarkRed)
                                    DrawMod.DrawTextColouredBradatro(g, showname, game.BradatroFont4, dx + 9, newy1 + 22, Color.White, False)
                                End If
                                If game.Data.SFObj(i3).DefMod > 0 Then
                                    showname = "+" & Trim(Str(game.Data.SFObj(i3).DefMod)) & "%"
                                    DrawMod.DrawBlockGradient2(g, dx + 9, newy1 + 24 + 18, 40, 16, Color.Blue, Color.DarkBlue)
                                    DrawMod.DrawTextColouredBradatro(g, showname, game.BradatroFont4, dx + 9, newy1 + 22 + 18, Color.White, False)
                                ElseIf game.Data.SFObj(i3).DefMod < 0 Then
                                    showname = Trim(Str(game.Data.SFObj(i3).DefMod)) & "%"
                                    DrawMod.DrawBlockGradient2(g, dx + 9, newy1 + 24 + 18, 40, 16, Color.Blue, Color.DarkBlue)
                                    DrawMod.DrawTextColouredBradatro(g, showname, game.BradatroFont4, dx + 9, newy1 + 22 + 18, Color.White, False)
                                End If
                            End If

                            If game.Data.PeopleObj(game.Data.SFObj(i3).People).NationalFileName = "systemgraphics/trans.bmp" Then
                                sprite = game.Data.RegimeObj(game.Data.UnitObj(unitid).Regime).NationalIconSprite
                            Else
                                sprite = game.Data.PeopleObj(game.Data.SFObj(i3).People).NationalSpriteID
                            End If
                            If game.Data.UnitObj(unitid).Historical > -1 Then
                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(unitid).Historical).UsePeopleGfx > -1 Then
                                    sprite = game.Data.PeopleObj(game.Data.HistoricalUnitObj(game.Data.UnitObj(unitid).Historical).UsePeopleGfx).NationalSpriteID
                                End If
                            End If
                            DrawMod.DrawSimple(g, BitmapStore.GetBitmap(sprite, 1), dx + 1, newy1 + 1)

                            AddMouse(New Rectangle(dx, newy1, oc, 72), text1, word2, 99000 + troops.Id(c), -1)
                        End If
                    End If
                End If
            Next

            ' Clipping is reset so the paging buttons and page counter are not cut off by the last
            ' card's clip rectangle.
            g.SetClip(New Rectangle(0, 0, OwnBitmap.Width, OwnBitmap.Height))

            'Page up/down buttons
            If game.EditObj.SubformationListMode = True Then
                Dim pageupx As Boolean
                pageupx = False
                If P > PtSecondary Then
                    newy1 = 38 : dx = w - 40 : dy = 110
                    showname = "▼"
                    pageupx = True
                    word = "Scroll down a page."
                    sfid3 = AddSubPart(New TextButtonPartClass2(2, showname, newy1, word, BackBitmap, dx, dy, False, False, 35, 13, Nothing), dx, dy, newy1, 35, 1)
                End If
                If PtPrime > 0 Then
                    newy1 = 38 : dx = w - 40 : dy = 50
                    pageupx = True
                    showname = "▲"
                    word = "Scroll up a page."
                    sfid2 = AddSubPart(New TextButtonPartClass2(2, showname, newy1, word, BackBitmap, dx, dy, False, False, 35, 13, Nothing), dx, dy, newy1, 35, 1)
                End If
                If pageupx = True Then
                    ' The page counter is centred between the up button (y 50) and the down button
                    ' (y 110).
                    dx = w - 20 : dy = 87
                    ' The page count is the slot count over the page size. P = 19 with 8 per
                    ' page gives Ceiling(2.5) = 3.
                    i1 = Ceiling((P + 1) / perPage)
                    DrawMod.DrawTextColouredBradatroCenter(g, pageNr.ToString & "/" & i1.ToString, game.BradatroFont3, dx, dy, Color.White, False)
                    ' The True argument adds a disabled button at the same spot, so both arrows
                    ' always show once either one is live. These are tracked in sfid3b and sfid2b.
                    If P <= PtSecondary Then
                        newy1 = 38 : dx = w - 40 : dy = 110
                        showname = "▼"
                        pageupx = True
                        word = "Scroll down a page."
                        sfid3b = AddSubPart(New TextButtonPartClass2(2, showname, newy1, word, BackBitmap, dx, dy, True, False, 35, 13, Nothing), dx, dy, newy1, 35, 1)
                    End If
                    If PtPrime <= 0 Then
                        newy1 = 38 : dx = w - 40 : dy = 50
                        pageupx = True
                        showname = "▲"
                        word = "Scroll up a page."
                        sfid2b = AddSubPart(New TextButtonPartClass2(2, showname, newy1, word, BackBitmap, dx, dy, True, False, 35, 13, Nothing), dx, dy, newy1, 35, 1)
                    End If
                End If
            End If
        End If
    End Sub
End Class
