' Paints the troop tab for the unit in game.EditObj.UnitSelected onto the given Graphics, and
' hands over to TroopTab1280 when rule variable 701 is positive. What gets drawn depends on a
' recon level. It is 3 for the unit's own regime, with fog of war off, or in round 0; otherwise it
' comes from GetReconMinusHide, and below 2 nothing is drawn. In grid mode the entries from
' Get8Subformations become up to eight 140 by 100 picture tiles in two rows of four, followed by
' any passengers, and at recon 2 enemy counts are random estimates. In list mode three
' ListSubPartClass lists filter subformations by reinforcement type and people, reading the
' detailnr and detailnr3 selections and storing new part ids in rlistid, rlist3id and rlist2id.
' Tiles and passengers register AddMouse areas whose values identify what was clicked.
Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass


    ''' <summary>
    ''' deltaX and deltaY shift every tile and passenger in grid mode; the list-mode branch ignores
    ''' them. Each call adds mouse areas and sub-parts through AddMouse and AddSubPart as well as
    ''' painting pixels.
    ''' </summary>
    Sub TroopTab(ByVal g As Graphics, Optional ByVal deltaX As Integer = 0, Optional ByVal deltaY As Integer = 0)
        ' A positive rule variable 701 switches to TroopTab1280, and nothing below runs, not even
        ' the viewingtrooptab flag.
        If game.Data.RuleVar(701) > 0 Then
            TroopTab1280(g)
            Exit Sub
        End If
        Dim i1 As Integer
        Dim h1 As Integer
        Dim i As Integer
        Dim i2 As Integer
        Dim spritenr As Integer
        Dim name As String
        Dim picx As Integer
        Dim picy As Integer
        Dim qty As Integer
        Dim planet As Single
        Dim pop1 As Single
        Dim modmin As Single
        Dim modmax As Single
        Dim s1 As String
        Dim s As String
        Dim subf As Integer
        Dim units As Integer
        Dim reinf As Integer
        Dim oSize As SizeF = New SizeF
        Dim j As Integer
        Dim recon As Coordinate
        Dim grspr As Integer
        Dim spritex As Integer
        Dim rect1 As Rectangle
        Dim rect2 As Rectangle
        Dim j2 As Integer
        Dim u As Integer
        Dim effia As Single
        Dim AirRescale As Integer
        Dim unitep As Integer
        Dim stringlistnumber1 As Integer
        Dim stringlist1 As SimpleList
        Dim tempmod As Integer
        Dim tempmod2 As Integer
        Dim maxnumbers As Integer
        Dim stringl As Integer
        Dim stringname As String
        Dim smallpicpos As Integer
        Dim stacktroops As SimpleList
        Dim colR As Single
        Dim colG As Single
        Dim colB As Single
        Dim colR2 As Single
        Dim colG2 As Single
        Dim colB2 As Single
        Dim bitmap1 As Bitmap

        ' Every lookup below is keyed on this unit index, and the method does not check it against
        ' -1, so a unit must be selected before it is called.
        Dim unum As Integer = game.EditObj.UnitSelected

        ' Or here does not short-circuit, so all three conditions are evaluated. Own units, fog of
        ' war off or round 0 give full recon 3 without asking GetReconMinusHide. Otherwise the
        ' returned x is the recon level, and its y feeds the quantity estimate further down.
        If game.Data.UnitObj(unum).Regime = game.Data.Turn Or Not game.Data.FOWOn Or game.Data.Round = 0 Then
            recon.x = 3
        Else
            recon = game.HandyFunctionsObj.GetReconMinusHide(unum, game.Data.Turn, False)
        End If


        ' This is set before the recon check, so the flag is raised even when recon is too low for
        ' anything to be drawn.
        viewingtrooptab = True


        ' These quality settings stay on g after the method returns, and they govern the scaled
        ' sprite draws below.
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic

        ' Level 2 shows the tiles with estimated counts. Only level 3 adds EP, combat modifiers
        ' and airfield penalties.
        If recon.x >= 2 Then 'from here, only if can see unit's composition


            ' The code uses Data1 as the tile slot, Id as the subformation, Data2 as a draw flag
            ' and Data4 as the count for group entries. Data3 picks the caption: 0 is the type's
            ' own name, 1 is a text indexed by ReinforcementType, and any other value is a text
            ' indexed by UnitGroup.
            Dim templist1 As SimpleList = game.HandyFunctionsObj.Get8Subformations(unum, 0, False)
            'draw subformations

            i1 = -1


            ' Grid mode is used whenever SubformationListMode is off, or when everything fits.
            ' SFCount and PassengerCounter are last indices, so the test means subformations plus
            ' passengers total at most 8. Example: SFCount 4 and PassengerCounter 2 give 5 + 2 = 7
            ' < 8, eight tiles, so grid mode. i1 starts at -1, meaning no slot seen yet.
            If game.EditObj.SubformationListMode = False Or game.Data.UnitObj(unum).SFCount + 1 + game.Data.UnitObj(unum).PassengerCounter < 8 Then
                ' Tile origin: the 1024-wide layout is centred in the window width w and then
                ' moved 440 right. Each slot recomputes this below.
                picx = CInt((w - 1024) / 2)
                picx = picx + 440
                picx = picx + deltaX

                ' This flags interior entries only, and only when the slot is strictly above the
                ' previous entry's and strictly below the next one's, so an entry sharing a slot
                ' with a neighbour is not flagged here. Example: slots 0,1,1,2 flag neither middle
                ' entry. The first and last entries keep whatever Data2 Get8Subformations gave
                ' them. The loop stops at Counter-1 so that j+1 stays in range.
                For j = 1 To templist1.Counter - 1
                    If templist1.Data1(j) > templist1.Data1(j - 1) And templist1.Data1(j) < templist1.Data1(j + 1) Then
                        templist1.Data2(j) = 1
                    End If
                Next

                ' Only flagged entries become tiles; every other entry is skipped entirely.
                For j = 0 To templist1.Counter
                    If templist1.Data2(j) = 1 Then
                        i = templist1.Data1(j)
                        ' i1 is updated before the slot-range test, so a flagged slot of 8 or more
                        ' still pushes the passengers further along.
                        If i > i1 Then
                            i1 = i
                        End If
                        ' Slots 0-3 form the top row at y 5 and slots 4-7 the bottom row at y 110.
                        ' Columns are 145 pixels apart: a 140-pixel tile plus a 5-pixel gap.
                        ' Example: slot 5 lands one column right of the origin at y 110.
                        If i < 8 Then
                            picx = CInt((w - 1024) / 2)
                            picx = picx + 440 + deltaX
                            If i <= 3 Then
                                picx = picx + i * 145
                                picy = 5 + deltaY
                            Else
                                picx = picx + (i - 4) * 145
                                picy = 110 + deltaY
                            End If
                            ' reinf holds the subformation's People index here, and it selects the
                            ' people sprites below.
                            subf = templist1.Id(j)
                            units = game.Data.SFObj(subf).Type
                            reinf = game.Data.SFObj(subf).People
                            ' The type's default picture can be replaced by an extra sprite whose
                            ' code matches the regime's ExtraGraphicUse. The people's
                            ' ExtraGraphicUse is tried only when the regime's is -1. If several
                            ' extra codes match, the last one wins.
                            spritenr = game.Data.SFTypeObj(units).PicSpriteID
                            If game.Data.RegimeObj(game.Data.UnitObj(unum).Regime).ExtraGraphicUse > -1 Then
                                For u = 0 To game.Data.SFTypeObj(units).ExtraCounter
                                    If game.Data.SFTypeObj(units).ExtraCode(u) = game.Data.RegimeObj(game.Data.UnitObj(unum).Regime).ExtraGraphicUse Then spritenr = game.Data.SFTypeObj(units).ExtraPicSpriteID(u)
                                Next
                            ElseIf game.Data.PeopleObj(reinf).ExtraGraphicUse > -1 Then
                                For u = 0 To game.Data.SFTypeObj(units).ExtraCounter
                                    If game.Data.SFTypeObj(units).ExtraCode(u) = game.Data.PeopleObj(reinf).ExtraGraphicUse Then spritenr = game.Data.SFTypeObj(units).ExtraPicSpriteID(u)
                                Next
                            End If
                            ' qty starts as the raw Qty. Below it may be distorted by fog,
                            ' multiplied by Ratio or replaced by a group count.
                            qty = game.Data.SFObj(subf).Qty
                            ' Counts are altered only for foreign units, at recon 2, with fog of
                            ' war on. Recon 3 shows the true quantity.
                            If recon.x < 3 Then
                                If game.Data.FOWOn = True And game.Data.UnitObj(unum).Regime <> game.Data.Turn Then
                                    game.HandyFunctionsObj.RandomizeForUnit(unum, i)
                                    If recon.x = 2 Then
                                        game.HandyFunctionsObj.RandomizeForUnit(unum, i)
                                        ' planet is recon.y as a fraction of RuleVar(56) minus
                                        ' RuleVar(55), and the factor pop1 lies in [planet, 2 -
                                        ' planet), centred on 1. Example: recon.y 30 over a range
                                        ' of 60 gives planet 0.5, so a true qty of 10 shows as Int
                                        ' of 5 up to just under 15, that is 5 to 14. planet 1
                                        ' makes the factor exactly 1.
                                        planet = recon.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
                                        modmin = 1 - planet
                                        modmax = 2 * modmin
                                        pop1 = Rnd() * modmax + planet
                                        qty = Int(pop1 * qty)
                                        ' Int truncates, so a small count can fall to 0; this
                                        ' clamp keeps at least one shown.
                                        If qty < 1 Then qty = 1
                                        ' Randomize() with no argument reseeds VB's generator from
                                        ' the system timer once the estimate is taken.
                                        Randomize()
                                    End If
                                End If
                            End If
                            ' For a single type the shown count is Qty times Ratio when Ratio is
                            ' above 0. The extra-name override follows the sprite rule above
                            ' (regime first, then people, last match wins), but it applies only
                            ' when ModelID is 0 or less.
                            If templist1.Data3(j) = 0 Then
                                If game.Data.SFTypeObj(units).Ratio > 0 Then
                                    qty = qty * game.Data.SFTypeObj(units).Ratio
                                End If
                                s1 = game.Data.SFTypeObj(units).Name
                                If game.Data.SFTypeObj(units).ModelID <= 0 Then
                                    If game.Data.RegimeObj(game.Data.UnitObj(unum).Regime).ExtraGraphicUse > -1 Then
                                        For u = 0 To game.Data.SFTypeObj(units).ExtraCounter
                                            If game.Data.SFTypeObj(units).ExtraCode(u) = game.Data.RegimeObj(game.Data.UnitObj(unum).Regime).ExtraGraphicUse Then s1 = game.Data.SFTypeObj(units).ExtraName(u)
                                        Next
                                    ElseIf game.Data.PeopleObj(game.Data.SFObj(subf).People).ExtraGraphicUse > -1 Then
                                        For u = 0 To game.Data.SFTypeObj(units).ExtraCounter
                                            If game.Data.SFTypeObj(units).ExtraCode(u) = game.Data.PeopleObj(game.Data.SFObj(subf).People).ExtraGraphicUse Then s1 = game.Data.SFTypeObj(units).ExtraName(u)
                                        Next
                                    End If
                                End If
                            ElseIf templist1.Data3(j) = 1 Then
                                ' Group entries take their caption from TempString and their count
                                ' from Data4. Data4 replaces the qty computed above, including any
                                ' fog estimate, and gets no Ratio multiplication.
                                s1 = game.Data.TempString(game.Data.SFTypeObj(units).ReinforcementType + 750)
                                qty = templist1.Data4(j)
                            Else
                                s1 = game.Data.TempString(game.Data.SFTypeObj(units).UnitGroup + 400)
                                qty = templist1.Data4(j)
                            End If
                            ' Captions longer than 20 characters become the first 20 plus a dot,
                            ' 21 characters in total.
                            If s1.Length > 20 Then
                                s1 = Left(s1, 20) + "."
                            End If

                            ' With rule variable 845 above 0, the tile is built from layered
                            ' sideways pictures, background first and foreground last. Each layer
                            ' goes into the 140 by 80 area under the 20-pixel title bar. Otherwise
                            ' the Else branch draws the single picture chosen above.
                            If game.Data.RuleVar(845) > 0 Then
                                ' Theater 2 uses only layer 1 of the landscape given by rule
                                ' variable 848. Theater 1 uses layers 1 and 2 of rule variable
                                ' 872's landscape. Anything else uses layers 1 and 2 of the
                                ' selected hex's landscape, at that hex's sprite variant.
                                If game.Data.SFTypeObj(units).Theater = 2 And game.Data.RuleVar(848) > 0 Then
                                    spritenr = game.Data.LandscapeTypeObj(game.Data.RuleVar(848)).SidewaysSPriteID1(0)
                                    bitmap1 = BitmapStore.GetBitmap(spritenr, 0)
                                    rect2 = New Rectangle(0, 0, BitmapStore.GetWidth(spritenr, 0), BitmapStore.Getheight(spritenr, 0))
                                    rect1 = New Rectangle(picx, picy + 20, 140, 80)
                                    DrawMod.DrawSimplePart2(g, bitmap1, rect2, rect1)
                                ElseIf game.Data.SFTypeObj(units).Theater = 1 And game.Data.RuleVar(872) > 0 Then
                                    spritenr = game.Data.LandscapeTypeObj(game.Data.RuleVar(872)).SidewaysSPriteID1(0)
                                    bitmap1 = BitmapStore.GetBitmap(spritenr, 0)
                                    rect2 = New Rectangle(0, 0, BitmapStore.GetWidth(spritenr, 0), BitmapStore.Getheight(spritenr, 0))
                                    rect1 = New Rectangle(picx, picy + 20, 140, 80)
                                    DrawMod.DrawSimplePart2(g, bitmap1, rect2, rect1)
                                    spritenr = game.Data.LandscapeTypeObj(game.Data.RuleVar(872)).SidewaysSPriteID2(0)
                                    bitmap1 = BitmapStore.GetBitmap(spritenr, 0)
                                    rect2 = New Rectangle(0, 0, BitmapStore.GetWidth(spritenr, 0), BitmapStore.Getheight(spritenr, 0))
                                    rect1 = New Rectangle(picx, picy + 20, 140, 80)
                                    DrawMod.DrawSimplePart2(g, bitmap1, rect2, rect1)
                                Else
                                    ' The hex comes from game.SelectX and game.SelectY, not from
                                    ' the unit's own X and Y.
                                    h1 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType
                                    spritex = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr
                                    spritenr = game.Data.LandscapeTypeObj(h1).SidewaysSPriteID1(spritex)
                                    bitmap1 = BitmapStore.GetBitmap(spritenr, 0)
                                    rect2 = New Rectangle(0, 0, BitmapStore.GetWidth(spritenr, 0), BitmapStore.Getheight(spritenr, 0))
                                    rect1 = New Rectangle(picx, picy + 20, 140, 80)
                                    DrawMod.DrawSimplePart2(g, bitmap1, rect2, rect1)
                                    spritenr = game.Data.LandscapeTypeObj(h1).SidewaysSPriteID2(spritex)
                                    bitmap1 = BitmapStore.GetBitmap(spritenr, 0)
                                    rect2 = New Rectangle(0, 0, BitmapStore.GetWidth(spritenr, 0), BitmapStore.Getheight(spritenr, 0))
                                    rect1 = New Rectangle(picx, picy + 20, 140, 80)
                                    DrawMod.DrawSimplePart2(g, bitmap1, rect2, rect1)
                                End If

                                ' UsePeopleGraphics 2 draws landscape layer 3 first, except for
                                ' theater 2 with rule variable 848 set. It then draws the people's
                                ' sideways sprite, and finally the type's sideways sprite on top.
                                If game.Data.SFTypeObj(units).UsePeopleGraphics = 2 Then
                                    If game.Data.SFTypeObj(units).Theater = 2 And game.Data.RuleVar(848) > 0 Then
                                    ElseIf game.Data.SFTypeObj(units).Theater = 1 And game.Data.RuleVar(872) > 0 Then
                                        spritenr = game.Data.LandscapeTypeObj(game.Data.RuleVar(872)).SidewaysSPriteID3(0)
                                        bitmap1 = BitmapStore.GetBitmap(spritenr, 0)
                                        rect2 = New Rectangle(0, 0, BitmapStore.GetWidth(spritenr, 0), BitmapStore.Getheight(spritenr, 0))
                                        rect1 = New Rectangle(picx, picy + 20, 140, 80)
                                        DrawMod.DrawSimplePart2(g, bitmap1, rect2, rect1)
                                    Else
                                        h1 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType
                                        spritex = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr
                                        spritenr = game.Data.LandscapeTypeObj(h1).SidewaysSPriteID3(spritex)
                                        bitmap1 = BitmapStore.GetBitmap(spritenr, 0)
                                        rect2 = New Rectangle(0, 0, BitmapStore.GetWidth(spritenr, 0), BitmapStore.Getheight(spritenr, 0))
                                        rect1 = New Rectangle(picx, picy + 20, 140, 80)
                                        DrawMod.DrawSimplePart2(g, bitmap1, rect2, rect1)
                                    End If

                                    ' A historical unit whose UsePeopleGfx is 0 or more swaps in
                                    ' that people's SidewaysSpriteID. The same override recurs for
                                    ' every people layer below and for the flag.
                                    spritenr = game.Data.PeopleObj(reinf).SidewaysSpriteID
                                    If game.Data.UnitObj(unum).Historical > -1 Then
                                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(unum).Historical).UsePeopleGfx > -1 Then
                                            spritenr = game.Data.PeopleObj(game.Data.HistoricalUnitObj(game.Data.UnitObj(unum).Historical).UsePeopleGfx).SidewaysSpriteID
                                        End If
                                    End If
                                    rect1 = New Rectangle(0, 0, 140, 80)
                                    ' Rule variable 846 trims that many columns off the left of
                                    ' the 140 by 80 source. The destination has the same width and
                                    ' starts at picx, so the picture shifts left without scaling.
                                    ' Example: 20 maps source columns 20-139 onto picx to
                                    ' picx+119.
                                    If game.Data.RuleVar(846) > 0 Then
                                        rect1.X = rect1.X + game.Data.RuleVar(846)
                                        rect1.Width = rect1.Width - game.Data.RuleVar(846)
                                    End If
                                    bitmap1 = BitmapStore.GetBitmap(spritenr, 0)
                                    rect2 = rect1
                                    rect1 = New Rectangle(picx, picy + 20, rect1.Width, rect1.Height)
                                    DrawMod.DrawSimplePart2(g, bitmap1, rect2, rect1)

                                    spritenr = game.Data.SFTypeObj(units).SidewaysSpriteID
                                    bitmap1 = BitmapStore.GetBitmap(spritenr, 0)
                                    ' Rule variable 849 lowers the type sprite by that many
                                    ' pixels. The source loses that many bottom rows, and the
                                    ' destination starts the same amount lower. Example: 10 on an
                                    ' 80-high sprite draws rows 0-69 at picy+30 to picy+99.
                                    rect2 = New Rectangle(0, 0, BitmapStore.GetWidth(spritenr, 0), BitmapStore.Getheight(spritenr, 0) - game.Data.RuleVar(849))
                                    rect1 = New Rectangle(picx, picy + 20 + game.Data.RuleVar(849), 140, 80 - game.Data.RuleVar(849))
                                    DrawMod.DrawSimplePart2(g, bitmap1, rect2, rect1)
                                End If

                                ' UsePeopleGraphics 1 reverses the order. The type sprite is drawn
                                ' first, then landscape layer 3, then people layers 2, 1, 3 and 4
                                ' over both.
                                If game.Data.SFTypeObj(units).UsePeopleGraphics = 1 Then
                                    spritenr = game.Data.SFTypeObj(units).SidewaysSpriteID
                                    bitmap1 = BitmapStore.GetBitmap(spritenr, 0)
                                    rect2 = New Rectangle(0, 0, BitmapStore.GetWidth(spritenr, 0), BitmapStore.Getheight(spritenr, 0))
                                    rect1 = New Rectangle(picx, picy + 20, 140, 80)
                                    DrawMod.DrawSimplePart2(g, bitmap1, rect2, rect1)

                                    If game.Data.SFTypeObj(units).Theater = 2 And game.Data.RuleVar(848) > 0 Then
                                    ElseIf game.Data.SFTypeObj(units).Theater = 1 And game.Data.RuleVar(872) > 0 Then
                                        spritenr = game.Data.LandscapeTypeObj(game.Data.RuleVar(872)).SidewaysSPriteID3(0)
                                        bitmap1 = BitmapStore.GetBitmap(spritenr, 0)
                                        rect2 = New Rectangle(0, 0, BitmapStore.GetWidth(spritenr, 0), BitmapStore.Getheight(spritenr, 0))
                                        rect1 = New Rectangle(picx, picy + 20, 140, 80)
                                        DrawMod.DrawSimplePart2(g, bitmap1, rect2, rect1)
                                    Else
                                        h1 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType
                                        spritex = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr
                                        spritenr = game.Data.LandscapeTypeObj(h1).SidewaysSPriteID3(spritex)
                                        bitmap1 = BitmapStore.GetBitmap(spritenr, 0)
                                        rect2 = New Rectangle(0, 0, BitmapStore.GetWidth(spritenr, 0), BitmapStore.Getheight(spritenr, 0))
                                        rect1 = New Rectangle(picx, picy + 20, 140, 80)
                                        DrawMod.DrawSimplePart2(g, bitmap1, rect2, rect1)
                                    End If

                                    ' Optional people layers 2, 3 and 4 are drawn only when their
                                    ' sprite id is above 0. This check is made before the
                                    ' historical override is applied.
                                    spritenr = game.Data.PeopleObj(reinf).SidewaysSpriteID2
                                    If spritenr > 0 Then
                                        If game.Data.UnitObj(unum).Historical > -1 Then
                                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(unum).Historical).UsePeopleGfx > -1 Then
                                                spritenr = game.Data.PeopleObj(game.Data.HistoricalUnitObj(game.Data.UnitObj(unum).Historical).UsePeopleGfx).SidewaysSpriteID
                                            End If
                                        End If
                                        rect1 = New Rectangle(0, 0, 140, 80)
                                        If game.Data.RuleVar(846) > 0 Then
                                            rect1.X = rect1.X + game.Data.RuleVar(846)
                                            rect1.Width = rect1.Width - game.Data.RuleVar(846)
                                        End If
                                        ' Regime RGB bytes are scaled to 0-1 for the tint: Red 255
                                        ' gives 1.0, and 128 gives about 0.5. Layers 2 and 3 are
                                        ' tinted this way; layers 1 and 4 are drawn untinted.
                                        colR = game.Data.RegimeObj(game.Data.UnitObj(unum).Regime).Red / 255
                                        colG = game.Data.RegimeObj(game.Data.UnitObj(unum).Regime).Green / 255
                                        colB = game.Data.RegimeObj(game.Data.UnitObj(unum).Regime).Blue / 255

                                        bitmap1 = BitmapStore.GetBitmap(spritenr, 0)
                                        rect2 = rect1
                                        rect1 = New Rectangle(picx, picy + 20, rect1.Width, rect1.Height)
                                        DrawMod.DrawSimplePart2ColouredNew(g, bitmap1, rect2, rect1, colR, colG, colB, 1)
                                    End If

                                    spritenr = game.Data.PeopleObj(reinf).SidewaysSpriteID
                                    If game.Data.UnitObj(unum).Historical > -1 Then
                                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(unum).Historical).UsePeopleGfx > -1 Then
                                            spritenr = game.Data.PeopleObj(game.Data.HistoricalUnitObj(game.Data.UnitObj(unum).Historical).UsePeopleGfx).SidewaysSpriteID
                                        End If
                                    End If
                                    rect1 = New Rectangle(0, 0, 140, 80)
                                    If game.Data.RuleVar(846) > 0 Then
                                        rect1.X = rect1.X + game.Data.RuleVar(846)
                                        rect1.Width = rect1.Width - game.Data.RuleVar(846)
                                    End If

                                    bitmap1 = BitmapStore.GetBitmap(spritenr, 0)
                                    rect2 = rect1
                                    rect1 = New Rectangle(picx, picy + 20, rect1.Width, rect1.Height)
                                    DrawMod.DrawSimplePart2(g, bitmap1, rect2, rect1)

                                    spritenr = game.Data.PeopleObj(reinf).SidewaysSpriteID3
                                    If spritenr > 0 Then
                                        If game.Data.UnitObj(unum).Historical > -1 Then
                                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(unum).Historical).UsePeopleGfx > -1 Then
                                                spritenr = game.Data.PeopleObj(game.Data.HistoricalUnitObj(game.Data.UnitObj(unum).Historical).UsePeopleGfx).SidewaysSpriteID
                                            End If
                                        End If
                                        rect1 = New Rectangle(0, 0, 140, 80)
                                        If game.Data.RuleVar(846) > 0 Then
                                            rect1.X = rect1.X + game.Data.RuleVar(846)
                                            rect1.Width = rect1.Width - game.Data.RuleVar(846)
                                        End If
                                        colR2 = game.Data.RegimeObj(game.Data.UnitObj(unum).Regime).Red / 255
                                        colG2 = game.Data.RegimeObj(game.Data.UnitObj(unum).Regime).Green / 255
                                        colB2 = game.Data.RegimeObj(game.Data.UnitObj(unum).Regime).Blue / 255
                                        bitmap1 = BitmapStore.GetBitmap(spritenr, 0)
                                        rect2 = rect1
                                        rect1 = New Rectangle(picx, picy + 20, rect1.Width, rect1.Height)
                                        DrawMod.DrawSimplePart2ColouredNew(g, bitmap1, rect2, rect1, colR2, colG2, colB2, 1)
                                    End If

                                    spritenr = game.Data.PeopleObj(reinf).SidewaysSpriteID4
                                    If spritenr > 0 Then
                                        If game.Data.UnitObj(unum).Historical > -1 Then
                                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(unum).Historical).UsePeopleGfx > -1 Then
                                                spritenr = game.Data.PeopleObj(game.Data.HistoricalUnitObj(game.Data.UnitObj(unum).Historical).UsePeopleGfx).SidewaysSpriteID
                                            End If
                                        End If
                                        rect1 = New Rectangle(0, 0, 140, 80)
                                        If game.Data.RuleVar(846) > 0 Then
                                            rect1.X = rect1.X + game.Data.RuleVar(846)
                                            rect1.Width = rect1.Width - game.Data.RuleVar(846)
                                        End If

                                        bitmap1 = BitmapStore.GetBitmap(spritenr, 0)
                                        rect2 = rect1
                                        rect1 = New Rectangle(picx, picy + 20, rect1.Width, rect1.Height)
                                        DrawMod.DrawSimplePart2(g, bitmap1, rect2, rect1)
                                    End If

                                    ' With rule variable 414 set, small pictures come from a
                                    ' string list. In each row, column 0 is an SFTypeVar index (0
                                    ' or non-numeric text skips the row) and column 1 is the value
                                    ' it must equal. Columns 2 and 3 are the name and the number
                                    ' passed to FindSmallPic.
                                    If game.Data.RuleVar(414) > 0 Then
                                        ' GetStringListByID returns the list index as text. Val
                                        ' converts it and gives 0 for non-numeric text.
                                        stringlistnumber1 = Val(game.HandyFunctionsObj.GetStringListByID(game.Data.RuleVar(414)))
                                        stringlist1 = New SimpleList
                                        For h1 = 0 To game.Data.StringListObj(stringlistnumber1).Length
                                            tempmod = Val(game.Data.StringListObj(stringlistnumber1).Data(h1, 0))
                                            tempmod2 = Val(game.Data.StringListObj(stringlistnumber1).Data(h1, 1))
                                            If tempmod > 0 Then
                                                If game.Data.SFTypeObj(units).SFTypeVar(tempmod) = tempmod2 Then
                                                    stringname = game.Data.StringListObj(stringlistnumber1).Data(h1, 2)
                                                    maxnumbers = Val(game.Data.StringListObj(stringlistnumber1).Data(h1, 3))

                                                    grspr = game.Data.FindSmallPic(maxnumbers, stringname)
                                                    If grspr > -1 Then
                                                        spritex = BitmapStore.GetWidth(game.Data.SmallPicNr(grspr), 0)
                                                        ' A picture is kept only when its width is above 0.
                                                        ' The width is stored as the entry's weight and
                                                        ' later used as the step to the next picture.
                                                        If spritex > 0 Then
                                                            stringlist1.Add(game.Data.SmallPicNr(grspr), spritex, 0, 0, 0, 0, 0, True, False)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Next
                                        ' After Sort the pictures are drawn in a row starting at
                                        ' picx+4, at picy+68, each advancing by its own width.
                                        ' Example: widths 12 and 16 put the first picture at +4
                                        ' and the second at +16.
                                        If stringlist1.Counter > -1 Then
                                            stringlist1.Sort()
                                            smallpicpos = 4
                                            For h1 = 0 To stringlist1.Counter
                                                bitmap1 = BitmapStore.GetBitmap(stringlist1.Id(h1), 0)
                                                DrawMod.DrawSimple(g, bitmap1, picx + smallpicpos, picy + 68)
                                                smallpicpos = smallpicpos + stringlist1.Weight(h1)
                                            Next
                                        End If
                                    End If
                                End If

                                ' UsePeopleGraphics 0 draws the type sprite with landscape layer 3
                                ' in front of it. Any other value leaves only the background.
                                If game.Data.SFTypeObj(units).UsePeopleGraphics = 0 Then
                                    spritenr = game.Data.SFTypeObj(units).SidewaysSpriteID
                                    bitmap1 = BitmapStore.GetBitmap(spritenr, 0)
                                    rect2 = New Rectangle(0, 0, BitmapStore.GetWidth(spritenr, 0), BitmapStore.Getheight(spritenr, 0))
                                    rect1 = New Rectangle(picx, picy + 20, 140, 80)
                                    DrawMod.DrawSimplePart2(g, bitmap1, rect2, rect1)

                                    If game.Data.SFTypeObj(units).Theater = 2 And game.Data.RuleVar(848) > 0 Then
                                    ElseIf game.Data.SFTypeObj(units).Theater = 1 And game.Data.RuleVar(872) > 0 Then
                                        spritenr = game.Data.LandscapeTypeObj(game.Data.RuleVar(872)).SidewaysSPriteID3(0)
                                        bitmap1 = BitmapStore.GetBitmap(spritenr, 0)
                                        rect2 = New Rectangle(0, 0, BitmapStore.GetWidth(spritenr, 0), BitmapStore.Getheight(spritenr, 0))
                                        rect1 = New Rectangle(picx, picy + 20, 140, 80)
                                        DrawMod.DrawSimplePart2(g, bitmap1, rect2, rect1)
                                    Else
                                        h1 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType
                                        spritex = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr
                                        spritenr = game.Data.LandscapeTypeObj(h1).SidewaysSPriteID3(spritex)
                                        bitmap1 = BitmapStore.GetBitmap(spritenr, 0)
                                        rect2 = New Rectangle(0, 0, BitmapStore.GetWidth(spritenr, 0), BitmapStore.Getheight(spritenr, 0))
                                        rect1 = New Rectangle(picx, picy + 20, 140, 80)
                                        DrawMod.DrawSimplePart2(g, bitmap1, rect2, rect1)
                                    End If
                                End If
                            Else 'if units do not have unique sprites next to eachother but display in a stack
                                ' Without layering, the PicSpriteID chosen above, including any
                                ' extra-graphic override, is stretched from its full size into the
                                ' 140 by 80 area.
                                bitmap1 = BitmapStore.GetBitmap(spritenr, 0)
                                rect2 = New Rectangle(0, 0, BitmapStore.GetWidth(spritenr, 0), BitmapStore.Getheight(spritenr, 0))
                                rect1 = New Rectangle(picx, picy + 20, 140, 80)
                                DrawMod.DrawSimplePart2(g, bitmap1, rect2, rect1)
                            End If
                            ' Decoration shared by both paths: a 20-pixel title bar and a fade
                            ' from transparent to BradatroCol3 under the count at the bottom
                            ' right. A 141 by 101 frame is then drawn over everything so far.
                            DrawMod.DrawBlockGradient2(g, picx, picy, 140, 20, game.BradatroCol3, game.BradatroCol2)
                            DrawMod.DrawBlockGradient2(g, picx + 88, picy + 84, 52, 16, Color.FromArgb(0, game.BradatroCol3.R, game.BradatroCol3.G, game.BradatroCol3.B), game.BradatroCol3)
                            DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, picx, picy, 141, 101, -1, -1)

                            ' Str puts a leading space before non-negative numbers, and Trim
                            ' removes it. The text is right-aligned to the tile's right edge by
                            ' subtracting its measured width.
                            s = "x " + Trim(Str(qty))
                            oSize = g.MeasureString(s, game.BradatroFont16)
                            DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont16, picx + 140 - oSize.Width, picy + 82, Color.White, False)

                            If recon.x = 3 Then
                                'show unit EP and combat modifiers only if has full recon
                                unitep = game.HandyFunctionsObj.GetUnitEP(unum)
                                ' GetUnitEP is computed for the whole unit, so the same number
                                ' appears on every tile whose type has EP above 0.
                                If game.Data.SFTypeObj(game.Data.SFObj(subf).Type).EP > 0 Then
                                    DrawMod.DrawBlockGradient2(g, picx + 0, picy + 84, 52, 16, Color.FromArgb(0, game.BradatroCol3.R, game.BradatroCol3.G, game.BradatroCol3.B), game.BradatroCol3)
                                    DrawMod.DrawTextColouredBradatro(g, Trim(Str(unitep)) + " EP", game.BradatroFont16, picx + 0, picy + 82, Color.White, False)
                                End If

                                ' Positive modifiers get an explicit + because Str gives none;
                                ' negative ones already carry the minus sign. A modifier of 0
                                ' shows no badge. Offence sits at the left in red and defence at
                                ' the right in blue.
                                If game.Data.SFObj(subf).OffMod > 0 Then
                                    s = "+" + Trim(Str(game.Data.SFObj(subf).OffMod)) + "%"
                                    DrawMod.DrawBlockGradient2(g, picx + 5, picy + 22, 40, 16, Color.Red, Color.DarkRed)
                                    DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont4, picx + 5, picy + 20, Color.White, False)
                                ElseIf game.Data.SFObj(subf).OffMod < 0 Then
                                    s = Trim(Str(game.Data.SFObj(subf).OffMod)) + "%"
                                    DrawMod.DrawBlockGradient2(g, picx + 5, picy + 22, 40, 16, Color.Red, Color.DarkRed)
                                    DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont4, picx + 5, picy + 20, Color.White, False)
                                End If

                                If game.Data.SFObj(subf).DefMod > 0 Then
                                    s = "+" + Trim(Str(game.Data.SFObj(subf).DefMod)) + "%"
                                    DrawMod.DrawBlockGradient2(g, picx + 95, picy + 22, 40, 16, Color.Blue, Color.DarkBlue)
                                    DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont4, picx + 95, picy + 20, Color.White, False)
                                ElseIf game.Data.SFObj(subf).DefMod < 0 Then
                                    s = Trim(Str(game.Data.SFObj(subf).DefMod)) + "%"
                                    DrawMod.DrawBlockGradient2(g, picx + 95, picy + 22, 40, 16, Color.Blue, Color.DarkBlue)
                                    DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont4, picx + 95, picy + 20, Color.White, False)
                                End If


                                ' Air subformations (theater 2) show a penalty when the airfield
                                ' stack modifier m at the unit's hex is below 1. Efficiency is
                                ' 0.33 + 0.66m, shown as its shortfall from 100%. Example: m 0.5
                                ' gives 0.66, and CInt(100 - 66) = 34 is drawn as -34%. m 0 gives
                                ' -67%.
                                If game.Data.SFTypeObj(game.Data.SFObj(subf).Type).Theater = 2 Then
                                    If game.HandyFunctionsObj.GetAirFieldStackModifier(game.Data.UnitObj(unum).X, game.Data.UnitObj(unum).Y, -1) < 1 Then
                                        effia = 0.33 + 0.66 * game.HandyFunctionsObj.GetAirFieldStackModifier(game.Data.UnitObj(unum).X, game.Data.UnitObj(unum).Y, -1)
                                    Else
                                        effia = 1
                                    End If
                                    If effia < 1 Then
                                        AirRescale = 0 - CInt(100 - 100 * effia)
                                        DrawMod.DrawBlockGradient2(g, picx + 10, picy + 75, 41, 15, Color.DarkGreen, Color.Black)
                                        s = Trim(Str(AirRescale)) + "%"

                                        DrawMod.DrawTextPridania(g, s, game.BradatroFont4, picx + 11, picy + 73, game.PridaniaColor1, game.PridaniaColor1Shade)
                                    End If
                                End If
                            End If

                            ' The caption is uppercased before measuring so the width matches the
                            ' drawn text. It ends at picx+122, which leaves room for the flag
                            ' drawn at picx+124.
                            s1 = UCase(s1)
                            oSize = g.MeasureString(s1, game.BradatroFont5)
                            DrawMod.DrawTextColouredBradatro(g, s1, game.BradatroFont5, picx + 122 - oSize.Width, picy + 5, Color.White, False)
                            ' People whose NationalFileName is this path fall back to the regime's
                            ' national icon. A historical people override wins over both.
                            If game.Data.PeopleObj(game.Data.SFObj(subf).People).NationalFileName = "systemgraphics/trans.bmp" Then
                                grspr = game.Data.RegimeObj(game.Data.UnitObj(unum).Regime).NationalIconSprite
                            Else
                                grspr = game.Data.PeopleObj(game.Data.SFObj(subf).People).NationalSpriteID
                            End If
                            If game.Data.UnitObj(unum).Historical > -1 Then
                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(unum).Historical).UsePeopleGfx > -1 Then
                                    grspr = game.Data.PeopleObj(game.Data.HistoricalUnitObj(game.Data.UnitObj(unum).Historical).UsePeopleGfx).NationalSpriteID
                                End If
                            End If

                            bitmap1 = BitmapStore.GetBitmap(grspr, 1)
                            DrawMod.DrawSimple(g, bitmap1, picx + 124, picy + 3)

                            ' The click value is 99000 plus the subformation id, which keeps tile
                            ' values apart from passenger values (9999000 plus slot).
                            AddMouse(New Rectangle(picx, picy, 140, 100), "TROOPS", "Click for detailed info on selected troops", 0 + 99000 + templist1.Id(j), -1)
                        End If
                    End If
                Next


                ' Passengers use their own test rather than recon. They show for allied or own
                ' units, with fog of war off, or in round 0. Other units' passengers stay hidden
                ' even at full recon.
                If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.UnitObj(unum).Regime, False) Or Not game.Data.FOWOn Or game.Data.Round = 0 Then
                    If game.Data.UnitObj(unum).PassengerCounter > -1 Then
                        For j = 0 To game.Data.UnitObj(unum).PassengerCounter
                            ' Passengers fill the slots after the highest flagged one. Example: i1
                            ' of 2 puts the first passenger at slot 3 (top row, right) and the
                            ' second at slot 4 (bottom row, left). With no flagged entries,
                            ' passengers start at slot 0.
                            j2 = j + i1 + 1
                            u = game.Data.UnitObj(unum).PassengerList(j)
                            picx = CInt((w - 1024) / 2)
                            picx = picx + 440 + deltaX
                            If j2 <= 3 Then
                                picx = picx + j2 * 145
                                picy = 5 + deltaY
                            Else
                                picx = picx + (j2 - 4) * 145
                                picy = 110 + deltaY
                            End If

                            DrawMod.DrawBlockGradient2(g, picx, picy, 140, 20, game.BradatroCol3, game.BradatroCol2)
                            DrawMod.DrawBlockGradient2(g, picx + 88, picy + 84, 52, 16, Color.FromArgb(0, game.BradatroCol3.R, game.BradatroCol3.G, game.BradatroCol3.B), game.BradatroCol3)
                            ' EditObj.SFSelected is compared with the tile slot number here. A
                            ' match gets a translucent red fill and a 2-pixel red border.
                            If game.EditObj.SFSelected = j2 Then
                                DrawMod.DrawBlockGradient2(g, picx + 2, picy + 22, 136, 74, Color.FromArgb(128, 255, 0, 0), Color.FromArgb(32, 255, 0, 0))
                                DrawMod.DrawRectangle(g, picx + 2, picy + 22, 136, 74, 255, 0, 0, 200, 2)
                            End If

                            game.CustomBitmapObj.DrawUnitBig(u, False, g, picx + 12, picy + 23, False, -1, -1, -1, False)
                            DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, picx, picy, 141, 101, -1, -1)

                            ' The lowest AP value is centred on picx+114, the middle of the
                            ' 32-pixel-wide area at picx+98 that the AP icon and its mouse area
                            ' use.
                            name = Trim(Str(game.HandyFunctionsObj.GetLowestAp(u, False)))
                            oSize = g.MeasureString(name, game.BradatroFont8b)
                            DrawMod.DrawTextColouredBradatro(g, name, game.BradatroFont8b, picx + 98 + 16 - oSize.Width / 2, picy + 56, Color.White, False)
                            bitmap1 = BitmapStore.GetBitmap(game.ICONAP1, 0)
                            DrawMod.DrawSimple(g, bitmap1, picx + 98, picy + 32)

                            AddMouse(New Rectangle(picx + 98, picy + 32, 32, 36), "ACTION POINTS", "Passenger must have more then 0 AP to be unloaded outside a port.", 0, -1)


                            name = game.Data.UnitObj(u).Name
                            name = UCase(name)
                            ' Unit names over 20 characters keep 18 characters plus three dots, 21
                            ' in total.
                            If Len(name) > 20 Then
                                name = Left(name, 18) + "..."
                            End If
                            oSize = g.MeasureString(name, game.BradatroFont5)
                            DrawMod.DrawTextColouredBradatro(g, name, game.BradatroFont5, picx + 122 - oSize.Width, picy + 5, Color.White, False)


                            ' The value 9999000 plus the slot number tells which passenger slot
                            ' was clicked.
                            AddMouse(New Rectangle(picx, picy, 140, 100), "PASSENGER UNIT", "Select this unit to make the unloading button show up.", 9999000 + j2, -1)
                        Next
                    End If
                End If

            Else
                ' In list mode deltaX and deltaY are not applied. The three lists sit side by side
                ' at x picx, picx+180 and picx+360, all at y 29, with their headings at y 11.
                picx = CInt((w - 1024) / 2)
                picx = picx + 440
                maxnumbers = 0
                stacktroops = New SimpleList()
                ' The first pass collects the reinforcement type of every subformation for the
                ' first filter list.
                For i = 0 To game.Data.UnitObj(unum).SFCount
                    subf = game.Data.UnitObj(unum).SFList(i)
                    units = game.Data.SFObj(subf).Type
                    reinf = game.Data.SFObj(subf).People
                    stacktroops.Add(game.Data.SFTypeObj(units).ReinforcementType, 1, 0, 0, 0, 0, 0, True, False)
                Next
                ' Row 0 is always All (id 99999), so counting maxnumbers from 1 makes stringl the
                ' row index of the entry matching detailnr. With no match it stays 0 and All is
                ' preselected. Example: a match on the third collected type gives stringl 3.
                rlistobj = New ListClass
                rlistobj.add("All", 99999, "", "", "", "", -1, Nothing, -1)
                stringl = 0
                maxnumbers = 0
                For i2 = 0 To stacktroops.Counter
                    maxnumbers = maxnumbers + 1
                    rlistobj.add(game.Data.ReinfName(stacktroops.Id(i2)), stacktroops.Id(i2), "", "", "", "", -1, Nothing, -1)
                    If stacktroops.Id(i2) = detailnr Then
                        stringl = maxnumbers
                    End If
                Next
                ' Each call replaces rlistid with a newly added sub-part, 160 by 176, at picx, 29.
                rlistid = AddSubPart(New ListSubPartClass(rlistobj, 10, 160, stringl, game, False, "", False, True, 0, False, 50, False, OwnBitmap, picx, 29, True, Nothing, 16), picx, 29, 160, 176, 0)
                DrawMod.DrawTextColouredBradatro(g, "REINFORC.TYPE", game.BradatroFont8b, picx + 7, 11, Color.White, False)

                stacktroops = New SimpleList()
                For i = 0 To game.Data.UnitObj(unum).SFCount
                    subf = game.Data.UnitObj(unum).SFList(i)
                    units = game.Data.SFObj(subf).Type
                    reinf = game.Data.SFObj(subf).People
                    ' The second pass collects People indices, and the list below preselects the
                    ' row matching detailnr3 the same way.
                    stacktroops.Add(game.Data.SFObj(subf).People, 1, 0, 0, 0, 0, 0, True, False)
                Next
                rlist3obj = New ListClass
                rlist3obj.add("All", 99999, "", "", "", "", -1, Nothing, -1)
                stringl = 0
                maxnumbers = 0
                For i2 = 0 To stacktroops.Counter
                    maxnumbers = maxnumbers + 1
                    rlist3obj.add(game.Data.PeopleObj(stacktroops.Id(i2)).Name, stacktroops.Id(i2), "", "", "", "", -1, Nothing, -1)
                    If stacktroops.Id(i2) = detailnr3 Then
                        stringl = maxnumbers
                    End If
                Next
                rlist3id = AddSubPart(New ListSubPartClass(rlist3obj, 10, 160, stringl, game, False, "", False, True, 0, False, 50, False, OwnBitmap, picx + 180, 29, True, Nothing, 16), picx + 180, 29, 160, 176, 0)
                DrawMod.DrawTextColouredBradatro(g, "PEOPLE", game.BradatroFont8b, picx + 7 + 180, 11, Color.White, False)


                stacktroops = New SimpleList()
                For i = 0 To game.Data.UnitObj(unum).SFCount
                    subf = game.Data.UnitObj(unum).SFList(i)
                    units = game.Data.SFObj(subf).Type
                    reinf = game.Data.SFObj(subf).People
                    ' A filter value of -1 matches everything. A subformation must pass both the
                    ' reinforcement-type filter and the people filter.
                    If (game.Data.SFTypeObj(units).ReinforcementType = detailnr Or detailnr = -1) AndAlso (game.Data.SFObj(subf).People = detailnr3 Or detailnr3 = -1) Then
                        ' The row id is the position in the unit's SFList, not the subformation
                        ' id. Data1 is Qty, times Ratio when Ratio is above 0, Data2 the
                        ' subformation and Data3 its people.
                        qty = game.Data.SFObj(subf).Qty
                        If game.Data.SFTypeObj(units).Ratio > 0 Then
                            qty = qty * game.Data.SFTypeObj(units).Ratio
                        End If
                        stacktroops.Add(i, 1, qty, subf, reinf, 0, 0, True, False)
                    End If
                Next
                ' This list has no All row. Each row reads as the count, an x and the type name,
                ' with the people name in the next column and the type's symbol sprite as its
                ' picture.
                rlist2obj = New ListClass
                For i2 = 0 To stacktroops.Counter
                    maxnumbers = maxnumbers + 1
                    rlist2obj.add(stacktroops.Data1(i2).ToString + "x " + game.Data.SFTypeObj(game.Data.SFObj(stacktroops.Data2(i2)).Type).Name, stacktroops.Id(i2), game.Data.PeopleObj(stacktroops.Data3(i2)).Name, "", "", "", -1, BitmapStore.GetBitmap(game.Data.SFTypeObj(game.Data.SFObj(stacktroops.Data2(i2)).Type).SymbolSpriteID, -1), -1)
                Next
                stringl = detailnr2Top
                ' Unlike the two filter lists, this call passes -1 in the position where they pass
                ' the selected row. detailnr2Top goes in the position where they pass 0.
                rlist2id = AddSubPart(New ListSubPartClass(rlist2obj, 10, 220, -1, game, False, "", False, False, stringl, True, 80, False, OwnBitmap, picx + 360, 29, True, Nothing, 16), picx + 360, 29, 220, 176, 0)
                DrawMod.DrawTextColouredBradatro(g, "TROOPS", game.BradatroFont8b, picx + 7 + 360, 11, Color.White, False)
                AddMouse(New Rectangle(picx + 360, 29, 240, 176), "Troops", "Click on a troop type to get detailed information.", -1, -1)

            End If

        End If

    End Sub
End Class
