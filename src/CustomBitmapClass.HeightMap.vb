Option Strict Off
Option Explicit On

Partial Public Class CustomBitmapClass

    ''' <summary>
    ''' Builds the height-map overlay for one hex in layers onto useg at pixel (tx, ty). The layers
    ''' are a base shade for the hex's own height level, then coast tints, then contour shades and
    ''' lines for each line slot from the highest down, and last any river-height pieces. Each
    ''' layer's alpha is worked out against the alpha already laid, held in g, so the stack reaches
    ''' the colour table's value. Hex and neighbour heights come from HexHeightMapData, while
    ''' landscape and river lookups read MapObj(0) directly, and cmap is passed only to the
    ''' HexHeightMapData constructor.
    ''' </summary>
    Public Sub DrawHeightMap(ByRef useg As Graphics, ByVal cx As Integer, ByVal cy As Integer, ByVal cmap As Integer, ByVal tx As Integer, ByVal ty As Integer, ByVal Zoom As Integer, ByVal forInteriorSea As Boolean)

        ' With height maps switched off in the rules, nothing is drawn.
        If Not game.AllowHeightMap Then Exit Sub

        ' g is the alpha already laid on this hex, on the same 0-255 scale as LineColour. c is the
        ' LineColour value of the layer about to be drawn. ffa is the alpha for that layer on the
        ' 0-255 scale, divided by 255 at each draw call. l, m and p are reused with different
        ' meanings in different passes.
        Dim hl, hr, c, ffa As Integer, DrawTopLine As Boolean = True, g, h, i As Integer, LineColour() As Integer
        Dim LineBlendAlpha(), LineBlendBlue(), LineBlendGreen(), LineBlendRed() As Single
        Dim q, r, s As Integer, t As Single, right, left As Integer
        ' n holds the derived height data of this hex: cHeight, neighbourHeight, lineHeightLevel
        ' and maxLines for the contour slots, riverHeightApplied and neighbourCoord. Side-based
        ' members are indexed 1-6. riverheightstate marks sides for the river pass at the end, and
        ' DoRiver records that at least one side was marked.
        Dim n As HexHeightMapData, riverheightstate() As Integer, DoRiver As Boolean, IsSea As Boolean = False


        ' IsSea picks the sea or land colour tables and the string list rule (416 or 415). It also
        ' decides whether river marking and coast tints run, and how flanks are compared for
        ' contour pieces. Contour slots are drawn for sea hexes too outside interior-sea mode.
        If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(cx, cy).LandscapeType).IsSea Then
            IsSea = True
        End If
        ' When drawing interior seas, an interior sea hex takes the land colour tables. It still
        ' gets only the base fill, because of the exit below.
        If IsSea And forInteriorSea Then
            If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(cx, cy).LandscapeType).Interior Then
                IsSea = False
            End If
        End If

        ' Built after the interior-sea test and with the same forInteriorSea flag as the six
        ' neighbour objects made later, so this hex and its neighbours are measured in the same
        ' mode.
        n = New HexHeightMapData(game, cx, cy, cmap, forInteriorSea)

        Dim DrawHeightBlendBlue(), DrawHeightBlendGreen(), DrawHeightBlendRed() As Single
        ' Seven crop rectangles within one cell, given as x offset, y offset, width and height.
        ' Slot 0 is the centre, and slots 1-6 are the strips next to sides 1-6. A level that mixes
        ' transition pieces with the whole-hex sprite draws each slot from one sheet or the other,
        ' and the seven slots together cover the cell once.
        Dim heightmapadjust(6), heightmapadjusty(6) As Integer, heightmapadjustwidth(6), heightmapadjustheight(6) As Integer

        ' At zoom 1, side 1 is the top strip and the sides run clockwise: 2 upper right, 3 lower
        ' right, 4 bottom, 5 lower left, 6 upper left. The areas add up: 64*64 + 2*(64*16) +
        ' 4*(32*48) = 4096 + 2048 + 6144 = 12288 = 128*96, so no pixel is drawn twice or left out.
        If Zoom = 1 Then
            'zoom normal
            heightmapadjust(0) = 32
            heightmapadjusty(0) = 16
            heightmapadjustwidth(0) = 64
            heightmapadjustheight(0) = 64
            heightmapadjust(1) = 32
            heightmapadjusty(1) = 0
            heightmapadjustwidth(1) = 64
            heightmapadjustheight(1) = 16
            heightmapadjust(2) = 96
            heightmapadjusty(2) = 0
            heightmapadjustwidth(2) = 32
            heightmapadjustheight(2) = 48
            heightmapadjust(3) = 96
            heightmapadjusty(3) = 48
            heightmapadjustwidth(3) = 32
            heightmapadjustheight(3) = 48
            heightmapadjust(4) = 32
            heightmapadjusty(4) = (80)
            heightmapadjustwidth(4) = 64
            heightmapadjustheight(4) = 16
            heightmapadjust(5) = 0
            heightmapadjusty(5) = 48
            heightmapadjustwidth(5) = 32
            heightmapadjustheight(5) = 48
            heightmapadjust(6) = 0
            heightmapadjusty(6) = 0
            heightmapadjustwidth(6) = 32
            heightmapadjustheight(6) = 48
        ElseIf Zoom = 0 Then
            'zoom small
            heightmapadjust(0) = 16
            ' Every zoom 0 value is half the zoom 1 value, matching the 64x48 cell. For example,
            ' the centre is 32x32 at (16, 8).
            heightmapadjusty(0) = 8
            heightmapadjustwidth(0) = 32
            heightmapadjustheight(0) = 32
            heightmapadjust(1) = 16
            heightmapadjusty(1) = 0
            heightmapadjustwidth(1) = 32
            heightmapadjustheight(1) = 8
            heightmapadjust(2) = 48
            heightmapadjusty(2) = 0
            heightmapadjustwidth(2) = 16
            heightmapadjustheight(2) = 24
            heightmapadjust(3) = 48
            heightmapadjusty(3) = 24
            heightmapadjustwidth(3) = 16
            heightmapadjustheight(3) = 24
            heightmapadjust(4) = 16
            heightmapadjusty(4) = (40)
            heightmapadjustwidth(4) = 32
            heightmapadjustheight(4) = 8
            heightmapadjust(5) = 0
            heightmapadjusty(5) = 24
            heightmapadjustwidth(5) = 16
            heightmapadjustheight(5) = 24
            heightmapadjust(6) = 0
            heightmapadjusty(6) = 0
            heightmapadjustwidth(6) = 16
            heightmapadjustheight(6) = 24
        ElseIf Zoom = (-1) Then
            'zoom smallest
            heightmapadjust(0) = 8
            ' Zoom -1 uses a quarter of each zoom 1 value for the 32x24 cell. For example, the
            ' centre is 16x16 at (8, 4).
            heightmapadjusty(0) = 4
            heightmapadjustwidth(0) = 16
            heightmapadjustheight(0) = 16
            heightmapadjust(1) = 8
            heightmapadjusty(1) = 0
            heightmapadjustwidth(1) = 16
            heightmapadjustheight(1) = 4
            heightmapadjust(2) = 24
            heightmapadjusty(2) = 0
            heightmapadjustwidth(2) = 8
            heightmapadjustheight(2) = 12
            heightmapadjust(3) = 24
            heightmapadjusty(3) = 12
            heightmapadjustwidth(3) = 8
            heightmapadjustheight(3) = 12
            heightmapadjust(4) = 8
            heightmapadjusty(4) = (20)
            heightmapadjustwidth(4) = 16
            heightmapadjustheight(4) = 4
            heightmapadjust(5) = 0
            heightmapadjusty(5) = 12
            heightmapadjustwidth(5) = 8
            heightmapadjustheight(5) = 12
            heightmapadjust(6) = 0
            heightmapadjusty(6) = 0
            heightmapadjustwidth(6) = 8
            heightmapadjustheight(6) = 12
        End If


        t = 0.5
        ' Defaults: sea contour lines are invisible with alpha 0, and land lines are white at
        ' alpha 0.6. The shade colours stay black unless a string list sets them.
        ReDim LineBlendRed(9), LineBlendGreen(9), LineBlendBlue(9), LineBlendAlpha(9)
        For q = 0 To 9
            If IsSea Then
                LineBlendRed(q) = 0
                LineBlendGreen(q) = 0
                LineBlendBlue(q) = 0
                LineBlendAlpha(q) = 0
            Else
                LineBlendRed(q) = 1
                LineBlendGreen(q) = 1
                LineBlendBlue(q) = 1
                LineBlendAlpha(q) = 0.6
            End If
        Next q
        ReDim DrawHeightBlendRed(9), DrawHeightBlendGreen(9), DrawHeightBlendBlue(9)
        ReDim LineColour(9)
        ' With g at 0 nothing has been laid yet. The base fill below uses c directly and then sets
        ' g. The formula ffa = 255(c - g)/(255 - g) used by later layers reduces to c when g is 0.
        g = 0
        ' Shade alpha per height level on a 0-255 scale. Sea runs from 90 at level 0 down to 0 at
        ' level 9, and land from 70 at level 0 down to 0 from level 6 up.
        If IsSea Then
            'sea
            LineColour(0) = 90
            LineColour(1) = 80
            LineColour(2) = 70
            LineColour(3) = 60
            LineColour(4) = 50
            LineColour(5) = 40
            LineColour(6) = 30
            LineColour(7) = 20
            LineColour(8) = 10
            LineColour(9) = 0
        Else
            LineColour(0) = 70
            LineColour(1) = 50
            LineColour(2) = 32
            LineColour(3) = 20
            LineColour(4) = 10
            LineColour(5) = 5
            LineColour(6) = 0
            LineColour(7) = 0
            LineColour(8) = 0
            LineColour(9) = 0
        End If



        ' left and right bound the height levels that have an entry in the ten-slot tables, 0 to
        ' 9, for the range test on n.cHeight.
        left = 0
        right = 9

        ' -1 means no colour list. It stays -1 when the matching rule value is 0 or less, so the
        ' defaults above are used.
        Dim resstringlistID As Integer = -1
        ' A rule value of zero or less keeps the built-in tables. A value that names no string
        ' list skips the whole overlay for this hex.
        If game.Data.RuleVar(415) > 0 And IsSea = False Then
            ' GetStringListByID turns the rule's list ID into an index into StringListObj, and -1,
            ' as tested next, is the not-found result. Only one of the two lookups can run, since
            ' IsSea decides between them.
            resstringlistID = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(415)))
            'check error
            If resstringlistID = -1 Then Exit Sub
        End If
        If game.Data.RuleVar(416) > 0 And IsSea = True Then
            resstringlistID = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(416)))
            'check error
            If resstringlistID = -1 Then Exit Sub
        End If

        Dim l, m, p, k, cl, cm, co As Integer
        Dim riverhex1Number, riverhex2Number, riverhex3Number As Integer
        Dim DoTriangles, DoRiverTriangles As Boolean
        Dim nr, ng, nb As Single
        Dim shx, shy As Integer
        Dim leftincrease() As Boolean
        Dim numheightmap(), horizontalHeight(), maxlineheight(), height() As Integer
        Dim DOHEIGHT, DoHeightLowLand As Boolean
        Dim leftRiverNumber, rightRiverNumber, maxLineWidthLevel, maxheightdone As Integer
        Dim colA, rowA, transLevelA, colB, rowB, transLevelB, partLevel As Integer
        Dim riverCol, riverRow, riverLevel As Integer

        ' Each row q gives one height level: columns 0-2 are the shade RGB, 3 is the shade alpha,
        ' and 4-7 are the line RGBA, all on a 0-255 scale. Sea tables are read in reverse, so sea
        ' row 2 fills level 7.
        If resstringlistID > -1 Then
            ' Each cell is read with Val, so text that does not start with a number gives 0. The
            ' shade RGB, line RGB and line alpha are divided by 255 into the 0-1 range passed to
            ' the draw calls. LineColour keeps the 0-255 value because it feeds c / 255 and the
            ' ffa formula. Example: sea row 0 fills level 9, while land row 0 fills level 0.
            For q = 0 To game.Data.StringListObj(resstringlistID).Length
                r = q
                If IsSea = True Then
                    r = 9 - q
                End If
                DrawHeightBlendRed(r) = (Val(game.Data.StringListObj(resstringlistID).Data(q, 0))) / 255
                DrawHeightBlendGreen(r) = (Val(game.Data.StringListObj(resstringlistID).Data(q, 1))) / 255
                DrawHeightBlendBlue(r) = (Val(game.Data.StringListObj(resstringlistID).Data(q, 2))) / 255
                LineColour(r) = Val(game.Data.StringListObj(resstringlistID).Data(q, 3))
                LineBlendRed(r) = (Val(game.Data.StringListObj(resstringlistID).Data(q, 4))) / 255
                LineBlendGreen(r) = (Val(game.Data.StringListObj(resstringlistID).Data(q, 5))) / 255
                LineBlendBlue(r) = (Val(game.Data.StringListObj(resstringlistID).Data(q, 6))) / 255
                LineBlendAlpha(r) = (Val(game.Data.StringListObj(resstringlistID).Data(q, 7))) / 255
            Next
        End If


        h = 0

        Dim usewidth, useheight As Integer
        ' Cell size is 128x96 at zoom 1 and halves per zoom step. Any other zoom uses the largest
        ' size, but its part rectangles stay all zero.
        If Zoom = 0 Then
            usewidth = 64
            useheight = 48
        ElseIf Zoom = -1 Then
            usewidth = 32
            useheight = 24
        Else
            usewidth = 128
            useheight = 96
        End If
        ' A height outside 0-9 would index past the ten-level tables, so such a hex gets no
        ' overlay.
        If n.cHeight >= left And n.cHeight <= right Then
            ' c is the shade alpha for the hex's own level. Example: a land hex at height 2 with
            ' the default table gets c = 32, so the white hex is laid at about 32/255 = 0.125
            ' alpha.
            c = LineColour(n.cHeight)
            ' In interior-sea mode every sea hex is filled with the level 0 shade, whatever its
            ' own height.
            If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(cx, cy).LandscapeType).IsSea = True And forInteriorSea = True Then
                c = LineColour(0)
            End If
            ' g records the alpha already laid on this hex, so later layers add only the
            ' difference. A colour value of 0 or 255 draws no fill at all.
            If c > 0 And c < 255 Then
                ' The source is the whole white hex cell at (0, 0), and the target is the cell at
                ' (tx, ty). It is tinted with the shade RGB of the hex's own level, even when
                ' interior-sea mode took c from level 0.
                DrawMod.DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.WHITEHEX, Zoom), New Rectangle(0, 0, usewidth, useheight), New Rectangle(tx, ty, usewidth, useheight), DrawHeightBlendRed(n.cHeight), DrawHeightBlendGreen(n.cHeight), DrawHeightBlendBlue(n.cHeight), c / 255, Nothing)
                g = c
            End If

            If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(cx, cy).LandscapeType).IsSea = True Then
                ' Interior-sea mode stops after the base fill, so neighbours, contour lines and
                ' rivers are never drawn for sea hexes there.
                If forInteriorSea = True Then Exit Sub
            End If

            ' Slot 0 stays unused, and sides are numbered 1-6.
            Dim neighbourhm(6) As HexHeightMapData
            ' One data object is made per side, including sides that face off the map. Later steps
            ' test neighbourCoord(q).onmap before relying on a side.
            For q = 1 To 6
                neighbourhm(q) = New HexHeightMapData(game, n.neighbourCoord(q).x, n.neighbourCoord(q).y, n.neighbourCoord(q).map, forInteriorSea)
            Next

            ' ReDim clears every side mark to 0, so the river pass draws only the sides picked
            ' below.
            ReDim riverheightstate(6)
            ' Marking happens here, but drawing waits until after every contour slot, so river
            ' pieces lie over the contour lines. Sea hexes and hexes at height 0 get no river
            ' pieces.
            If IsSea = False AndAlso n.cHeight > 0 Then
                For q = 1 To 6 'draw lines for neighbours once on each neighbour
                    ' Neighbours at height 0 or off the map are skipped, so their sides keep a 0
                    ' mark.
                    If n.neighbourCoord(q).onmap And neighbourhm(q).cHeight > 0 Then
                        ' Index sketch for q = 1: r = 5 and co = 6 are sides of neighbour q,
                        ' counted from the side that faces back. i = 6 is the previous side, cm =
                        ' 2 is the next side, and cl = 5 is the side before i.
                        r = q + 3
                        If r > 6 Then r = r - 6
                        'riverline 1
                        r = r + 1
                        If r > 6 Then r = 1
                        'riverline2
                        co = r + 1
                        If co > 6 Then co = 1
                        ' i and cm are the sides either side of q, wrapping 1 to 6 and 6 to 1.
                        ' Example for q = 6: cm = 1 and i = 5.
                        i = q - 1
                        If i < 1 Then i = 6
                        s = i + 3
                        cm = q + 1
                        If cm > 6 Then cm = 1
                        If s > 6 Then s = s - 6
                        cl = i - 1
                        If cl < 1 Then cl = 6

                        ' River sides are stored 0-5, so side q is read at q - 1. A river whose
                        ' height is below 1 counts as no river.
                        riverhex1Number = game.Data.MapObj(0).HexObj(cx, cy).RiverType(q - 1)
                        ' A RiverType of -1 is treated as no river on that side. Any other value
                        ' indexes RiverTypeObj for its height test.
                        If riverhex1Number > -1 Then
                            If game.Data.RiverTypeObj(riverhex1Number).GetRiverHeight(game, cx, cy, q - 1) < 1 Then riverhex1Number = -1
                        End If
                        ' riverhex2Number is the river on side i, the side before q. It is also
                        ' read at index 0-5 and dropped when its river height is below 1.
                        riverhex2Number = game.Data.MapObj(0).HexObj(cx, cy).RiverType(i - 1)
                        If riverhex2Number > -1 Then
                            If game.Data.RiverTypeObj(riverhex2Number).GetRiverHeight(game, cx, cy, i - 1) < 1 Then riverhex2Number = -1
                        End If

                        ' With no raised river on sides q or i, the side can be marked only when
                        ' neighbour q has river height on its side r and this hex has none on
                        ' sides q and i.
                        If riverhex1Number = -1 And riverhex2Number = -1 Then
                            If neighbourhm(q).riverHeightApplied(r) = 1 Then
                                If n.riverHeightApplied(q) = 0 Then
                                    If n.riverHeightApplied(i) = 0 Then
                                        ' DoTriangles starts true, and the tests below are applied
                                        ' in order. The check on neighbour i's side cm can turn it
                                        ' back on after the two middle-line checks. The maxLines
                                        ' and off-map tests come last, so they always have the
                                        ' final say.
                                        DoTriangles = True
                                        'check for other 3 height line in middle
                                        If n.lineHeightLevel(1) <= neighbourhm(i).lineHeightLevel(1) And neighbourhm(i).lineHeightLevel(1) >= 1 Then
                                            DoTriangles = False
                                        End If
                                        If n.lineHeightLevel(1) <= neighbourhm(q).lineHeightLevel(1) And neighbourhm(q).lineHeightLevel(1) >= 1 Then
                                            DoTriangles = False
                                        End If
                                        If neighbourhm(i).riverHeightApplied(cm) = 1 Then
                                            DoTriangles = True
                                        End If
                                        If neighbourhm(i).maxLines = 3 Then DoTriangles = False
                                        If neighbourhm(r).maxLines = 3 Then DoTriangles = False
                                        If n.neighbourCoord(q).onmap = False Then DoTriangles = False
                                        If n.neighbourCoord(i).onmap = False Then DoTriangles = False
                                        If n.neighbourCoord(cm).onmap = False Then DoTriangles = False
                                        If DoTriangles = True Then
                                            DoRiver = True
                                            ' A marked side gets a river-height piece in the final
                                            ' pass of this method.
                                            riverheightstate(q) = 1
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            'some river exists

                            riverhex3Number = game.Data.MapObj(0).HexObj(n.neighbourCoord(q).x, n.neighbourCoord(q).y).RiverType(r - 1)
                            If riverhex3Number > -1 Then
                                If game.Data.RiverTypeObj(riverhex3Number).GetRiverHeight(game, n.neighbourCoord(q).x, n.neighbourCoord(q).y, r - 1) < 1 Then riverhex3Number = -1
                            End If
                            If riverhex3Number > -1 Then
                                ' The flag starts false. The tests from here through the
                                ' neighbour-height checks can set it. The exact-difference test
                                ' can clear it, and the next two can set it again. Every test from
                                ' the sea check on only clears it, so those vetoes override the
                                ' earlier results.
                                DoRiverTriangles = False
                                If Math.Max(neighbourhm(i).cHeight, neighbourhm(q).cHeight) = n.cHeight Then DoRiverTriangles = True
                                If neighbourhm(cm).maxLines = 3 Then DoRiverTriangles = True
                                If neighbourhm(cl).maxLines = 3 Then DoRiverTriangles = True
                                ' Example for the exact-difference test: neighbours i and q at
                                ' heights 5 and 4 pass, while 5 and 3 clear the flag unless one of
                                ' the next two tests sets it.
                                If Math.Abs(neighbourhm(i).cHeight - neighbourhm(q).cHeight) <> 1 Then DoRiverTriangles = False
                                ' Example: this hex at 4, neighbour q at 2 and neighbour i at 5
                                ' gives 4 > 3 and 4 <= 5, so the flag is set.
                                If n.cHeight > neighbourhm(q).cHeight + 1 And n.cHeight <= neighbourhm(i).cHeight Then DoRiverTriangles = True
                                If (riverhex2Number > -1 And n.riverHeightApplied(i) < 1) Or (riverhex1Number > -1 And n.riverHeightApplied(q) < 1) Then
                                    If neighbourhm(q).riverHeightApplied(r) > 0 Or neighbourhm(q).riverHeightApplied(co) > 0 Then
                                        DoRiverTriangles = True
                                    End If
                                End If
                                If neighbourhm(i).cHeight = 0 Or neighbourhm(q).cHeight = 0 Then   'first check no sea
                                    DoRiverTriangles = False
                                End If
                                If riverhex2Number > -1 Then
                                    If neighbourhm(cl).cHeight <= neighbourhm(i).cHeight And neighbourhm(cl).cHeight < n.cHeight Then
                                        DoRiverTriangles = False
                                    End If
                                End If
                                If neighbourhm(q).cHeight - n.cHeight = 3 Then DoRiverTriangles = False
                                If neighbourhm(i).cHeight - n.cHeight = 3 Then DoRiverTriangles = False
                                If n.maxLines > 0 And n.lineHeightLevel(1) = 0 Then 'we are standard so dont do
                                    DoRiverTriangles = False
                                End If
                                If n.lineHeightLevel(1) = neighbourhm(i).lineHeightLevel(1) And neighbourhm(i).lineHeightLevel(1) >= 1 AndAlso game.Data.MapObj(0).HexObj(cx, cy).RiverType(i - 1) = -1 Then  'both have middle height, do we have river ?
                                    DoRiverTriangles = False
                                End If
                                If n.lineHeightLevel(1) = neighbourhm(q).lineHeightLevel(1) And neighbourhm(q).lineHeightLevel(1) >= 1 AndAlso game.Data.MapObj(0).HexObj(cx, cy).RiverType(q - 1) = -1 Then  'both have middle height, do we have river ?
                                    DoRiverTriangles = False
                                End If
                                If n.lineHeightLevel(1) = neighbourhm(i).lineHeightLevel(2) And neighbourhm(i).lineHeightLevel(2) >= 1 AndAlso (game.Data.MapObj(0).HexObj(cx, cy).RiverType(i - 1) = -1 And game.Data.MapObj(0).HexObj(cx, cy).RiverType(q - 1) = -1) Then  'both have middle height, do we have river ?
                                    DoRiverTriangles = False
                                End If
                                If n.lineHeightLevel(1) = neighbourhm(q).lineHeightLevel(2) And neighbourhm(q).lineHeightLevel(2) >= 1 AndAlso (game.Data.MapObj(0).HexObj(cx, cy).RiverType(i - 1) = -1 And game.Data.MapObj(0).HexObj(cx, cy).RiverType(q - 1) = -1) Then  'both have middle height, do we have river ?
                                    DoRiverTriangles = False
                                End If
                                If n.maxLines = 3 Then
                                    DoRiverTriangles = False
                                End If

                                If riverhex1Number = -1 And riverhex2Number = -1 Or riverhex2Number = -1 And riverhex3Number = -1 Or riverhex1Number = -1 And riverhex3Number = -1 Then
                                Else
                                    DoRiverTriangles = False
                                End If

                                If n.neighbourCoord(q).onmap = False Then DoRiverTriangles = False
                                If DoRiverTriangles = True Then
                                    DoRiver = True
                                    riverheightstate(q) = 1
                                End If
                            End If
                        End If
                    End If
                Next
            End If


            ' Only land hexes pass this test. Interior sea under interior-sea mode has already
            ' left, and otherwise it counts as sea.
            If DrawTopLine = True And IsSea = False And Not (game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(cx, cy).LandscapeType).IsSea And game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(cx, cy).LandscapeType).Interior) Then
                ' Rule 417's list gives the coast tint. If the rule is 0 or less, or names no
                ' list, only the coast tint is skipped and the rest of the overlay still draws,
                ' unlike the exits for the shade lists above.
                resstringlistID = -1
                If game.Data.RuleVar(417) > 0 Then resstringlistID = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(417)))
                'check error
                If resstringlistID > -1 Then
                    ' neighbourheightmap holds one flag per side. It is 1 by default and 0 where a
                    ' sea neighbour touches a height-0 hex, giving the six flags passed to
                    ' SPRITE64 for the beach sprite. neighbouriscoast marks sides that get a
                    ' separate coast piece instead.
                    Dim neighbourheightmap(6), numseahex, numcoastneighbours As Integer, neighbouriscoast(6) As Boolean
                    numseahex = 0
                    numcoastneighbours = 0
                    For q = 1 To 6
                        neighbourheightmap(q) = 1
                        neighbouriscoast(q) = False
                        ' A sea neighbour of a hex at height 0 clears that side's flag for the
                        ' beach pattern.
                        If neighbourhm(q).seaHex = True And n.cHeight = 0 Then
                            neighbourheightmap(q) = 0
                            numseahex = numseahex + 1
                        Else
                            ' r is the side of neighbour q one step past the side facing back. The
                            ' hex there decides whether neighbour q is coast.
                            r = q + 3
                            If r > 6 Then r = r - 6
                            r = r + 1
                            If r > 6 Then r = 1
                            ' A neighbour at height 0 counts as coast when the hex on its side r
                            ' is sea. Example for q = 1: r = 4 + 1 = 5, so the hex on neighbour
                            ' 1's side 5 is checked.
                            If neighbourhm(q).neighbourCoord(r).onmap = True And neighbourhm(q).cHeight = 0 Then
                                If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(neighbourhm(q).neighbourCoord(r).x, neighbourhm(q).neighbourCoord(r).y).LandscapeType).IsSea Then
                                    neighbouriscoast(q) = True
                                    numcoastneighbours = numcoastneighbours + 1
                                End If
                            End If
                            ' A raised hex also treats a sea neighbour as coast when the hex
                            ' beyond it is land at height level 0.
                            If neighbourhm(q).neighbourCoord(r).onmap = True And neighbourhm(q).seaHex = True And n.cHeight > 0 Then
                                If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(neighbourhm(q).neighbourCoord(r).x, neighbourhm(q).neighbourCoord(r).y).LandscapeType).IsSea = False Then
                                    If game.Data.MapObj(0).HexObj(neighbourhm(q).neighbourCoord(r).x, neighbourhm(q).neighbourCoord(r).y).HeightLevel = 0 Then
                                        neighbouriscoast(q) = True
                                        numcoastneighbours = numcoastneighbours + 1
                                    End If
                                End If
                            End If
                        End If
                    Next
                    ' Nothing is drawn when no side touches sea and no neighbour is coast. The
                    ' colour and alpha defaults below are replaced by any rows the list has.
                    If numseahex > 0 Or numcoastneighbours > 0 Then

                        nr = 0.9
                        ng = 0.8
                        nb = 0.7
                        ffa = 175

                        'set colour used for shallow water
                        'set alpha used for shallow water

                        If resstringlistID > -1 Then
                            ' Every row overwrites the previous values, so the last row of this
                            ' list sets the coast colour and alpha.
                            For q = 0 To game.Data.StringListObj(resstringlistID).Length
                                r = q
                                If IsSea = True Then
                                    r = 9 - q
                                End If
                                nr = (Val(game.Data.StringListObj(resstringlistID).Data(q, 0))) / 255
                                ng = (Val(game.Data.StringListObj(resstringlistID).Data(q, 1))) / 255
                                nb = (Val(game.Data.StringListObj(resstringlistID).Data(q, 2))) / 255
                                ' ffa here holds the coast alpha on the 0-255 scale, read straight
                                ' from the list rather than blended against g. It is divided by
                                ' 255 at each coast draw.
                                ffa = Val(game.Data.StringListObj(resstringlistID).Data(q, 3))
                            Next
                        End If

                        ' With direct sea contact the beach sprite is drawn and the per-side coast
                        ' pieces are cleared, so the two never both draw.
                        If numseahex > 0 Then

                            For q = 1 To 6
                                neighbouriscoast(q) = False
                            Next
                            ' SPRITE64 turns the six side flags into a sprite index. SHEETX and
                            ' SHEETY give that sprite's column and row on the sheet, which are
                            ' scaled by the cell size to form the source rectangle.
                            l = game.SPRITE64(neighbourheightmap(1), neighbourheightmap(2), neighbourheightmap(3), neighbourheightmap(4), neighbourheightmap(5), neighbourheightmap(6))
                            ' An alpha of 0 from the list skips the beach sprite.
                            If ffa > 0 Then
                                DrawMod.DrawSimplePart2ColouredNew(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_BEACH, Zoom), New Rectangle(game.SHEETX(l) * usewidth, game.SHEETY(l) * useheight, usewidth, useheight), New Rectangle(tx, ty, usewidth, useheight), nr, ng, nb, ffa / 255)
                            End If

                        End If

                        ' Each coast side draws column 4, row q - 1 of the transition shadow
                        ' sheet, the same cells the river pass uses, in the coast colour at alpha
                        ' ffa / 255.
                        For q = 1 To 6
                            If neighbouriscoast(q) = True Then
                                'draw sea on coast
                                shx = 4
                                shy = q - 1
                                DrawMod.DrawSimplePart2ColouredNew(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_TRANS_SHADOW, Zoom), New Rectangle(shx * usewidth, shy * useheight, usewidth, useheight), New Rectangle(tx, ty, usewidth, useheight), nr, ng, nb, ffa / 255)
                            End If
                        Next

                    End If
                End If
            End If

            ' With maxLines at 0 or below, the loop does not run, and the hex keeps only its base
            ' fill, coast tint and river pieces.
            h = n.maxLines
            Do While h >= 1


                ' Contours are drawn from the highest slot down to slot 1. g carries the blended
                ' alpha from each level to the next.
                If n.lineHeightLevel(h) > -999 Then ' -999 means none from there out, so no need to do lower levels

                    ' These per-side arrays are recreated for each slot, so nothing carries over
                    ' between slots. height is 1 for a raised side and 0 for a low one.
                    ' horizontalHeight starts as a copy of it and later becomes 0, 2 or 3.
                    ReDim height(6)
                    DoHeightLowLand = False
                    ReDim horizontalHeight(6), maxlineheight(6), numheightmap(6), leftincrease(6)
                    For q = 1 To 6
                        ' A side is low when its neighbour sits at or below this contour's level.
                        ' With no low side at all, this level draws nothing.
                        If n.neighbourHeight(q) <= n.lineHeightLevel(h) Then
                            height(q) = 0
                            DoHeightLowLand = True
                            horizontalHeight(q) = 0
                        Else
                            height(q) = 1
                            horizontalHeight(q) = 1

                        End If
                    Next
                    ' Sides are visited 1 to 6, and each change is written straight into height. A
                    ' side lowered here can therefore let a later side pass its both-flanks-low
                    ' test, so the order of this loop matters.
                    For q = 1 To 6
                        If height(q) = 1 Then
                            l = q - 1
                            m = q + 1
                            If l < 1 Then l = 6
                            If m > 6 Then m = 1
                            ' A raised side with low sides on both flanks is treated as low when
                            ' the neighbour carries a different contour in this slot. The line
                            ' then runs past that side.
                            If height(l) = 0 And height(m) = 0 Then
                                ' Example: with this slot's contour at level 3 and neighbour q's
                                ' same slot at 4, side q is lowered. A neighbour with no lines
                                ' leaves the side raised.
                                If neighbourhm(q).maxLines > 0 AndAlso neighbourhm(q).lineHeightLevel(h) <> n.lineHeightLevel(h) Then
                                    height(q) = 0
                                    horizontalHeight(q) = 0
                                    leftincrease(q) = True    'use land hairs
                                End If
                            End If

                            If height(q) = 1 Then
                                ' Example for q = 2: r = 5 is the neighbour's side facing back,
                                ' and p = 4 and k = 6 are the neighbour's sides either side of it.
                                r = q + 3 'index to other side hex
                                If r > 6 Then r = r - 6
                                p = r - 1
                                If p < 1 Then p = 6
                                k = r + 1
                                If k > 6 Then k = 1
                                ' The clause on the neighbour's height minus 2 allows a neighbour
                                ' at most one level above this contour. For a contour at level 2,
                                ' a neighbour at 3 passes and one at 4 does not.
                                If (height(m) = 0 Or neighbourhm(q).HexRiverHeight(p) > 0) And (height(l) = 0 Or neighbourhm(q).HexRiverHeight(k) > 0) AndAlso (neighbourhm(q).maxLines > 0 And (neighbourhm(q).HexRiverHeight(p) > 0 Or neighbourhm(q).HexRiverHeight(k) > 0)) AndAlso neighbourhm(q).cHeight - 2 < n.lineHeightLevel(h) AndAlso Not (h = 1 And neighbourhm(q).lineHeightLevel(h) = n.lineHeightLevel(h)) Then
                                    ' Either flank neighbour carrying this contour level in the
                                    ' same slot lowers side q, so the line runs on towards that
                                    ' neighbour.
                                    If n.lineHeightLevel(h) = neighbourhm(m).lineHeightLevel(h) Then
                                        height(q) = 0
                                        leftincrease(q) = True
                                        horizontalHeight(q) = 0
                                    End If
                                    If n.lineHeightLevel(h) = neighbourhm(l).lineHeightLevel(h) Then
                                        height(q) = 0
                                        leftincrease(q) = True
                                        horizontalHeight(q) = 0
                                    End If
                                End If
                            End If
                        End If
                    Next
                    ' numheightmap is worked out only for sides still horizontal after the two
                    ' passes above. All other sides keep 0.
                    For q = 1 To 6
                        numheightmap(q) = 0
                        If horizontalHeight(q) = 1 Then
                            l = q - 1
                            m = q + 1
                            If l < 1 Then l = 6
                            If m > 6 Then m = 1
                            ' numheightmap is 1 when the left flank is higher, 2 when the right
                            ' flank is higher, and 0 when they are level. For sea hexes a land
                            ' flank counts as 9, above every sea depth.
                            If IsSea Then
                                hl = neighbourhm(l).cHeight
                                hr = neighbourhm(m).cHeight
                                If neighbourhm(l).seaHex = False Then hl = 9
                                If neighbourhm(m).seaHex = False Then hr = 9
                                If hl > hr Then
                                    numheightmap(q) = 1
                                End If
                                If hl < hr Then
                                    numheightmap(q) = 2
                                End If
                            Else
                                ' For land, the plain heights are compared. Example: a left flank
                                ' at 5 and a right flank at 3 give 1.
                                If neighbourhm(l).cHeight > neighbourhm(m).cHeight Then
                                    numheightmap(q) = 1
                                End If
                                If neighbourhm(l).cHeight < neighbourhm(m).cHeight Then
                                    numheightmap(q) = 2
                                End If
                            End If


                            If IsSea = False Then
                                ' Flank rivers are read at side - 1 like the other river lookups,
                                ' and are ignored when their river height is below 1.
                                leftRiverNumber = game.Data.MapObj(0).HexObj(cx, cy).RiverType(l - 1)
                                If leftRiverNumber > -1 Then
                                    If game.Data.RiverTypeObj(leftRiverNumber).GetRiverHeight(game, cx, cy, l - 1) < 1 Then leftRiverNumber = -1
                                End If
                                rightRiverNumber = game.Data.MapObj(0).HexObj(cx, cy).RiverType(m - 1)
                                If rightRiverNumber > -1 Then
                                    If game.Data.RiverTypeObj(rightRiverNumber).GetRiverHeight(game, cx, cy, m - 1) < 1 Then rightRiverNumber = -1
                                End If
                                ' A raised river on a flank overrides the comparison when this
                                ' contour lies one level below the hex. The right side is checked
                                ' last, so it wins when both flanks have a river.
                                If leftRiverNumber > -1 Then
                                    ' Example: a hex at height 4 drawing its contour at level 3,
                                    ' with a river on the left flank, gets numheightmap 2.
                                    p = 1
                                    If n.lineHeightLevel(h) = n.cHeight - p Then numheightmap(q) = 2
                                End If
                                If rightRiverNumber > -1 Then
                                    p = 1
                                    If n.lineHeightLevel(h) = n.cHeight - p Then numheightmap(q) = 1
                                End If
                            End If

                            ' A side with both flanks raised, or one that faces off the map, gets
                            ' no horizontal piece.
                            If height(l) > 0 And height(m) > 0 Then
                                horizontalHeight(q) = 0
                            End If
                            If n.neighbourCoord(q).onmap = False Then
                                horizontalHeight(q) = 0
                            End If
                        End If
                    Next

                    ' DOHEIGHT is set when any side finds this level in a different slot of its
                    ' neighbour. It selects the mixed drawing path below.
                    DOHEIGHT = False
                    For q = 1 To 6
                        If horizontalHeight(q) = 1 Then
                            ' Value 3 means neighbour q carries this same level in a different
                            ' slot, and maxlineheight keeps that slot for the transition piece.
                            ' Value 2 means there is no such match.
                            l = 999 'find other line on other side
                            ' Slots are searched from 1 upward, and the first match wins. A match
                            ' in the same slot h counts as no match, so that side keeps value 2.
                            For r = 1 To neighbourhm(q).maxLines
                                If neighbourhm(q).lineHeightLevel(r) = n.lineHeightLevel(h) Then
                                    l = r
                                    Exit For
                                End If
                            Next
                            If l < 999 And l <> h Then
                                horizontalHeight(q) = 3
                                maxlineheight(q) = l
                                DOHEIGHT = True
                            Else
                                horizontalHeight(q) = 2
                            End If
                        End If
                    Next
                    ' The transition pieces are drawn only when some side is low. Otherwise
                    ' DOHEIGHT alone draws nothing.
                    If DoHeightLowLand = True Then
                        ' The whole-hex sprite is picked from the six raised/low flags, and this
                        ' slot's shade and line are both drawn from that sheet position.
                        If DOHEIGHT = False Then
                            'use land hairs
                            l = game.SPRITE64(height(1), height(2), height(3), height(4), height(5), height(6))

                            ' c comes from the contour's own level, not from the hex height.
                            ' Example: a land contour at level 1 uses c = 50 with the default
                            ' table.
                            c = LineColour(n.lineHeightLevel(h))
                            maxLineWidthLevel = n.lineHeightLevel(h)
                            ' For c of 0 or 255 the shade is skipped and g is left as it was, but
                            ' the line below is still drawn.
                            If c > 0 And c < 255 Then
                                ' Two layers of alpha a then b cover a + b(1 - a), so this b makes
                                ' the stack reach c. Example: with g = 20 already laid and c = 50,
                                ' ffa = 255 * 30 / 235, about 33, and 20 then 33 together cover
                                ' about 50/255.
                                ffa = (255 * (c - g)) / (255 - g)
                                ' Line slots 1-3 each have their own sheet. Any other slot draws
                                ' nothing.
                                If h = 1 Then
                                    DrawMod.DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_SHADOW1, Zoom), New Rectangle(game.SHEETX(l) * usewidth, game.SHEETY(l) * useheight, usewidth, useheight), New Rectangle(tx, ty, usewidth, useheight), DrawHeightBlendRed(maxLineWidthLevel), DrawHeightBlendGreen(maxLineWidthLevel), DrawHeightBlendBlue(maxLineWidthLevel), ffa / 255, Nothing)
                                End If
                                If h = 2 Then
                                    DrawMod.DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_SHADOW2, Zoom), New Rectangle(game.SHEETX(l) * usewidth, game.SHEETY(l) * useheight, usewidth, useheight), New Rectangle(tx, ty, usewidth, useheight), DrawHeightBlendRed(maxLineWidthLevel), DrawHeightBlendGreen(maxLineWidthLevel), DrawHeightBlendBlue(maxLineWidthLevel), ffa / 255, Nothing)
                                End If
                                If h = 3 Then
                                    DrawMod.DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_SHADOW3, Zoom), New Rectangle(game.SHEETX(l) * usewidth, game.SHEETY(l) * useheight, usewidth, useheight), New Rectangle(tx, ty, usewidth, useheight), DrawHeightBlendRed(maxLineWidthLevel), DrawHeightBlendGreen(maxLineWidthLevel), DrawHeightBlendBlue(maxLineWidthLevel), ffa / 255, Nothing)
                                End If
                                ' g now holds this slot's alpha, so the next slot down adds only
                                ' what is left to reach its own value.
                                g = c

                            End If

                            ' An alpha of exactly 1 copies the line untinted. Any other value
                            ' tints it, so the sea default of 0 lays the line at zero alpha.
                            If LineBlendAlpha(maxLineWidthLevel) = 1 Then
                                If h = 1 Then
                                    DrawMod.DrawSimplePart2(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE1, Zoom), New Rectangle(game.SHEETX(l) * usewidth, game.SHEETY(l) * useheight, usewidth, useheight), New Rectangle(tx, ty, usewidth, useheight))
                                End If
                                If h = 2 Then
                                    DrawMod.DrawSimplePart2(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE2, Zoom), New Rectangle(game.SHEETX(l) * usewidth, game.SHEETY(l) * useheight, usewidth, useheight), New Rectangle(tx, ty, usewidth, useheight))
                                End If
                                If h = 3 Then
                                    DrawMod.DrawSimplePart2(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE3, Zoom), New Rectangle(game.SHEETX(l) * usewidth, game.SHEETY(l) * useheight, usewidth, useheight), New Rectangle(tx, ty, usewidth, useheight))
                                End If
                                'draw line
                            Else
                                If h = 1 Then
                                    DrawMod.DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE1, Zoom), New Rectangle(game.SHEETX(l) * usewidth, game.SHEETY(l) * useheight, usewidth, useheight), New Rectangle(tx, ty, usewidth, useheight), LineBlendRed(maxLineWidthLevel), LineBlendGreen(maxLineWidthLevel), LineBlendBlue(maxLineWidthLevel), LineBlendAlpha(maxLineWidthLevel), Nothing)
                                End If
                                If h = 2 Then
                                    DrawMod.DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE2, Zoom), New Rectangle(game.SHEETX(l) * usewidth, game.SHEETY(l) * useheight, usewidth, useheight), New Rectangle(tx, ty, usewidth, useheight), LineBlendRed(maxLineWidthLevel), LineBlendGreen(maxLineWidthLevel), LineBlendBlue(maxLineWidthLevel), LineBlendAlpha(maxLineWidthLevel), Nothing)
                                End If
                                If h = 3 Then
                                    DrawMod.DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE3, Zoom), New Rectangle(game.SHEETX(l) * usewidth, game.SHEETY(l) * useheight, usewidth, useheight), New Rectangle(tx, ty, usewidth, useheight), LineBlendRed(maxLineWidthLevel), LineBlendGreen(maxLineWidthLevel), LineBlendBlue(maxLineWidthLevel), LineBlendAlpha(maxLineWidthLevel), Nothing)
                                End If
                            End If
                        ElseIf DOHEIGHT = True Then
                            'use other raised variations for this line level

                            maxheightdone = g
                            ' q = 0 always takes the last branch, so the centre always comes from
                            ' the whole-hex sprite, cropped.
                            For q = 0 To 6
                                ' Sides 1-3 use transition pieces only from slot 2 upward. The row
                                ' is 2 * (q - 1), plus 1 when the left flank is higher. Example: q
                                ' = 2, left higher, matched slot 1, h = 3 gives row 3, column 2.
                                If q >= 1 And q <= 3 And horizontalHeight(q) = 3 And h > 1 Then
                                    ' Every part of this slot blends against the same g, and
                                    ' maxheightdone keeps the largest c drawn, which becomes g
                                    ' once all seven parts are done. l, m and p are zeroed here,
                                    ' so the whole-hex branch picks its sprite again rather than
                                    ' reusing l.
                                    l = 0
                                    m = 0
                                    p = 0
                                    rowA = (q - 1) * 2
                                    colA = 0
                                    If numheightmap(q) = 1 Then
                                        rowA = rowA + 1
                                    End If
                                    ' Columns by (matched slot, h): (1,2) gives 0, (3,2) gives 1,
                                    ' (1,3) gives 2, (2,3) gives 3. Any other pair stays in column
                                    ' 0.
                                    If maxlineheight(q) = 1 And h = 2 Then colA = 0
                                    If maxlineheight(q) = 3 And h = 2 Then colA = 1
                                    If maxlineheight(q) = 1 And h = 3 Then colA = 2
                                    If maxlineheight(q) = 2 And h = 3 Then colA = 3

                                    ' Example of the cropped source at zoom 1: for q = 2 at column
                                    ' 2, row 3, the read is x = 2*128 + 96 = 352 and y = 3*96 + 0
                                    ' = 288, size 32x48. It is drawn at (tx + 96, ty).
                                    c = LineColour(n.lineHeightLevel(h))
                                    transLevelA = n.lineHeightLevel(h)
                                    If c > 0 And c < 255 Then
                                        ffa = (255 * (c - g)) / (255 - g)
                                        DrawMod.DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_TRANS_SHADOW, Zoom), New Rectangle((colA * usewidth) + heightmapadjust(q), (rowA * useheight) + heightmapadjusty(q), heightmapadjustwidth(q), heightmapadjustheight(q)), New Rectangle(tx + heightmapadjust(q), ty + heightmapadjusty(q), heightmapadjustwidth(q), heightmapadjustheight(q)), DrawHeightBlendRed(transLevelA), DrawHeightBlendGreen(transLevelA), DrawHeightBlendBlue(transLevelA), ffa / 255, Nothing)
                                        If c > maxheightdone Then maxheightdone = c
                                    End If

                                    ' Same alpha rule as the whole-hex lines: exactly 1 copies the
                                    ' transition line untinted, and any other value tints it.
                                    If LineBlendAlpha(transLevelA) = 1 Then
                                        DrawMod.DrawSimplePart2(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_TRANS_LINE, Zoom), New Rectangle((colA * usewidth) + heightmapadjust(q), (rowA * useheight) + heightmapadjusty(q), heightmapadjustwidth(q), heightmapadjustheight(q)), New Rectangle(tx + heightmapadjust(q), ty + heightmapadjusty(q), heightmapadjustwidth(q), heightmapadjustheight(q)))
                                    Else
                                        DrawMod.DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_TRANS_LINE, Zoom), New Rectangle((colA * usewidth) + heightmapadjust(q), (rowA * useheight) + heightmapadjusty(q), heightmapadjustwidth(q), heightmapadjustheight(q)), New Rectangle(tx + heightmapadjust(q), ty + heightmapadjusty(q), heightmapadjustwidth(q), heightmapadjustheight(q)), LineBlendRed(transLevelA), LineBlendGreen(transLevelA), LineBlendBlue(transLevelA), LineBlendAlpha(transLevelA), Nothing)
                                    End If
                                ElseIf q >= 4 And q <= 6 And horizontalHeight(q) = 3 And maxlineheight(q) = 1 Then
                                    ' Sides 4-6 use a transition piece only when the match is in
                                    ' slot 1. The possible columns are 0 at h = 2 and 2 at h = 3
                                    ' for side 4, and 3 at h = 2 and 1 at h = 3 for sides 5 and 6.
                                    ' The other column cases are not reached in this branch.
                                    l = 0
                                    m = 0
                                    p = 0
                                    ' Side 4 uses row 6, side 5 uses 8 + 2 = 10 and side 6 uses 10
                                    ' - 2 = 8, each plus 1 when the right flank is higher. This
                                    ' mirrors the left-flank test for sides 1-3. Example: side 5
                                    ' with the right flank higher reads row 11.
                                    rowB = (q - 1) * 2
                                    colB = 0
                                    If q = 5 Then rowB = rowB + 2
                                    If q = 6 Then rowB = rowB - 2
                                    If numheightmap(q) = 2 Then
                                        rowB = rowB + 1
                                    End If
                                    If q = 4 Then
                                        If maxlineheight(q) = 1 And h = 2 Then colB = 0
                                        If maxlineheight(q) = 3 And h = 2 Then colB = 1
                                        If maxlineheight(q) = 1 And h = 3 Then colB = 2
                                        If maxlineheight(q) = 2 And h = 3 Then colB = 3
                                    ElseIf q = 5 Or q = 6 Then
                                        If maxlineheight(q) = 1 And h = 2 Then colB = 3
                                        If maxlineheight(q) = 3 And h = 2 Then colB = 2
                                        If maxlineheight(q) = 1 And h = 3 Then colB = 1
                                        If maxlineheight(q) = 2 And h = 3 Then colB = 0
                                    End If

                                    c = LineColour(n.lineHeightLevel(h))
                                    transLevelB = n.lineHeightLevel(h)
                                    If c > 0 And c < 255 Then
                                        ffa = (255 * (c - g)) / (255 - g)
                                        DrawMod.DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_TRANS_SHADOW, Zoom), New Rectangle((colB * usewidth) + heightmapadjust(q), (rowB * useheight) + heightmapadjusty(q), heightmapadjustwidth(q), heightmapadjustheight(q)), New Rectangle(tx + heightmapadjust(q), ty + heightmapadjusty(q), heightmapadjustwidth(q), heightmapadjustheight(q)), DrawHeightBlendRed(transLevelB), DrawHeightBlendGreen(transLevelB), DrawHeightBlendBlue(transLevelB), ffa / 255, Nothing)
                                        If c > maxheightdone Then maxheightdone = c
                                    End If

                                    If LineBlendAlpha(transLevelB) = 1 Then
                                        DrawMod.DrawSimplePart2(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_TRANS_LINE, Zoom), New Rectangle((colB * usewidth) + heightmapadjust(q), (rowB * useheight) + heightmapadjusty(q), heightmapadjustwidth(q), heightmapadjustheight(q)), New Rectangle(tx + heightmapadjust(q), ty + heightmapadjusty(q), heightmapadjustwidth(q), heightmapadjustheight(q)))
                                    Else
                                        DrawMod.DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_TRANS_LINE, Zoom), New Rectangle((colB * usewidth) + heightmapadjust(q), (rowB * useheight) + heightmapadjusty(q), heightmapadjustwidth(q), heightmapadjustheight(q)), New Rectangle(tx + heightmapadjust(q), ty + heightmapadjusty(q), heightmapadjustwidth(q), heightmapadjustheight(q)), LineBlendRed(transLevelB), LineBlendGreen(transLevelB), LineBlendBlue(transLevelB), LineBlendAlpha(transLevelB), Nothing)
                                    End If

                                Else
                                    ' Parts not covered by a transition piece, including the
                                    ' centre, are cut from the whole-hex sprite at the same
                                    ' offsets used for the target.
                                    l = game.SPRITE64(height(1), height(2), height(3), height(4), height(5), height(6))

                                    c = LineColour(n.lineHeightLevel(h))
                                    partLevel = n.lineHeightLevel(h)
                                    If c > 0 And c < 255 Then
                                        ffa = (255 * (c - g)) / (255 - g)
                                        If h = 1 Then
                                            DrawMod.DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_SHADOW1, Zoom), New Rectangle((game.SHEETX(l) * usewidth) + heightmapadjust(q), (game.SHEETY(l) * useheight) + heightmapadjusty(q), heightmapadjustwidth(q), heightmapadjustheight(q)), New Rectangle(tx + heightmapadjust(q), ty + heightmapadjusty(q), heightmapadjustwidth(q), heightmapadjustheight(q)), DrawHeightBlendRed(partLevel), DrawHeightBlendGreen(partLevel), DrawHeightBlendBlue(partLevel), ffa / 255, Nothing)
                                        End If
                                        If h = 2 Then
                                            DrawMod.DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_SHADOW2, Zoom), New Rectangle((game.SHEETX(l) * usewidth) + heightmapadjust(q), (game.SHEETY(l) * useheight) + heightmapadjusty(q), heightmapadjustwidth(q), heightmapadjustheight(q)), New Rectangle(tx + heightmapadjust(q), ty + heightmapadjusty(q), heightmapadjustwidth(q), heightmapadjustheight(q)), DrawHeightBlendRed(partLevel), DrawHeightBlendGreen(partLevel), DrawHeightBlendBlue(partLevel), ffa / 255, Nothing)
                                        End If
                                        If h = 3 Then
                                            DrawMod.DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_SHADOW3, Zoom), New Rectangle((game.SHEETX(l) * usewidth) + heightmapadjust(q), (game.SHEETY(l) * useheight) + heightmapadjusty(q), heightmapadjustwidth(q), heightmapadjustheight(q)), New Rectangle(tx + heightmapadjust(q), ty + heightmapadjusty(q), heightmapadjustwidth(q), heightmapadjustheight(q)), DrawHeightBlendRed(partLevel), DrawHeightBlendGreen(partLevel), DrawHeightBlendBlue(partLevel), ffa / 255, Nothing)
                                        End If
                                        If c > maxheightdone Then maxheightdone = c
                                    End If


                                    ' The same line rule applies to the cropped part of the slot's
                                    ' own line sheet. Slots other than 1-3 draw nothing here
                                    ' either.
                                    If LineBlendAlpha(partLevel) = 1 Then
                                        If h = 1 Then
                                            DrawMod.DrawSimplePart2(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE1, Zoom), New Rectangle((game.SHEETX(l) * usewidth) + heightmapadjust(q), (game.SHEETY(l) * useheight) + heightmapadjusty(q), heightmapadjustwidth(q), heightmapadjustheight(q)), New Rectangle(tx + heightmapadjust(q), ty + heightmapadjusty(q), heightmapadjustwidth(q), heightmapadjustheight(q)))
                                        End If
                                        If h = 2 Then
                                            DrawMod.DrawSimplePart2(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE2, Zoom), New Rectangle((game.SHEETX(l) * usewidth) + heightmapadjust(q), (game.SHEETY(l) * useheight) + heightmapadjusty(q), heightmapadjustwidth(q), heightmapadjustheight(q)), New Rectangle(tx + heightmapadjust(q), ty + heightmapadjusty(q), heightmapadjustwidth(q), heightmapadjustheight(q)))
                                        End If
                                        If h = 3 Then
                                            DrawMod.DrawSimplePart2(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE3, Zoom), New Rectangle((game.SHEETX(l) * usewidth) + heightmapadjust(q), (game.SHEETY(l) * useheight) + heightmapadjusty(q), heightmapadjustwidth(q), heightmapadjustheight(q)), New Rectangle(tx + heightmapadjust(q), ty + heightmapadjusty(q), heightmapadjustwidth(q), heightmapadjustheight(q)))
                                        End If
                                    Else
                                        If h = 1 Then
                                            DrawMod.DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE1, Zoom), New Rectangle((game.SHEETX(l) * usewidth) + heightmapadjust(q), (game.SHEETY(l) * useheight) + heightmapadjusty(q), heightmapadjustwidth(q), heightmapadjustheight(q)), New Rectangle(tx + heightmapadjust(q), ty + heightmapadjusty(q), heightmapadjustwidth(q), heightmapadjustheight(q)), LineBlendRed(partLevel), LineBlendGreen(partLevel), LineBlendBlue(partLevel), LineBlendAlpha(partLevel), Nothing)
                                        End If
                                        If h = 2 Then
                                            DrawMod.DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE2, Zoom), New Rectangle((game.SHEETX(l) * usewidth) + heightmapadjust(q), (game.SHEETY(l) * useheight) + heightmapadjusty(q), heightmapadjustwidth(q), heightmapadjustheight(q)), New Rectangle(tx + heightmapadjust(q), ty + heightmapadjusty(q), heightmapadjustwidth(q), heightmapadjustheight(q)), LineBlendRed(partLevel), LineBlendGreen(partLevel), LineBlendBlue(partLevel), LineBlendAlpha(partLevel), Nothing)
                                        End If
                                        If h = 3 Then
                                            DrawMod.DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE3, Zoom), New Rectangle((game.SHEETX(l) * usewidth) + heightmapadjust(q), (game.SHEETY(l) * useheight) + heightmapadjusty(q), heightmapadjustwidth(q), heightmapadjustheight(q)), New Rectangle(tx + heightmapadjust(q), ty + heightmapadjusty(q), heightmapadjustwidth(q), heightmapadjustheight(q)), LineBlendRed(partLevel), LineBlendGreen(partLevel), LineBlendBlue(partLevel), LineBlendAlpha(partLevel), Nothing)
                                        End If
                                    End If
                                End If
                            Next

                            ' g takes the strongest alpha laid in this slot, or keeps its old
                            ' value if the c test skipped every shade.
                            g = maxheightdone
                        End If
                    End If
                End If
                h = h + (-1)
            Loop

            ' Each marked side draws one shade piece and one line piece from the transition
            ' sheets, at column 4 or 5 and row q - 1, over the full target cell.
            If DoRiver And IsSea = False Then
                For q = 1 To 6
                    If riverheightstate(q) = 1 And n.cHeight > 0 Then

                        ' Column 5 is used when the hex and both neighbours q and i share one
                        ' height and neighbour q's second contour lies one level lower.
                        riverCol = 4
                        riverRow = q - 1
                        i = q - 1
                        If i < 1 Then i = 6
                        ' The AndAlso stops slot 2 from being read when neighbour q has fewer than
                        ' two lines.
                        If n.cHeight = neighbourhm(q).cHeight And n.cHeight = neighbourhm(i).cHeight And neighbourhm(q).maxLines > 1 AndAlso neighbourhm(q).lineHeightLevel(2) = n.cHeight - 1 Then
                            riverCol = 5
                        End If
                        ' g restarts at the hex's own shade for each side, so every river piece
                        ' blends from the base fill. Because the height is above 0, the level
                        ' below is at least 0.
                        g = LineColour(n.cHeight)
                        ' Example with the default land table: a hex at height 3 has g = 20 and c
                        ' = LineColour(2) = 32, so ffa = 255 * 12 / 235, about 13.
                        c = LineColour(n.cHeight - 1)
                        riverLevel = n.cHeight - 1
                        If c > 0 And c < 255 Then
                            ffa = (255 * (c - g)) / (255 - g)
                            DrawMod.DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_TRANS_SHADOW, Zoom), New Rectangle(riverCol * usewidth, riverRow * useheight, usewidth, useheight), New Rectangle(tx, ty, usewidth, useheight), DrawHeightBlendRed(riverLevel), DrawHeightBlendGreen(riverLevel), DrawHeightBlendBlue(riverLevel), ffa / 255, Nothing)
                            g = c
                        End If

                        ' The line piece uses the level below the hex with the same rule: an alpha
                        ' of exactly 1 copies it untinted, and any other value tints it.
                        If LineBlendAlpha(riverLevel) = 1 Then
                            DrawMod.DrawSimplePart2(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_TRANS_LINE, Zoom), New Rectangle(riverCol * usewidth, riverRow * useheight, usewidth, useheight), New Rectangle(tx, ty, usewidth, useheight))
                        Else
                            DrawMod.DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_TRANS_LINE, Zoom), New Rectangle(riverCol * usewidth, riverRow * useheight, usewidth, useheight), New Rectangle(tx, ty, usewidth, useheight), LineBlendRed(riverLevel), LineBlendGreen(riverLevel), LineBlendBlue(riverLevel), LineBlendAlpha(riverLevel), Nothing)
                        End If
                    End If
                Next
            End If
        End If

    End Sub

End Class
