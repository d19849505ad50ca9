''' <summary>
''' Draws and drives the 75-pixel bar across the top of the game screen. dostuff paints everything
''' into the window's own bitmap: tiled grid pieces, the current regime's roundel, the round or date
''' text, political points, an optional victory-point meter, the MAP/HIS pair, the row of view tabs
''' and the end-turn arrow. Each tab is registered as a mouse region whose data code
''' HandleMouseClick and HandleKeyPress switch on. A click writes the chosen view into
''' game.EditObj.SetViewMode2, repaints, and returns build-step commands so the host rebuilds the
''' windows underneath. While the AI is moving or history mode is starting up, dostuff draws a
''' reduced bar with no view tabs or end-turn button, and a mini-map button instead. The hex, scope
''' and resource helpers draw into a supplied Graphics and add their own tooltip regions, which
''' HandleToolTip turns into a title and text.
''' </summary>
Public Class ResourceWindowClass2
    Inherits WindowClass

    Dim Info1Id As Integer
    Dim info2id As Integer
    Dim ShowString As String
    Dim ShowTime As Date

    ''' <summary>
    ''' Bar size in pixels, set in the constructor to the screen width and 75. dostuff sizes its
    ''' background from these and anchors the right-hand pieces to w.
    ''' </summary>
    Dim w As Integer
    Dim h As Integer

    ''' <summary>
    ''' Copy of game.EditObj.SetViewMode2 taken at the start of each dostuff pass. It decides which
    ''' tab is drawn raised and which tab index is blanked to -1; 0 means no view is open and the
    ''' map shows through.
    ''' </summary>
    Dim CurrentView As Integer

    ''' <summary>
    ''' Indices into MouseRect for the view tabs, each stored straight after its AddMouse call.
    ''' HandleKeyPress uses them to fake a click on a tab for an F-key. The value -1 means the tab
    ''' is not clickable this pass, either because it was not drawn or because its view is already
    ''' open.
    ''' </summary>
    Dim tab1 As Integer
    Dim tab2 As Integer
    Dim tab3 As Integer
    Dim tab4 As Integer
    Dim tab5 As Integer
    Dim tab6 As Integer
    Dim tab7 As Integer
    Dim tab8 As Integer
    Dim tab9 As Integer

    ''' <summary>
    ''' Mouse-region indices of the MAP tab in history start-up and of the HIS tab in normal play,
    ''' stored when those tabs are drawn as clickable.
    ''' </summary>
    Dim screenMap As Integer
    Dim screenHis As Integer

    ''' <summary>
    ''' Reset to -1 together with the other tab indices at the start of DrawTabs.
    ''' </summary>
    Dim tab13 As Integer
    Dim tab11 As Integer
    Dim tab12 As Integer

    ''' <summary>
    ''' Labels fetched once in the constructor from GetUDSmanagementTabName for slots 1, 2 and 3.
    ''' </summary>
    Dim tab13name As String
    Dim tab11name As String
    Dim tab12name As String

    ''' <summary>
    ''' Ids of sub-parts added with AddSubPart; 0 means none exists. dostuff removes every nonzero
    ''' one and zeroes it before repainting, so a redraw never leaves a second copy of a button
    ''' behind.
    ''' </summary>
    Dim butNextTurnId As Integer
    Dim butNextTurnId2 As Integer
    Dim butHistoryId As Integer
    Dim butPlayId As Integer

    ''' <summary>
    ''' Data code of the clickable tab under the pointer, or -1 after the pointer leaves all tabs.
    ''' DrawOneTab receives a hover flag made by comparing this with each tab's code, so the value
    ''' has to be set before dostuff runs.
    ''' </summary>
    Dim MouseOverWhichTab As Integer

    ''' <summary>
    ''' Sub-part id of the DIARY text button that DrawResources adds. HandleMouseClick maps a click
    ''' on it to the Loading build step.
    ''' </summary>
    Dim cinButId As Integer

    ''' <summary>
    ''' DrawVP's cache of both regimes' kill counts and of the map VP totals. The values are filled
    ''' while game.EditObj.resourceVpCacheSet is False and reused while it is True, so repeated
    ''' redraws skip the full map scan and the kill queries.
    ''' </summary>
    Dim cacheKillA As Integer
    Dim cacheKillB As Integer
    Dim cacheTotalVp As Integer
    Dim cacheVpA As Integer

    ''' <summary>
    ''' Takes the game, the window drawn below this bar and its rectangle, builds the bar, and may
    ''' open the round-one help view before the first paint.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, ByRef tLowerWindow As WindowClass, ByRef tLowerRect As Rectangle)

        ' Base window is the full screen width by 75 pixels; the last argument goes to WindowClass
        ' as given.
        MyBase.New(tGame, tGame.ScreenWidth, 75, 8)
        Me.NewGfx = True

        ' Clearing the shared cache flag makes the first DrawVP of this instance recount kills and
        ' map VP instead of reusing numbers cached by an earlier bar.
        game.EditObj.resourceVpCacheSet = False
        Me.w = tGame.ScreenWidth
        Me.h = 75
        Me.LowerWindow = tLowerWindow
        Me.LowerRect = tLowerRect

        Me.CurrentView = 0

        ' Only on a human turn that is not history start-up, and only once per session flag, round
        ' 1 opens view 9 when rule variable 988 is positive. helpAlreadyOpened stops this from
        ' happening again when the bar is rebuilt later in the same round.
        If game.AIRunning = False And game.EditObj.AIMoving = False And game.EditObj.OrderType <> OrderEnum.StartingUp Then
            If game.EditObj.helpAlreadyOpened = False And game.Data.Round = 1 Then
                If game.Data.RuleVar(988) > 0 Then
                    game.EditObj.helpAlreadyOpened = True
                    Me.CurrentView = 9
                    ' SetViewMode2 must be set as well, because dostuff overwrites CurrentView
                    ' from it at every repaint.
                    game.EditObj.SetViewMode2 = 9
                End If
            End If
        End If

        ' The management tab names are read once here, not on every repaint.
        Me.tab11name = game.HandyFunctionsObj.GetUDSmanagementTabName(1, False)
        Me.tab12name = game.HandyFunctionsObj.GetUDSmanagementTabName(2, False)
        Me.tab13name = game.HandyFunctionsObj.GetUDSmanagementTabName(3, False)

        ' First full paint. It also creates the end-turn button and the mouse regions that the
        ' input handlers depend on.
        Me.dostuff()

    End Sub


    ''' <summary>
    ''' Keeps the hover highlight in step with the pointer. It repaints only when the tab under the
    ''' mouse changes, so ordinary moves cost no redraw.
    ''' </summary>
    Public Overrides Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As WindowReturnClass
        Dim ret As New WindowReturnClass
        ret = MyBase.HandleMouseMove(x, y)

        ' The top 60 pixels always swallow clicks for the windows beneath, whether or not a tab is
        ' hit.
        If y < 60 Then
            ret.NoMouseClickBelow = True
        End If

        Dim i As Integer
        Dim overWhichTab As Integer = -1
        ' The loop runs from the last region to the first and keeps overwriting the match. When
        ' regions overlap, the one registered earliest in dostuff therefore wins.
        For i = Me.MouseCounter To 0 Step -1
            ' Only regions with a positive data code count. Tooltip-only regions and disabled tabs
            ' are registered with -1 and never highlight.
            If Me.MouseData(i) > 0 Then
                ' The comparisons are strict, so a pointer on the exact left or top edge of a
                ' region is outside it. HandleMouseClick and HandleToolTip use the same test.
                If x > Me.MouseRect(i).X And x < Me.MouseRect(i).X + Me.MouseRect(i).Width Then
                    If y > Me.MouseRect(i).Y And y < Me.MouseRect(i).Y + Me.MouseRect(i).Height Then
                        overWhichTab = Me.MouseData(i)
                    End If
                End If
            End If
        Next i
        ' Example: moving from the STATS tab (code 2) onto OOB (code 3) sets MouseOverWhichTab to
        ' 3, repaints once and flags the window as changed. Further moves inside OOB fall through
        ' to the plain return.
        If overWhichTab > 0 Then

            ' The mouseover sound plays only in EmpireStyle and only on a change of tab, not on
            ' every move inside one.
            If Me.MouseOverWhichTab <> overWhichTab Then
                If game.EmpireStyle Then
                    SoundMod.PlayAWave(game.AppPath & "sound/interface/mouseover.wav", game.EditObj, False, 0)
                End If
                Me.MouseOverWhichTab = overWhichTab
                Me.dostuff()
                ret.SetFlag(True)
                Return ret
            End If
        Else
            ' Leaving every tab clears the hover once and repaints, so the last highlighted tab
            ' returns to its normal look.
            If Me.MouseOverWhichTab > 0 Then
                Me.MouseOverWhichTab = -1
                Me.dostuff()
                ret.SetFlag(True)
                Return ret
            End If
        End If


        ' With no hover change, the base class result is returned unchanged apart from the
        ' NoMouseClickBelow flag set above.
        Return ret
    End Function


    ''' <summary>
    ''' A refresh rebuilds the whole bar. There is no partial redraw path.
    ''' </summary>
    Public Overrides Sub DoRefresh()
        Me.dostuff()
    End Sub

    ''' <summary>
    ''' Repaints the whole bar from the current game state. It removes old sub-parts, clears the
    ''' mouse regions, paints the layers back to front, and registers tabs and buttons again. Every
    ''' click, key or hover handler that changes a view calls it before returning, so the tab state
    ''' on screen matches SetViewMode2.
    ''' </summary>
    Public Sub dostuff()

        ' Copies the user's "don't show AI moves" preference into the game data on every repaint.
        game.Data.DontShowAIMove = game.EditObj.dontShowAImoves

        Dim g As Graphics

        ' aiMoving is True whenever the AI runs on the main loop or its thread, or EditObj reports
        ' an AI move. History start-up is treated the same way below, and both get the reduced
        ' bar.
        Dim aiMoving As Boolean = False
        If game.AIRunning = True Or game.AIThreadRunning = True Then
            aiMoving = True
        ElseIf game.AIRunning = False And game.AIThreadRunning = False And game.EditObj.AIMoving = True Then
            aiMoving = True
        End If

        If game.EditObj.OrderType = OrderEnum.StartingUp Then
            aiMoving = True
        End If

        ' Buttons are sub-parts that outlive the bitmap, so each one is removed here before the
        ' layout is rebuilt. Without this, every repaint would stack another end-turn arrow or
        ' diary button.
        If Me.cinButId > 0 Then
            Me.RemoveSubPart(Me.cinButId)
            Me.cinButId = 0
        End If

        If Me.butHistoryId > 0 Then
            Me.RemoveSubPart(Me.butHistoryId)
            Me.butHistoryId = 0
        End If

        If Me.butPlayId > 0 Then
            Me.RemoveSubPart(Me.butPlayId)
            Me.butPlayId = 0
        End If

        If Me.butNextTurnId > 0 Then
            Me.RemoveSubPart(Me.butNextTurnId)
            Me.butNextTurnId = 0
        End If

        If Me.butNextTurnId2 > 0 Then
            Me.RemoveSubPart(Me.butNextTurnId2)
            Me.butNextTurnId2 = 0
        End If


        ' The Then branch is deliberately empty. During an AI move or history start-up, any open
        ' view except the mini-map is forced back to 0, because its tab is not offered in that
        ' state.
        If game.AIRunning = False And game.EditObj.AIMoving = False And game.EditObj.OrderType <> OrderEnum.StartingUp Then
        Else
            If game.EditObj.SetViewMode2 = ViewEnum.MiniMap Then
            Else
                game.EditObj.SetViewMode2 = 0
            End If
        End If

        ' CurrentView follows SetViewMode2 after the forced reset above, so the tab backdrop and
        ' raised tab always match what is allowed.
        Me.CurrentView = game.EditObj.SetViewMode2

        ' Mouse regions are rebuilt from scratch on each pass. tab8 is reset because the mini-map
        ' button is only drawn during AI moves.
        Me.ClearMouse()
        Me.tab8 = -1
        ' Starts from a cleared bitmap of the bar's size; all later drawing goes onto Me.OwnBitmap
        ' through g.
        Me.NewBackGroundAndClearAll(Me.w, Me.h, -1)

        g = Graphics.FromImage(Me.OwnBitmap)


        Dim prect As Rectangle
        Dim rect As Rectangle

        ' When a view is open, a tab-shaped backdrop is drawn across the rectangle
        ' DrawMod.GetRectForTab returns for it. It has an 8-pixel left cap, a 16-pixel right cap
        ' and a middle tiled from a 160-pixel strip of the same bitmap.
        If Me.CurrentView > 0 Then
            Dim tabRect As Rectangle = DrawMod.GetRectForTab(Me.CurrentView, False)

            Dim pic As Bitmap = BitmapStore.GetBitmap(game.MARCTAB, 0)

            ' Source and destination here come in the order rect then prect: source is (0,20,8,75)
            ' of the tab bitmap and the destination is the left edge of the tab rectangle.
            rect = New Rectangle(0, 20, 8, 75)
            prect = New Rectangle(tabRect.X, 0, 8, 75)
            DrawMod.DrawSimplePart2(g, pic, rect, prect)

            pic = BitmapStore.GetBitmap(game.MARCTAB, 0)
            ' The right cap is the 16-pixel slice at x 170 of the source, placed so it ends
            ' exactly at the tab rectangle's right edge.
            prect = New Rectangle(170, 20, 16, 75)
            rect = New Rectangle(tabRect.X + tabRect.Width - 16, 0, 16, 75)
            DrawMod.DrawSimplePart2(g, pic, prect, rect)


            Dim x As Integer = tabRect.X + 8

            Dim block As Integer = 160
            ' Worked example: tabRect.X = 100 and Width = 200 put the caps at 100–108 and 284–300.
            ' The middle starts at x = 108 with a 160-pixel block reaching 268. The next block is
            ' cut to 284 − 268 = 16 so it meets the right cap, and x then jumps to 428, which ends
            ' the loop.
            While x < tabRect.X + tabRect.Width

                ' Shrinks only the last block, so the middle never paints over the right cap.
                If x + block > tabRect.X + tabRect.Width - 16 Then
                    block = tabRect.X + tabRect.Width - 16 - x
                End If

                pic = BitmapStore.GetBitmap(game.MARCTAB, 0)
                prect = New Rectangle(10, 20, block, 75)
                rect = New Rectangle(x, 0, block, 75)
                DrawMod.DrawSimplePart2(g, pic, prect, rect)

                x += 160
            End While

        End If

        ' Dark 5-pixel strips along the bottom edge, 320 pixels at the right and 250 at the left.
        ' Each is drawn only when the matching EditObj RightDown or LeftDown flag is False, and
        ' neither is drawn during an AI move.
        If aiMoving = False Then
            If game.EditObj.RightDown = False Then
                DrawMod.DrawBlock(g, w - 320, 70, 320, 5, 0, 0, 0, 200)
            End If
            If game.EditObj.LeftDown = False Then
                DrawMod.DrawBlock(g, 0, 70, 250, 5, 0, 0, 0, 200)
            End If
        End If

        ' Seven 42-pixel grid tiles from the left edge at y 35. The six plain tiles use the piece
        ' at source x 44 and the last one the end piece at source x 87, so the row reaches x 294.
        Dim tx As Integer = 0
        Dim ty As Integer = 35
        Dim bp As Bitmap
        For i As Integer = 0 To 6
            If i = 6 Then
                bp = BitmapStore.GetBitmap(game.DC4_GRIDBAR, 0)
                prect = New Rectangle(87, 87, 42, 42)
                rect = New Rectangle(tx, ty, 42, 42)
                DrawMod.DrawSimplePart2(g, bp, prect, rect)
            Else
                bp = BitmapStore.GetBitmap(game.DC4_GRIDBAR, 0)
                prect = New Rectangle(44, 87, 42, 42)
                rect = New Rectangle(tx, ty, 42, 42)
                DrawMod.DrawSimplePart2(g, bp, prect, rect)
            End If


            tx += 42
        Next i

        ' Right-hand rows are laid out leftwards starting at the screen width. The first tile of
        ' each row sits just past the visible edge, and the final, leftmost tile uses the cap
        ' piece at source x 1.
        If aiMoving = False Then
            tx = game.ScreenWidth
            ty = 35
            ' Ten tiles at y 35. With a 1280-pixel screen the cap lands at 1280 − 9 × 42 = 902.
            For i As Integer = 0 To 9
                If i = 9 Then
                    bp = BitmapStore.GetBitmap(game.DC4_GRIDBAR, 0)
                    prect = New Rectangle(1, 87, 42, 42)
                    rect = New Rectangle(tx, ty, 42, 42)
                    DrawMod.DrawSimplePart2(g, bp, prect, rect)
                Else
                    bp = BitmapStore.GetBitmap(game.DC4_GRIDBAR, 0)
                    prect = New Rectangle(44, 87, 42, 42)
                    rect = New Rectangle(tx, ty, 42, 42)
                    DrawMod.DrawSimplePart2(g, bp, prect, rect)
                End If


                tx -= 42
            Next i


            ' Twenty-three tiles at y 5. The cap lands at ScreenWidth − 22 × 42, e.g. 356 on a
            ' 1280-pixel screen, so this row spans most of the bar.
            tx = game.ScreenWidth
            ty = 5
            For i As Integer = 0 To 22
                If i = 22 Then
                    bp = BitmapStore.GetBitmap(game.DC4_GRIDBAR, 0)
                    prect = New Rectangle(1, 87, 42, 42)
                    rect = New Rectangle(tx, ty, 42, 42)
                    DrawMod.DrawSimplePart2(g, bp, prect, rect)
                Else
                    bp = BitmapStore.GetBitmap(game.DC4_GRIDBAR, 0)
                    prect = New Rectangle(44, 87, 42, 42)
                    rect = New Rectangle(tx, ty, 42, 42)
                    DrawMod.DrawSimplePart2(g, bp, prect, rect)
                End If


                tx -= 42
            Next i
        Else
            ' During AI moves a single row of eleven tiles starts 30 pixels further right at y −3.
            ' Its cap lands at ScreenWidth + 30 − 420, e.g. 890 on a 1280-pixel screen.
            tx = game.ScreenWidth + 30
            ty = -3
            For i As Integer = 0 To 10
                If i = 10 Then
                    bp = BitmapStore.GetBitmap(game.DC4_GRIDBAR, 0)
                    prect = New Rectangle(1, 87, 42, 42)
                    rect = New Rectangle(tx, ty, 42, 42)
                    DrawMod.DrawSimplePart2(g, bp, prect, rect)
                Else
                    bp = BitmapStore.GetBitmap(game.DC4_GRIDBAR, 0)
                    prect = New Rectangle(44, 87, 42, 42)
                    rect = New Rectangle(tx, ty, 42, 42)
                    DrawMod.DrawSimplePart2(g, bp, prect, rect)
                End If


                tx -= 42
            Next i
        End If


        ' The thin horizontal bar graphic is tiled every 256 pixels across the full width at the
        ' top.
        tx = 0 : ty = 0
        While tx < game.ScreenWidth
            bp = BitmapStore.GetBitmap(game.DC4_SMALLBARHORIZ, 0)
            DrawMod.DrawSimple(g, bp, tx, ty)
            tx += 256
        End While


        tx = 0 : ty = 5


        ' The top-left row has 8 tiles normally and 10 when rule variable 708 is positive, which
        ' is the same test that adds DrawVP. The row then ends at x 420 instead of 336, past the
        ' meter's right end at 383.
        Dim gridSquaresFirstPart As Integer = 7
        If game.Data.RuleVar(708) > 0 Then
            gridSquaresFirstPart = 9
        End If


        ' The loop runs from 0 to gridSquaresFirstPart inclusive, so the count is one more than
        ' the variable. Only the last tile uses the end piece at source x 87.
        For i As Integer = 0 To gridSquaresFirstPart
            If i = gridSquaresFirstPart Then
                bp = BitmapStore.GetBitmap(game.DC4_GRIDBAR, 0)
                prect = New Rectangle(87, 87, 42, 42)
                rect = New Rectangle(tx, ty, 42, 42)
                DrawMod.DrawSimplePart2(g, bp, prect, rect)
            Else
                bp = BitmapStore.GetBitmap(game.DC4_GRIDBAR, 0)
                prect = New Rectangle(44, 87, 42, 42)
                rect = New Rectangle(tx, ty, 42, 42)
                DrawMod.DrawSimplePart2(g, bp, prect, rect)
            End If

            tx = tx + 42
        Next

        ' The date or round line is drawn in every state, including AI moves and history start-up.
        Me.DrawDate(g)

        ' Political points, view tabs and the VP meter are only shown on a human turn outside
        ' history start-up.
        If aiMoving = False Then
            Me.DrawPP(g)
            Me.DrawTabs(g)

            If game.Data.RuleVar(708) > 0 Then
                Me.DrawVP(g)
            End If
        Else
            ' While the AI moves, the only view control is a MINI button that opens the mini-map.
            ' It is hidden when the mini-map is already open, because then it would lead nowhere
            ' new.
            If aiMoving = True And game.EditObj.SetViewMode2 <> ViewEnum.MiniMap Then


                ' On screens 1040 pixels wide or less, the 78×33 button graphic is squeezed into
                ' 50×33 and the label is centred in 53 pixels. Wider screens draw it full size
                ' with a 75-pixel click region.
                If game.ScreenWidth <= 1040 Then
                    ' x is the larger of half width + 458 and the space left of the mini-map. For
                    ' a 1024-pixel screen, 512 + 458 gives at least 970, so the button never sits
                    ' left of that point.
                    Dim x As Integer = CInt(Math.Max(game.ScreenWidth / 2 + 158 + 300, game.ScreenWidth - DrawMod.GetWidthForMiniMap()))
                    Dim bp2 As Bitmap = BitmapStore.GetBitmap(game.MARCTABBUTTON, 0)
                    Dim prect2 As Rectangle = New Rectangle(0, 0, 78, 33)
                    Dim rect2 As Rectangle = New Rectangle(x, 32, 50, 33)
                    DrawMod.DrawSimplePart2(g, bp2, prect2, rect2)
                    Dim size As SizeF = g.MeasureString("MINI", DrawMod.TGame.BradatroFont4)
                    DrawMod.DrawTextColouredBradatro(g, "MINI", game.BradatroFont4, x + CInt((53 - size.Width) / 2), 33, Color.White, False)
                    ' The button carries ViewEnum.MiniMap as its data and is recorded in tab8,
                    ' which lets F8 in HandleKeyPress click it.
                    Me.AddMouse(New Rectangle(x, 32, 50, 27), "MINIMAP", "View the mini-map. [F8]", ViewEnum.MiniMap, -1)
                    Me.tab8 = Me.MouseCounter
                Else

                    Dim x As Integer = CInt(Math.Max(game.ScreenWidth / 2 + 158 + 300, game.ScreenWidth - DrawMod.GetWidthForMiniMap()))
                    Dim bp2 As Bitmap = BitmapStore.GetBitmap(game.MARCTABBUTTON, 0)
                    DrawMod.DrawSimple(g, bp2, x, 32)
                    Dim size As SizeF = g.MeasureString("MINI", DrawMod.TGame.BradatroFont4)
                    DrawMod.DrawTextColouredBradatro(g, "MINI", game.BradatroFont4, x + CInt((78 - size.Width) / 2), 33, Color.White, False)
                    Me.AddMouse(New Rectangle(x, 32, 75, 27), "MINIMAP", "View the mini-map. [F8]", ViewEnum.MiniMap, -1)
                    Me.tab8 = Me.MouseCounter
                End If

            End If
        End If

        ' The end-turn arrow is a sub-part at w − 64, next to the top-right corner graphic at w −
        ' 72. It exists only on a human turn, so there is nothing to click while the AI plays.
        If aiMoving = False Then
            bp = BitmapStore.GetBitmap(game.DC4_TOPRIGHT, 0)
            DrawMod.DrawSimple(g, bp, Me.w - 72, 10)
            Me.butNextTurnId = Me.AddSubPart(New ImageButtonPartClass(game.DC4_ARROW1, "End your turn. Let the other players make their moves.", 54, 39, -1, False), Me.w - 190 + 126, 19, 54, 39, 1)
        End If


        ' The roundel of the regime whose turn it is goes at the top-left corner, over the tiles.
        Dim p1id As Integer
        p1id = game.Data.RegimeObj(game.Data.Turn).RoundelIconSprite
        bp = BitmapStore.GetBitmap(p1id, 0)
        DrawMod.DrawSimple(g, bp, 0, 0)

        tx = 80
        Dim twidth As Integer = 78

        ' During any AI activity, MAP is greyed and HIS is shown raised. Both regions carry -1, so
        ' they give tooltips but take no clicks.
        If game.AIRunning = True Or game.AIThreadRunning = True Or game.EditObj.AIMoving = True Then

            rect = DrawOneTab(g, False, tx, "MAP", -1, -1, True, False)
            Me.AddMouse(rect, "", "Inaccesible during the AIs turn.", -1, -1)
            tx += twidth

            rect = DrawOneTab(g, True, tx, "HIS", -1, -1, False, False)
            Me.AddMouse(rect, "", "You are currently in HISTORY mode. While the AI is playing.", -1, -1)
            tx += twidth

        Else
            ' In history start-up, HIS is raised and MAP is the clickable tab (code 2001). In
            ' normal play MAP is raised and HIS is clickable (code 2002), which the H key in
            ' HandleKeyPress also finds by that code.
            If game.EditObj.OrderType = OrderEnum.StartingUp Then
                rect = DrawOneTab(g, False, tx, "MAP", -1, -1, False, Me.MouseOverWhichTab = 2001)
                Me.AddMouse(rect, "", "Click to got to MAP mode [Shortkey Escape]", 2001, -1)
                Me.screenMap = Me.MouseCounter
                tx += twidth

                rect = DrawOneTab(g, True, tx, "HIS", -1, -1, False, True)
                Me.AddMouse(rect, "", "You are currently in HISTORY mode", 2002, -1)
                tx += twidth
            Else
                ' The raised MAP tab carries -1, so clicking the mode you are already in does
                ' nothing.
                rect = DrawOneTab(g, True, tx, "MAP", -1, -1, False, False)
                Me.AddMouse(rect, "", "You are currently in MAP mode", -1, -1)
                tx += twidth

                rect = DrawOneTab(g, False, tx, "HIS", -1, -1, False, Me.MouseOverWhichTab = 2002)
                Me.AddMouse(rect, "", "Click to go to HISTORY mode [Shortkey H]", 2002, -1)
                Me.screenHis = Me.MouseCounter
                tx += twidth
            End If


        End If

        ' The Graphics wraps OwnBitmap only for this pass and is disposed here. Helpers called
        ' above must not keep it.
        If IsNothing(g) = False Then
            g.Dispose()
            g = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Draws one tab at column tx and returns its 80×75 rectangle for the caller's AddMouse. active
    ''' raises it, iconSlot picks a 42-pixel icon column (-1 for none), a positive smallNumber adds
    ''' a count badge, grayedOut dims icon and label, and MousingOverNow draws the hover look.
    ''' </summary>
    Public Function DrawOneTab(g As Graphics, active As Boolean, tx As Integer, s As String, iconSlot As Integer, Optional smallNumber As Integer = -1, Optional grayedOut As Boolean = False, Optional MousingOverNow As Boolean = False) As Rectangle
        Dim bp As Bitmap

        ' Vertical offset: MAP and HIS sit 30 pixels higher, and inactive tabs a further 12. An
        ' active view tab is at 0, an inactive one at −12, an active MAP at −30 and an inactive
        ' HIS at −42, so the label at ty + 48 lands at 48, 36, 18 or 6.
        Dim ty As Integer = 0
        If s = "MAP" Or s = "HIS" Then
            ty = ty - 30
        End If
        If active = False Then
            ty = ty - 12
        End If
        ' The hover version goes through DrawMod.Draw with colour arguments instead of DrawSimple;
        ' the tab graphic itself is the same.
        If MousingOverNow = True Then
            bp = BitmapStore.GetBitmap(game.DC4_TOPTAB, 0)
            DrawMod.Draw(g, bp, tx, ty, 0.05, 0.05, 0.05, 1)
        Else
            bp = BitmapStore.GetBitmap(game.DC4_TOPTAB, 0)
            DrawMod.DrawSimple(g, bp, tx, ty)
        End If


        Dim rect As Rectangle
        Dim prect As Rectangle

        ' Icons come from a strip of 42×32 cells: column iconSlot × 42, row 0 for the plain look
        ' and row 32 for the lit look. Slot 6 therefore reads source x 252.
        If iconSlot > -1 Then
            ' A greyed tab uses the plain row at half colour and ignores both hover and active
            ' state.
            If grayedOut = True Then
                bp = BitmapStore.GetBitmap(game.DC4_ICONS, 0)
                prect = New Rectangle(iconSlot * 42, 0, 42, 32)
                rect = New Rectangle(tx + 18, ty + 20, 42, 32)
                DrawMod.DrawSimplePart2Coloured(g, bp, prect, rect, 0.5, 0.5, 0.5, 1)
            Else
                ' An inactive tab under the pointer shows the lit row, the same look an active tab
                ' always has. Only an inactive tab that is not hovered uses the plain row.
                If MousingOverNow = True And active = False Then
                    bp = BitmapStore.GetBitmap(game.DC4_ICONS, 0)
                    prect = New Rectangle(iconSlot * 42, 32, 42, 32)
                    rect = New Rectangle(tx + 18, ty + 20, 42, 32)
                    DrawMod.DrawSimplePart2(g, bp, prect, rect)
                Else
                    If active = False Then
                        bp = BitmapStore.GetBitmap(game.DC4_ICONS, 0)
                        prect = New Rectangle(iconSlot * 42, 0, 42, 32)
                        rect = New Rectangle(tx + 18, ty + 20, 42, 32)
                        DrawMod.DrawSimplePart2(g, bp, prect, rect)
                    End If
                    If active = True Then
                        bp = BitmapStore.GetBitmap(game.DC4_ICONS, 0)
                        prect = New Rectangle(iconSlot * 42, 32, 42, 32)
                        rect = New Rectangle(tx + 18, ty + 20, 42, 32)
                        DrawMod.DrawSimplePart2(g, bp, prect, rect)
                    End If
                End If
            End If
        End If
        Dim c As Color
        ' The badge is drawn only for positive counts, so 0 or −1 leaves the icon bare. Its
        ' highlight row and text colour follow the hover state.
        If smallNumber > 0 Then


            If MousingOverNow = False Then
                bp = BitmapStore.GetBitmap(game.DC4_ICONHIGHLIGHT, 0)
                prect = New Rectangle(0, 0, 42, 32)
                rect = New Rectangle(tx + 18, ty + 20, 42, 32)
                DrawMod.DrawSimplePart2(g, bp, prect, rect)
                c = Color.FromArgb(255, 225, 215, 215)
            End If

            If MousingOverNow = True Then
                bp = BitmapStore.GetBitmap(game.DC4_ICONHIGHLIGHT, 0)
                prect = New Rectangle(0, 32, 42, 32)
                rect = New Rectangle(tx + 18, ty + 20, 42, 32)
                DrawMod.DrawSimplePart2(g, bp, prect, rect)
                c = Color.FromArgb(255, 255, 245, 245)
            End If

            Dim txt As String
            txt = CStr(smallNumber)
            ' Counts above 9 show as "X", so the badge never needs more than one character.
            If smallNumber > 9 Then
                txt = "X"
            End If
            Dim size As SizeF = g.MeasureString(txt, DrawMod.TGame.BradatroFont5)
            DrawMod.DrawTextColouredConsole(g, txt, game.BradatroFont5, tx + CInt((80 - size.Width) / 2) + 12, ty + 22, c)
        End If


        ' Label colour is white when active and light grey when inactive; greyed out overrides
        ' both with dark grey, even on an active tab.
        Dim size2 As SizeF = g.MeasureString(s, DrawMod.TGame.BradatroFont16)
        If active = True Then
            c = Color.FromArgb(255, 255, 255, 255)
        End If
        If active = False Then
            c = Color.FromArgb(255, 192, 192, 192)
        End If
        If grayedOut = True Then
            c = Color.FromArgb(255, 128, 128, 128)
        End If
        ' The label is centred in the 80-pixel tab: a 30-pixel-wide word at tx = 400 is drawn from
        ' x 425.
        DrawMod.DrawTextColouredConsole(g, s, game.BradatroFont16, tx + CInt((80 - size2.Width) / 2), ty + 48, c)


        ' The returned rectangle starts at the raised ty. For MAP and HIS it begins above the bar,
        ' and only its lower part can receive the pointer.
        Dim rect2 As Rectangle = New Rectangle(tx, ty, 80, 75)

        Return rect2
    End Function

    ''' <summary>
    ''' Lays out the view tabs left to right from ScreenWidth − 882 in 78-pixel steps: PREFS (code
    ''' 8), BRIEF (1), STATS (2), OOB (3), REPS (4), CARDS (5) and S.MAP (6). On a 1280-pixel screen
    ''' they start at 398, and the seventh starts at 866.
    ''' </summary>
    Public Sub DrawTabs(ByVal g As Object)


        ' Every tab index is cleared first, so an index left over from an earlier pass can never
        ' send a fake click to a region that no longer exists.
        Me.tab1 = -1 : Me.tab2 = -1 : Me.tab3 = -1 : Me.tab4 = -1 : Me.tab5 = -1 : Me.tab6 = -1 : Me.tab7 = -1 : Me.tab8 = -1 : Me.tab9 = -1
        Me.tab13 = -1 : Me.tab11 = -1 : Me.tab12 = -1

        Dim tx As Integer
        ' The tabs overlap by 2 pixels, since each is 80 wide but placed 78 apart; HandleMouseMove
        ' resolves overlaps in favour of the earlier tab.
        tx = game.ScreenWidth - 882

        Dim rect As Rectangle = Me.DrawOneTab(g, Me.CurrentView = 8, tx, "PREFS", 0, -1, False, Me.MouseOverWhichTab = 8)
        Me.AddMouse(rect, "PREFERENCES", "Change your preferences. [F1]", 8, -1)
        Me.tab1 = Me.MouseCounter
        ' The open view's index is blanked. Pressing its own F-key then skips the click branch in
        ' HandleKeyPress and falls through to the branch that closes the view.
        If Me.CurrentView = 8 Then Me.tab1 = -1
        tx += 78

        rect = Me.DrawOneTab(g, Me.CurrentView = 1, tx, "BRIEF", 6, -1, False, Me.MouseOverWhichTab = 1)
        Me.AddMouse(rect, "BRIEF", "Read up on the scenario context and your objectives. [F2]", 1, -1)
        Me.tab2 = Me.MouseCounter
        If Me.CurrentView = 1 Then Me.tab2 = -1
        tx += 78

        rect = Me.DrawOneTab(g, Me.CurrentView = 2, tx, "STATS", 2, -1, False, Me.MouseOverWhichTab = 2)
        Me.AddMouse(rect, "STATISTICS", "Review kills, losses and Regime information [F3]", 2, -1)
        Me.tab3 = Me.MouseCounter
        If Me.CurrentView = 2 Then Me.tab3 = -1
        tx += 78

        rect = Me.DrawOneTab(g, Me.CurrentView = 3, tx, "OOB", 1, -1, False, Me.MouseOverWhichTab = 3)
        Me.AddMouse(rect, "OOB", "Review all your units. [F4]", 3, -1)
        Me.tab4 = Me.MouseCounter
        If Me.CurrentView = 3 Then Me.tab4 = -1
        tx += 78

        ' MessCounter = −1 means no messages. REPS is then greyed with no badge, but its region
        ' keeps code 4, so a click still opens the reports view.
        If game.Data.RegimeObj(game.Data.Turn).MessCounter = -1 Then
            rect = Me.DrawOneTab(g, Me.CurrentView = 4, tx, "REPS", 5, -1, True, False)
            Me.AddMouse(rect, "REPORTS", "No messages available", 4, -1)
            Me.tab5 = Me.MouseCounter
            If Me.CurrentView = 4 Then Me.tab5 = -1
            tx += 78
        Else
            ' The badge counts only messages not flagged MesHideFromTab. For example, 12 messages
            ' with 3 hidden show 9, and 10 or more visible show "X".
            Dim ctr As Integer = 0
            For i As Integer = 0 To game.Data.RegimeObj(game.Data.Turn).MessCounter
                If game.Data.RegimeObj(game.Data.Turn).MesHideFromTab(i) = False Then
                    ctr += 1
                End If
            Next
            rect = Me.DrawOneTab(g, Me.CurrentView = 4, tx, "REPS", 5, ctr, False, Me.MouseOverWhichTab = 4)
            Me.AddMouse(rect, "REPORTS", "Review all messages and reports. [F5]", 4, -1)
            Me.tab5 = Me.MouseCounter
            If Me.CurrentView = 4 Then Me.tab5 = -1
            tx += 78
        End If

        ' With no action cards, CARDS is greyed and its region carries -1, so clicks on it are not
        ' treated as a tab. tab6 still records the region index for F6.
        If game.Data.RegimeObj(game.Data.Turn).ActionCardCounter = -1 Then
            rect = Me.DrawOneTab(g, Me.CurrentView = 5, tx, "CARDS", 4, -1, True, False)
            Me.AddMouse(rect, "CARDS", "No regime cards available", -1, -1)
            Me.tab6 = Me.MouseCounter
            If Me.CurrentView = 5 Then Me.tab6 = -1
            tx += 78
        Else
            rect = Me.DrawOneTab(g, Me.CurrentView = 5, tx, "CARDS", 4, -1, False, Me.MouseOverWhichTab = 5)
            Me.AddMouse(rect, "CARDS", "View your regime cards and play them. [F6]", 5, -1)
            Me.tab6 = Me.MouseCounter
            If Me.CurrentView = 5 Then Me.tab6 = -1
            tx += 78
        End If

        ' S.MAP is always offered and opens the strategic map view.
        rect = Me.DrawOneTab(g, Me.CurrentView = 6, tx, "S.MAP", 7, -1, False, Me.MouseOverWhichTab = 6)
        Me.AddMouse(rect, "STRATEGIC MAP", "View the strategic situation and send messages. [F7]", 6, -1)
        Me.tab7 = Me.MouseCounter
        If Me.CurrentView = 6 Then Me.tab7 = -1
        tx += 78

    End Sub

    ''' <summary>
    ''' Draws a row of 30-pixel info columns for the selected hex, starting at ScreenWidth / 2 + 152
    ''' (792 on a 1280-pixel screen): REC, ZOC, AP, STK and VP, plus LVL, LOS and HID when rule
    ''' variable 419 is positive. Each column has a label at y 2, a value at y 15, a thin gradient
    ''' separator and its own tooltip region.
    ''' </summary>
    Public Sub DrawHexStats(ByRef g As Graphics)

        Dim tx As Integer
        tx = (CInt(game.ScreenWidth / 2) + 152)



        Dim x As Integer
        Dim s As String
        Dim siz As SizeF

        ' Nothing is drawn before round 1 or when no hex is selected (SelectX = −1).
        If game.Data.Round > 0 And game.SelectX > -1 Then

            siz = New SizeF
            s = "REC"
            siz = g.MeasureString(s, game.BradatroFont5)
            x = tx + (15 - (siz.Width / 2))
            DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont5, x, 2, Color.White, False)
            ' Raw MaxRecon of the hex. With rule variable 419 set, it is replaced by the value
            ' from GetEffectiveRecon, and any non-positive recon shows as "0" without calling it.
            s = Trim(Str(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).MaxRecon))

            ' Every column centres its text at tx + 15: a 10-pixel-wide string starting at column
            ' 792 is drawn from x 802.
            If game.Data.RuleVar(419) > 0 Then
                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).MaxRecon > 0 Then
                    Dim eff As Integer = game.HandyFunctionsObj.GetEffectiveRecon(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).MaxRecon)
                    s = eff.ToString
                Else
                    s = "0"
                End If
            End If

            Dim c As Color
            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).MaxRecon < game.Data.RuleVar(UnitPtsEnum.MaxReconSpot) Then
                c = Color.FromArgb(255, 255, 0, 0)
            ElseIf game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).MaxRecon < game.Data.RuleVar(UnitPtsEnum.MaxReconFull) Then
                c = Color.FromArgb(255, 255, 255, 0)
            Else
                c = Color.FromArgb(255, 0, 255, 0)
            End If

            siz = g.MeasureString(s, game.BradatroFont5)
            x = tx + (15 - (siz.Width / 2))
            DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont5, x, 15, Color.White, False)

            If game.Data.RuleVar(419) > 0 Then
                ' The tooltip spells out the spot and full-info recon thresholds from the rule
                ' variables, so the player can compare them with the number shown.
                Me.AddMouse(New Rectangle(tx, 2, 30, 28), "EFFECTIVE RECON POINTS", "How much effective recon points you have on hex." & vbCrLf & Trim(Str(game.Data.RuleVar(UnitPtsEnum.MaxReconSpot))) & " points needed to spot a unit." & vbCrLf & Trim(Str(game.Data.RuleVar(UnitPtsEnum.MaxReconFull))) & " points needed for full info on unit.", -1, -1)
            Else
                Me.AddMouse(New Rectangle(tx, 2, 30, 28), "RECON POINTS", "How much recon points you have on hex." & vbCrLf & Trim(Str(game.Data.RuleVar(UnitPtsEnum.MaxReconSpot))) & " points needed to spot a unit." & vbCrLf & Trim(Str(game.Data.RuleVar(UnitPtsEnum.MaxReconFull))) & " points needed for full info on unit.", -1, -1)
            End If

            tx += 30
            DrawMod.DrawBlockGradient2(g, tx - 2, 0, 3, 32, Color.FromArgb(200, 80, 90, 110), Color.FromArgb(50, 80, 90, 110))


            ' ZOC points exerted on this hex by the regime whose turn it is.
            s = "ZOC"
            siz = g.MeasureString(s, game.BradatroFont5)
            x = tx + (15 - (siz.Width / 2))
            DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont5, x, 2, Color.White, False)
            s = Trim(Str(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).ZocPts(game.Data.Turn)))

            siz = g.MeasureString(s, game.BradatroFont5)
            x = tx + (15 - (siz.Width / 2))
            DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont5, x, 15, Color.White, False)

            Me.AddMouse(New Rectangle(tx, 2, 30, 28), "ZONE OF CONTROL POINTS", "Shows how many ZOC points you are exerting on the hex." & vbCrLf & Trim(Str(game.Data.RuleVar(UnitPtsEnum.ZOCmult))) & "x more ZOC needed then enemy to capture unoccupied hex.", -1, -1)


            tx += 30
            DrawMod.DrawBlockGradient2(g, tx - 2, 0, 3, 32, Color.FromArgb(200, 80, 90, 110), Color.FromArgb(50, 80, 90, 110))

            ' The AP column shows the sum of both AP penalties for the current regime, and its
            ' tooltip lists them apart. A value of 2 from enemy ownership plus 1 from past battles
            ' shows 3.
            s = "AP"
            siz = g.MeasureString(s, game.BradatroFont5)
            x = tx + (15 - (siz.Width / 2))
            DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont5, x, 2, Color.White, False)
            s = Trim(Str(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).APPenalty(game.Data.Turn) + game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).BattlePenalty(game.Data.Turn)))



            siz = g.MeasureString(s, game.BradatroFont5)
            x = tx + (15 - (siz.Width / 2))
            DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont5, x, 15, Color.White, False)

            s = "How much extra AP it costs to move into hex." & vbCrLf
            s += Trim(Str(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).APPenalty(game.Data.Turn)))
            s += " points for enemy owned hex rule."
            s += vbCrLf & Trim(Str(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).BattlePenalty(game.Data.Turn)))
            s += " points for previous battles fought in hex."

            Me.AddMouse(New Rectangle(tx, 2, 30, 28), "ACTION POINT PENALTIES", s, -1, -1)

            tx += 30
            DrawMod.DrawBlockGradient2(g, tx - 2, 0, 3, 32, Color.FromArgb(200, 80, 90, 110), Color.FromArgb(50, 80, 90, 110))

            ' Stack points from GetHexStackPts for the selected hex on the selected map.
            s = "STK"
            siz = g.MeasureString(s, game.BradatroFont5)
            x = tx + (15 - (siz.Width / 2))
            DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont5, x, 2, Color.White, False)
            s = Trim(Str(game.HandyFunctionsObj.GetHexStackPts(game.SelectX, game.SelectY, game.EditObj.MapSelected)))
            ' Under fog of war the plain total is masked with "?" when the hex owner or the
            ' selected unit is not allied with the current regime.
            If game.Data.FOWOn = True Then
                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime > -1 Then
                    If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime, game.Data.Turn, False) = False Then
                        s = "?"
                    End If
                End If
                If game.EditObj.UnitSelected > -1 Then
                    If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(game.EditObj.UnitSelected).Regime, game.Data.Turn, False) = False Then
                        s = "?"
                    End If
                End If
            End If

            ' A masked value is then rebuilt from what the current regime can see: GetStackWithFOW
            ' is summed over the units of the hex on map 0. If that sum is 0, the "?" stays.
            If s = "?" Then
                Dim j As Integer
                Dim g1 As Integer
                Dim total As Integer = 0
                For g1 = 0 To game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).UnitCounter
                    j = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).UnitList(g1)
                    total += game.HandyFunctionsObj.GetStackWithFOW(j, game.Data.Turn, False)

                Next g1

                If total > 0 Then
                    s = CStr(total)
                End If
            End If

            siz = g.MeasureString(s, game.BradatroFont5)
            x = tx + (15 - (siz.Width / 2))
            DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont5, x, 15, Color.White, False)

            Me.AddMouse(New Rectangle(tx, 2, 30, 28), "STACK POINTS", "How much stack points are in this hex." & vbCrLf & "Above " & Trim(Str(game.Data.RuleVar(UnitPtsEnum.StackPts))) & " points the hex becomes overstacked.", -1, -1)

            tx += 30
            DrawMod.DrawBlockGradient2(g, tx - 2, 0, 3, 32, Color.FromArgb(200, 80, 90, 110), Color.FromArgb(50, 80, 90, 110))


            ' VP value stored on the hex.
            s = "VP"
            siz = g.MeasureString(s, game.BradatroFont5)
            x = tx + (15 - (siz.Width / 2))
            DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont5, x, 2, Color.White, False)
            s = Trim(Str(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).VP))

            siz = g.MeasureString(s, game.BradatroFont5)
            x = tx + (15 - (siz.Width / 2))
            DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont5, x, 15, Color.White, False)

            Me.AddMouse(New Rectangle(tx, 2, 30, 28), "VICTORY POINTS", "How much VP does hex have.", -1, -1)


            ' Each of the three extra columns checks rule variable 419 on its own and advances tx
            ' by 30 before drawing, so the separators line up as with the first five.
            If game.Data.RuleVar(419) > 0 Then

                tx += 30
                DrawMod.DrawBlockGradient2(g, tx - 2, 0, 3, 32, Color.FromArgb(200, 80, 90, 110), Color.FromArgb(50, 80, 90, 110))


                s = "LVL"
                siz = g.MeasureString(s, game.BradatroFont5)
                x = tx + (15 - (siz.Width / 2))
                DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont5, x, 2, Color.White, False)
                s = Trim(Str(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).HeightLevel))

                siz = g.MeasureString(s, game.BradatroFont5)
                x = tx + (15 - (siz.Width / 2))
                DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont5, x, 15, Color.White, False)

                Me.AddMouse(New Rectangle(tx, 2, 30, 28), "HEIGHT LEVEL", "Height Level of the Hex.", -1, -1)

            End If

            ' LOS shows the hex's MaxLos value; per the tooltip, this is the best line-of-sight
            ' percentage any unit has on it.
            If game.Data.RuleVar(419) > 0 Then
                tx += 30
                DrawMod.DrawBlockGradient2(g, tx - 2, 0, 3, 32, Color.FromArgb(200, 80, 90, 110), Color.FromArgb(50, 80, 90, 110))


                s = "LOS"
                siz = g.MeasureString(s, game.BradatroFont5)
                x = tx + (15 - (siz.Width / 2))
                DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont5, x, 2, Color.White, False)
                s = Trim(Str(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).MaxLos))

                siz = g.MeasureString(s, game.BradatroFont5)
                x = tx + (15 - (siz.Width / 2))
                DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont5, x, 15, Color.White, False)

                Me.AddMouse(New Rectangle(tx, 2, 30, 28), "BEST LOS ON HEX", "The best Line of Sight (LOS) % any Unit has on the Hex.", -1, -1)

            End If

            ' HID shows the hide points of the hex's landscape type, not of the hex itself.
            If game.Data.RuleVar(419) > 0 Then

                tx += 30
                DrawMod.DrawBlockGradient2(g, tx - 2, 0, 3, 32, Color.FromArgb(200, 80, 90, 110), Color.FromArgb(50, 80, 90, 110))


                s = "HID"
                siz = g.MeasureString(s, game.BradatroFont5)
                x = tx + (15 - (siz.Width / 2))
                DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont5, x, 2, Color.White, False)
                s = Trim(Str(game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType).HidePts))

                siz = g.MeasureString(s, game.BradatroFont5)
                x = tx + (15 - (siz.Width / 2))
                DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont5, x, 15, Color.White, False)

                Me.AddMouse(New Rectangle(tx, 2, 30, 28), "HIDE VALUE", "Keep in mind any Landscape hide value is subtracted from effective Recon.", -1, -1)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Draws the scope for the selected hex centred on the bar: a 230×60 landscape picture at
    ''' ScreenWidth / 2 − 114, an optional structure bar, the scope frame, and the upper-cased hex
    ''' name with coordinates and owner at y 47. The 260×62 tooltip region carries a long report of
    ''' roads, rivers, combat and movement modifiers and battle data.
    ''' </summary>
    Public Sub DrawScope(ByRef g As Graphics)

        Dim tx As Integer
        tx = (CInt(game.ScreenWidth / 2) - 158)

        ' Both coordinates must be valid; a hex whose landscape type or sprite number is −1 is
        ' skipped entirely, tooltip included.
        If game.SelectX > -1 And game.SelectY > -1 Then

            Dim ty As Integer
            Dim ltype As Integer
            ltype = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType

            Dim pic As Integer
            pic = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr


            If ltype > -1 And pic > -1 Then


                ty = 0
                Dim bp As Bitmap
                Dim p1id As Integer
                Dim rect As Rectangle
                Dim prect As Rectangle


                ' The picture is 230×60 at 44 pixels right of the scope's left edge: 526 to 756 on
                ' a 1280-pixel screen.
                tx = (CInt(game.ScreenWidth / 2) - 158)
                Dim imgwidth As Integer = 230
                Dim imgheight As Integer = 60
                ' A blacked-out landscape type gets an opaque black block in place of any picture.
                If game.Data.LandscapeTypeObj(ltype).BlackedOut = True Then
                    DrawMod.DrawBlock(g, (CInt(game.ScreenWidth / 2) - 158) + 44, 0, 230, 60, 0, 0, 0, 255)

                Else


                    ' The sprite number must not exceed BasicSpriteCounter, or no picture is drawn
                    ' and the frame goes over the empty area.
                    If game.Data.LandscapeTypeObj(ltype).BasicSpriteCounter >= pic Then

                        Dim xx1 As Integer
                        ' When rule variable 491 is below 1, the classic landscape sprite is
                        ' stretched to fit. A location on the hex whose type names both a picture
                        ' landscape and a sprite replaces it with that landscape's sprite.
                        If game.Data.RuleVar(491) < 1 Then

                            xx1 = game.Data.LandscapeTypeObj(ltype).BasicPicID(pic)

                            ' The location lookup reads map 0, while the landscape and sprite
                            ' above come from the selected map.
                            If game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location > -1 Then
                                If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location).Type).PictureLT > -1 Then
                                    If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location).Type).PictureSprite > -1 Then
                                        xx1 = game.Data.LandscapeTypeObj(game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location).Type).PictureLT).BasicPicID(game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location).Type).PictureSprite)
                                    End If
                                End If
                            End If


                            p1id = xx1
                            Dim tw As Integer
                            Dim th As Integer
                            tw = BitmapStore.GetWidth(p1id, 0)
                            th = BitmapStore.Getheight(p1id, 0)

                            bp = BitmapStore.GetBitmap(p1id, 0)
                            prect = New Rectangle(0, 0, BitmapStore.GetWidth(p1id, 0), BitmapStore.Getheight(p1id, 0))

                            rect = New Rectangle((CInt(game.ScreenWidth / 2) - 158) + 44, 0, imgwidth, imgheight)


                            DrawMod.DrawSimplePart2(g, bp, prect, rect)

                        Else

                            ' Otherwise the picture is composed from event-picture layers in order
                            ' sky, background, foreground, each painting over the one before. A
                            ' layer with index −1 is skipped.
                            xx1 = game.Data.LandscapeTypeObj(ltype).NewGfxSkyEventPic
                            Dim tx4 As Integer = game.Data.LandscapeTypeObj(ltype).NewGfxSkyX
                            Dim ty4 As Integer = game.Data.LandscapeTypeObj(ltype).NewGfxSkyY


                            If xx1 > -1 Then
                                bp = BitmapStore.GetBitmap(game.Data.EventPicNr(xx1), 0)

                                ' Each layer reads a 420×132 cell from a grid whose cells are 420
                                ' wide and 240 tall, starting 74 pixels into the cell. For X = 1
                                ' and Y = 2 the source is (420, 554, 420, 132), scaled down to
                                ' 230×60.
                                rect = New Rectangle(tx4 * 420, ty4 * 240 + 74, 420, 132)
                                prect = New Rectangle((CInt(game.ScreenWidth / 2) - 158) + 44, 0, imgwidth, imgheight)

                                DrawMod.DrawSimplePart2(g, bp, rect, prect)
                            End If


                            ' The background layer uses its own event picture and grid cell, read
                            ' the same way as the sky.
                            xx1 = game.Data.LandscapeTypeObj(ltype).NewGfxBackgroundEventPic
                            tx4 = game.Data.LandscapeTypeObj(ltype).NewGfxBackgroundX
                            ty4 = game.Data.LandscapeTypeObj(ltype).NewGfxBackgroundY


                            If xx1 > -1 Then
                                bp = BitmapStore.GetBitmap(game.Data.EventPicNr(xx1), 0)

                                rect = New Rectangle(tx4 * 420, ty4 * 240 + 74, 420, 132)
                                prect = New Rectangle((CInt(game.ScreenWidth / 2) - 158) + 44, 0, imgwidth, imgheight)

                                DrawMod.DrawSimplePart2(g, bp, rect, prect)
                            End If

                            xx1 = game.Data.LandscapeTypeObj(ltype).NewGfxWeatherBackgroundEventPic
                            tx4 = game.Data.LandscapeTypeObj(ltype).NewGfxWeatherBackgroundX
                            ty4 = game.Data.LandscapeTypeObj(ltype).NewGfxWeatherBackgroundY

                            xx1 = game.Data.LandscapeTypeObj(ltype).NewGfxForegroundEventPic
                            tx4 = game.Data.LandscapeTypeObj(ltype).NewGfxForegroundX
                            ty4 = game.Data.LandscapeTypeObj(ltype).NewGfxForegroundY


                            ' The foreground is painted last so it sits on top of sky and
                            ' background.
                            If xx1 > -1 Then
                                bp = BitmapStore.GetBitmap(game.Data.EventPicNr(xx1), 0)

                                rect = New Rectangle(tx4 * 420, ty4 * 240 + 74, 420, 132)
                                prect = New Rectangle((CInt(game.ScreenWidth / 2) - 158) + 44, 0, imgwidth, imgheight)

                                DrawMod.DrawSimplePart2(g, bp, rect, prect)
                            End If

                        End If

                    End If
                End If


                ' loc, st and cs are read again after the picture: the report text below also uses
                ' them for the structural-points line.
                Dim loc As Integer
                Dim st As Integer
                Dim cs As Integer


                loc = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location
                If loc > -1 Then
                    Dim lt As Integer
                    lt = game.Data.LocObj(loc).Type
                    st = game.Data.LocTypeObj(lt).StructuralPts
                    cs = game.Data.LocObj(loc).StructuralPts
                    ' The bar appears only for a location that can be destroyed or turned into
                    ' another type: a 110-pixel frame with a dark red track and a green fill of
                    ' 110 × current / maximum points. For example, 30 of 60 points fill 55 pixels.
                    If game.Data.LocTypeObj(lt).OnDestructLT > -1 Or game.Data.LocTypeObj(lt).Invincible = False Then
                        DrawMod.DrawRectangle(g, ((CInt(game.ScreenWidth / 2) - 158) + 107), 1, 111, 6, 0, 0, 0, 128, 1)
                        DrawMod.DrawBlock(g, ((CInt(game.ScreenWidth / 2) - 158) + 107), 2, 110, 4, 90, 50, 50, 125)
                        DrawMod.DrawBlock(g, ((CInt(game.ScreenWidth / 2) - 158) + 107), 2, 110 * (CDbl(cs) / CDbl(st)), 4, 50, 250, 50, 175)
                    End If
                End If

                ' The scope frame is drawn after the picture and the structure bar so its border
                ' covers their edges.
                bp = BitmapStore.GetBitmap(game.MARCSCOPE, 0)
                DrawMod.DrawSimple(g, bp, (CInt(game.ScreenWidth / 2) - 158), 0)


                ' The hex name is measured before any location override. The later width test
                ' therefore uses the width of the original name, even if the text is replaced.
                Dim s As String = game.HandyFunctionsObj.GetHexName(game.SelectX, game.SelectY, game.EditObj.MapSelected, False)

                Dim siz As New SizeF
                siz = g.MeasureString(s, game.BradatroFont5)

                ' A location with a picture landscape replaces the name with that landscape's
                ' name, with the text "(System)" removed.
                If game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location > -1 Then
                    Dim p1 As Integer = game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location).Type).PictureLT
                    If p1 > -1 Then
                        s = game.Data.LandscapeTypeObj(p1).Name
                        s = s.Replace("(System)", "")
                    End If
                End If
                Dim shex As String = s

                If siz.Width < 135 Then
                    s = s & " (" & Trim(Str(game.SelectX)) & "," & Trim(Str(game.SelectY)) & ") "
                End If


                ' shex is the title actually drawn and used as the tooltip title; it always gets
                ' the coordinates, e.g. "FOREST (12,7) ".
                shex = shex & " (" & Trim(Str(game.SelectX)) & "," & Trim(Str(game.SelectY)) & ") "

                siz = g.MeasureString(s, game.BradatroFont5)

                ' The owner is shown by default. With rule variable 455 set, it is shown only when
                ' the hex has VP, its landscape has FuzzyOwnerAssured, its second location is a
                ' supply base or supply source, or its first unit is allied or visible enemy units
                ' are present.
                Dim showrega As Boolean = True

                If game.Data.RuleVar(455) > 0 Then
                    showrega = False
                    If game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).VP > 0 Then
                        showrega = True
                    End If
                    If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).LandscapeType).FuzzyOwnerAssured = True Then
                        showrega = True
                    End If
                    If game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location2 > -1 Then
                        If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location2).Type).isSupplyBase = True Then
                            showrega = True
                        End If
                        If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location2).Type).isSupplySource = True Then
                            showrega = True
                        End If
                    End If
                    ' Only the first unit in the list is tested for alliance. Visible enemy units
                    ' are checked separately for the whole hex.
                    If game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).UnitCounter > -1 Then
                        If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.UnitObj(game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).UnitList(0)).Regime, False) = True Then
                            showrega = True
                        ElseIf game.HandyFunctionsObj.VisibleEnemyUnitsInHex(game.SelectX, game.SelectY, 0, game.Data.Turn, False, False, False) = True Then
                            showrega = True
                        End If
                    End If
                End If


                If siz.Width < 110 And showrega = True Then
                    If game.EditObj.OrderType = OrderEnum.StartingUp Then
                        If game.EditObj.HisOwner(game.EditObj.MapSelected).Value(game.SelectX, game.SelectY) > -1 Then
                            s = s & game.Data.RegimeObj(game.EditObj.HisOwner(game.EditObj.MapSelected).Value(game.SelectX, game.SelectY)).Name
                        End If
                    Else
                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime > -1 Then
                            s = s & game.Data.RegimeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime).Name
                        End If
                    End If

                End If

                ' In history start-up the owner comes from the HisOwner layer in EditObj, so the
                ' title matches the history being replayed and not the live map.
                If showrega = True Then

                    If game.EditObj.OrderType = OrderEnum.StartingUp Then
                        If game.EditObj.HisOwner(game.EditObj.MapSelected).Value(game.SelectX, game.SelectY) > -1 Then
                            shex = shex & game.Data.RegimeObj(game.EditObj.HisOwner(game.EditObj.MapSelected).Value(game.SelectX, game.SelectY)).Name
                        End If
                    Else
                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime > -1 Then
                            shex = shex & game.Data.RegimeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime).Name
                        End If
                    End If

                End If


                ' From here s is reused for the tooltip body, which is built line by line and
                ' upper-cased at the end.
                s = ""


                Dim lcode As Integer = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType
                s = ""

                Dim toadd As String = ""
                Dim toadd2 As String = ""

                ' sl and slr collect the road and river type indices present on the hex. The
                ' per-troop and per-move rows below use them to add one value per type.
                Dim sl As New SimpleList
                Dim slr As New SimpleList
                ' For each road type, the first inner loop lists every hexside (0 = N, 1 = NE, 2 =
                ' SE, 3 = S, 4 = SW, 5 = NW) that carries it. Road type 2 on sides 0 and 3 gives
                ' "N,S".
                For i As Integer = 0 To game.Data.RoadTypeCounter
                    Dim toAddHexContent As String = ""
                    For j As Integer = 0 To 5
                        If game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).RoadType(j) = i Then
                            If toAddHexContent.Length > 0 Then
                                toAddHexContent = toAddHexContent & ","
                            End If
                            If j = 0 Then toAddHexContent = toAddHexContent & "N"
                            If j = 1 Then toAddHexContent = toAddHexContent & "NE"
                            If j = 2 Then toAddHexContent = toAddHexContent & "SE"
                            If j = 3 Then toAddHexContent = toAddHexContent & "S"
                            If j = 4 Then toAddHexContent = toAddHexContent & "SW"
                            If j = 5 Then toAddHexContent = toAddHexContent & "NW"
                        End If
                    Next

                    ' The second pass adds the type name once with its side list, records it in
                    ' sl, and stops by setting j to 999. A type on several sides therefore appears
                    ' once, as "Roads present: Name(N,S)".
                    For j As Integer = 0 To 5
                        If game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).RoadType(j) = i Then
                            If toadd.Length > 0 Then toadd = toadd & ", "
                            If toadd = "" Then toadd = "Roads present: "
                            toadd = toadd & game.Data.RoadTypeObj(i).Name
                            If toAddHexContent.Length > 0 Then
                                toadd = toadd & "(" & toAddHexContent & ")"
                            End If

                            sl.Add(i, 0, i, 0, 0, 0, 0, True, False)
                            j = 999
                        End If
                    Next
                Next


                ' Rivers are listed the same way, but only types whose BridgeCostModifier is 0 or
                ' more are listed and added to slr. Other river types are left out of the text and
                ' of the river columns.
                For i As Integer = 0 To game.Data.RiverTypeCounter
                    Dim toAddHexContent As String = ""
                    For j As Integer = 0 To 5
                        If game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).RiverType(j) = i Then
                            If toAddHexContent.Length > 0 Then
                                toAddHexContent = toAddHexContent & ","
                            End If
                            If j = 0 Then toAddHexContent = toAddHexContent & "N"
                            If j = 1 Then toAddHexContent = toAddHexContent & "NE"
                            If j = 2 Then toAddHexContent = toAddHexContent & "SE"
                            If j = 3 Then toAddHexContent = toAddHexContent & "S"
                            If j = 4 Then toAddHexContent = toAddHexContent & "SW"
                            If j = 5 Then toAddHexContent = toAddHexContent & "NW"
                        End If
                    Next

                    If game.Data.RiverTypeObj(i).BridgeCostModifier >= 0 Then
                        For j As Integer = 0 To 5
                            If game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).RiverType(j) = i Then
                                If toadd2.Length > 0 Then toadd2 = toadd2 & ", "
                                If toadd2 = "" Then toadd2 = "Rivers present: "
                                toadd2 = toadd2 & game.Data.RiverTypeObj(i).Name
                                If toAddHexContent.Length > 0 Then
                                    toadd2 = toadd2 & "(" & toAddHexContent & ")"
                                End If

                                slr.Add(i, 0, i, 0, 0, 0, 0, True, False)
                                j = 999
                            End If
                        Next
                    End If
                Next

                ' Bridged hexsides are listed on their own line after the rivers.
                Dim toaddbrid As String = ""
                For j As Integer = 0 To 5
                    If game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Bridge(j) = True Then
                        If toaddbrid.Length > 0 Then
                            toaddbrid = toaddbrid & ","
                        End If
                        If j = 0 Then toaddbrid = toaddbrid & "N"
                        If j = 1 Then toaddbrid = toaddbrid & "NE"
                        If j = 2 Then toaddbrid = toaddbrid & "SE"
                        If j = 3 Then toaddbrid = toaddbrid & "S"
                        If j = 4 Then toaddbrid = toaddbrid & "SW"
                        If j = 5 Then toaddbrid = toaddbrid & "NW"
                    End If
                Next

                If toaddbrid.Length > 0 Then
                    toadd2 = toadd2 & vbCrLf & "BRIDGES PRESENT: " & toaddbrid
                End If

                ' Roads, then rivers and bridges, are joined with line breaks into one block.
                If toadd2.Length > 0 Then
                    If toadd.Length > 0 Then toadd = toadd & vbCrLf
                    toadd = toadd & toadd2
                End If
                ' The location line is added only when there was road, river or bridge text. A
                ' location on a plain hex is named only through the hex title.
                If toadd.Length > 0 And game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location > -1 Then
                    toadd = toadd & vbCrLf
                    toadd = toadd & "Location present: "
                    toadd = toadd & game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location).Type).Name

                End If

                If toadd.Length > 0 Then
                    s = s & toadd
                    s = s & vbCrLf
                End If

                s = s & "Landscape: " & game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).LandscapeType).Name & vbCrLf & vbCrLf
                ' Header of a fixed-width table. HandleToolTip spots the "MX-ENTR" column name and
                ' switches the tip to a fixed-width font so the space padding lines up.
                s = s & "TROOPTYPE" & Space(14) & "ATT-MOD" & Space(3) & "DEF-MOD" & Space(3) & "A-ENTR" & _
                    Space(4) & "MX-ENTR" & Space(3) & "CROSS-RIV" & vbCrLf


                ' One row per unit group 0–99 whose name is stored in TempString(400 + group). A
                ' missing string is replaced with "" first so its Length can be read, and names of
                ' one character or less produce no row.
                For index = 0 To 99
                    If IsNothing(game.Data.TempString(index + 400)) = True Then
                        game.Data.TempString(index + 400) = ""
                    End If

                    If game.Data.TempString(index + 400).Length > 1 Then

                        ' The first SF type belonging to the group supplies the modifiers, and
                        ' Exit For at the end of the row keeps it to one row per group.
                        For f = 0 To game.Data.SFTypeCounter

                            If game.Data.SFTypeObj(f).UnitGroup = index Then

                                toadd = game.Data.TempString(index + 400)
                                ' Names are cut to 21 characters and padded to column 23, always
                                ' with at least one space. "Infantry" (8 characters) gets 15
                                ' spaces.
                                If toadd.Length > 21 Then
                                    toadd = Left(toadd, 21)
                                End If
                                s = s & toadd

                                s += Space(Math.Max(1, 23 - toadd.Length))

                                Dim theMod As Integer

                                ' The attack modifier is shown as a percentage and multiplied by
                                ' the location's picture landscape factor when there is one. A
                                ' factor of 1.2 on the terrain and 0.5 on the location gives 120,
                                ' then 60%.
                                theMod = CInt(game.Data.SFTypeObj(f).CombatModAtt(lcode) * 100)
                                If game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location > -1 Then
                                    Dim pl As Integer = game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location).Type).PictureLT
                                    If pl > -1 Then
                                        theMod = CInt(theMod * game.Data.SFTypeObj(f).CombatModAtt(pl))
                                    End If
                                End If
                                toadd = Trim(Str(theMod)) & "%"
                                If toadd.Length > 6 Then
                                    toadd = Left(toadd, 6)
                                End If
                                s = s & toadd
                                s += Space(Math.Max(1, 10 - toadd.Length))

                                ' The defence modifier is worked out the same way from
                                ' CombatModDef.
                                theMod = CInt(game.Data.SFTypeObj(f).CombatModDef(lcode) * 100)
                                If game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location > -1 Then
                                    Dim pl As Integer = game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location).Type).PictureLT
                                    If pl > -1 Then
                                        theMod = CInt(theMod * game.Data.SFTypeObj(f).CombatModDef(pl))
                                    End If
                                End If
                                toadd = Trim(Str(theMod)) & "%"
                                If toadd.Length > 6 Then
                                    toadd = Left(toadd, 6)
                                End If
                                s = s & toadd
                                s += Space(Math.Max(1, 10 - toadd.Length))

                                ' Entrenchment columns add the location picture landscape's
                                ' DefBonus or DefBonusMax to the hex landscape's value instead of
                                ' multiplying. Values are cut to 6 characters and padded to 10.
                                theMod = CInt(game.Data.LandscapeTypeObj(lcode).DefBonus(index))
                                If game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location > -1 Then
                                    Dim pl As Integer = game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location).Type).PictureLT
                                    If pl > -1 Then
                                        theMod = CInt(theMod + game.Data.LandscapeTypeObj(pl).DefBonus(index))
                                    End If
                                End If
                                toadd = Trim(Str(theMod))
                                If toadd.Length > 6 Then
                                    toadd = Left(toadd, 6)
                                End If
                                s = s & toadd
                                s += Space(Math.Max(1, 10 - toadd.Length))

                                ' Maximum entrenchment uses the same addition rule as A-ENTR.
                                theMod = CInt(game.Data.LandscapeTypeObj(lcode).DefBonusMax(index))
                                If game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location > -1 Then
                                    Dim pl As Integer = game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location).Type).PictureLT
                                    If pl > -1 Then
                                        theMod = CInt(theMod + game.Data.LandscapeTypeObj(pl).DefBonusMax(index))
                                    End If
                                End If
                                toadd = Trim(Str(theMod))
                                If toadd.Length > 6 Then
                                    toadd = Left(toadd, 6)
                                End If
                                s = s & toadd
                                s += Space(Math.Max(1, 10 - toadd.Length))


                                toadd = ""


                                ' One attack penalty per river type present, joined by "/":
                                ' penalties of 0.25 and 0.1 give "-25%/-10%". A hex with no listed
                                ' river shows "-".
                                For j As Integer = 0 To slr.Counter
                                    Dim k As Integer = slr.Data1(j)
                                    toadd2 = "-" & Trim(Str(CInt(game.Data.RiverTypeObj(k).AttackPenalty(index) * 100))) & "%"

                                    If toadd <> "" Then
                                        toadd = toadd & "/"
                                    End If
                                    toadd = toadd & toadd2
                                Next

                                If slr.Counter = -1 Then
                                    toadd = toadd & "-"
                                End If

                                If toadd.Length > 22 Then
                                    toadd = Left(toadd, 22)
                                End If

                                s = s & toadd
                                s += vbCrLf

                                Exit For
                            End If
                        Next

                    End If
                Next
                s += vbCrLf


                ' Second table: AP cost per movement type, with road, river and bridge effects.
                s = s & "MOVETYPE" & Space(15) & "AP COST" & Space(3) & "ROAD" & Space(16) & "RIVER" & Space(15) & "BRIDGE EP" & vbCrLf

                ' Rows are indexed by move type 0–99, named in TempString(index). A row is written
                ' when some SF type uses that move type, or when the index is the stack-unit move
                ' type from the rule variables.
                For index = 0 To 99
                    If game.Data.TempString(index).Length > 1 Then

                        For f = 0 To game.Data.SFTypeCounter

                            ' For the stack-unit move type, the condition is true for the first SF
                            ' type already, so that row is always written once its name is set.
                            If game.Data.SFTypeObj(f).MoveType = index Or index = game.Data.RuleVar(RuleVarEnum.StackUnitMoveType) Then

                                toadd = game.Data.TempString(index)
                                If toadd.Length > 21 Then toadd = Left(toadd, 21)
                                s = s & toadd

                                s += Space(Math.Max(1, 23 - toadd.Length))

                                ' Costs of 999 or more are shown as "NA", both for the terrain and
                                ' for road overrides.
                                toadd = Trim(Str(game.Data.LandscapeTypeObj(lcode).MoveCost(index)))
                                If game.Data.LandscapeTypeObj(lcode).MoveCost(index) >= 999 Then toadd = "NA"
                                If toadd.Length > 6 Then toadd = Left(toadd, 6)
                                s = s & toadd
                                s += Space(Math.Max(1, 10 - toadd.Length))

                                toadd = ""
                                Dim toaddR As String = ""

                                ' One override per road type in sl, joined by "/", or "-" when
                                ' there is no road.
                                For j As Integer = 0 To sl.Counter
                                    Dim k As Integer = sl.Data1(j)
                                    toaddR = Trim(Str(game.Data.RoadTypeObj(k).MoveCostOverrule(index)))
                                    If game.Data.RoadTypeObj(k).MoveCostOverrule(index) >= 999 Then
                                        toaddR = "NA"
                                    End If

                                    If toadd <> "" Then
                                        toadd = toadd & "/"
                                    End If
                                    toadd = toadd & toaddR


                                Next
                                If sl.Counter = -1 Then
                                    toadd = toadd & "-"
                                End If
                                If toadd.Length > 19 Then toadd = Left(toadd, 18)
                                s = s & toadd
                                s += Space(Math.Max(1, 20 - toadd.Length))

                                toadd = ""
                                Dim toadd3 As String = ""
                                Dim moveR As String = ""

                                ' River move penalties show as "+n" or "NA" in the same way. The
                                ' bridge column multiplies each river's BridgeCostModifier by the
                                ' EP cost of bridge type 0: a modifier of 2 and an EP cost of 5
                                ' give 10. It shows "NA" when that EP cost is below 1.
                                For j As Integer = 0 To slr.Counter
                                    Dim k As Integer = slr.Data1(j)
                                    moveR = "+" & Trim(Str(game.Data.RiverTypeObj(k).MovePenalty(index)))
                                    If game.Data.RiverTypeObj(k).MovePenalty(index) >= 999 Then
                                        moveR = "NA"
                                    End If

                                    If toadd <> "" Then
                                        toadd = toadd & "/"
                                    End If
                                    toadd = toadd & moveR

                                    ' Built per listed river, so the bridge column has one entry
                                    ' per river type and no entry when there is none.
                                    Dim movecost As String = (game.Data.RiverTypeObj(k).BridgeCostModifier * game.Data.BridgeObj(0).EPCost).ToString
                                    If game.Data.BridgeObj(0).EPCost < 1 Then
                                        movecost = "NA"
                                    End If

                                    If toadd3 <> "" Then
                                        toadd3 = toadd3 & "/"
                                    End If
                                    toadd3 = toadd3 & movecost

                                Next


                                If slr.Counter = -1 Then
                                    toadd = toadd & "-"
                                End If


                                If toadd.Length > 22 Then toadd = Left(toadd, 22)
                                s = s & toadd
                                ' Pads the river column to 20 characters with at least one space
                                ' before the bridge values.
                                s += Space(Math.Max(1, Math.Max(0, 20 - toadd.Length)))

                                s = s & toadd3

                                s += vbCrLf


                                Exit For
                            End If
                        Next

                    End If
                Next


                ' Footer lines follow the tables: hide points of the hex landscape, and for a
                ' location its structural points, auto-recover points and whether it can be
                ' destroyed.
                s += vbCrLf & "HIDE PTS: " & Trim(Str(game.Data.LandscapeTypeObj(lcode).HidePts))

                ' Since cs keeps its last value, the check also needs loc > −1; without a
                ' location, cs stays 0 and no line is written.
                If cs >= 0 And loc > -1 Then
                    s += vbCrLf & "STRUCTURAL POINTS: " & Trim(Str(cs)) & " OF " & Trim(Str(st))

                    If game.Data.LocTypeObj(game.Data.LocObj(loc).Type).AutoRecoverPts > 0 Then
                        s += ", AUTO RECOVER POINTS: " & Trim(Str(game.Data.LocTypeObj(game.Data.LocObj(loc).Type).AutoRecoverPts))
                    End If

                    If game.Data.LocTypeObj(game.Data.LocObj(loc).Type).Invincible = True Then
                        s += ", LOC CANNOT BE DESTROYED."
                    End If

                End If

                s += vbCrLf

                ' Traffic points on the six hexsides, shown only when rule variable 459 is
                ' positive and Product is 6 or more.
                If game.Data.RuleVar(459) > 0 And game.Data.Product >= 6 Then
                    s += "Traffic Points: "
                    For l As Integer = 0 To 5
                        If l > 0 Then
                            s += ", "
                        End If
                        s += game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).LISpoints(l).ToString
                    Next
                    s += vbCrLf
                End If

                ' The location type's logistical value is added without a line break after it, so
                ' the next optional line supplies its own.
                If loc > -1 Then
                    Dim loctype As Integer = game.Data.LocObj(loc).Type
                    If loctype > -1 Then
                        If game.Data.LocTypeObj(loctype).Logistical > 0 Then
                            s += "LOGISITICAL POINTS: " & game.Data.LocTypeObj(loctype).Logistical.ToString
                        End If
                    End If
                End If

                ' Each battle-related value is added only when positive, on its own line, with
                ' regular, artillery and air battle stacks for the current regime listed in turn.
                Dim pts As Integer = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).BattleStack(game.Data.Turn)

                If pts > 0 Then
                    If s <> "" Then
                        s += vbCrLf
                    End If
                    s += "regular battlestack = " & Trim(Str(pts))
                End If

                pts = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).BattleStackArt(game.Data.Turn)

                If pts > 0 Then
                    If s <> "" Then
                        s += vbCrLf
                    End If
                    s += "artillery battlestack = " & Trim(Str(pts))
                End If

                pts = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).BattleStackAir(game.Data.Turn)

                If pts > 0 Then
                    If s <> "" Then
                        s += vbCrLf
                    End If
                    s += "air battlestack = " & Trim(Str(pts))
                End If

                pts = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).BattlePenalty(game.Data.Turn)
                If pts > 0 Then
                    If s <> "" Then
                        s += vbCrLf
                    End If
                    s += "battle penalty in AP = " & Trim(Str(pts))
                End If
                ' ZOC penalty: for each hostile regime with ZOC points on the hex, counted only
                ' when visible enemy units are in or around the hex, the rule's ZOCPen applies.
                ' The largest value is kept, not the sum, so two hostile regimes still give one
                ' penalty.
                Dim maxzoc As Integer = 0
                For j As Integer = 0 To game.Data.RegimeCounter
                    Dim addzoc As Integer = 0
                    If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, j) = True Then
                        If game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).ZocPts(j) > 0 Then
                            If game.HandyFunctionsObj.VisibleEnemyUnitsInOrAroundHEx(game.SelectX, game.SelectY, 0, game.Data.Turn, False, False, False) = True Then
                                addzoc += game.Data.RuleVar(UnitPtsEnum.ZOCPen)
                            End If
                        End If
                    End If
                    If addzoc > maxzoc Then
                        maxzoc = addzoc
                    End If
                Next j
                pts = maxzoc
                If pts > 0 Then
                    If s <> "" Then
                        s += vbCrLf
                    End If
                    s += "ZOC penalty in AP = " & Trim(Str(pts))
                End If

                ' Enemy-terrain AP penalty, then the supply and power points lost in the hex and
                ' destroyed there by the current regime, are each added only when positive.
                pts = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).APPenalty(game.Data.Turn)
                If pts > 0 Then
                    If s <> "" Then
                        s += vbCrLf
                    End If
                    s += "enemy terrain penalty in AP = " & Trim(Str(pts))
                End If

                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SupplyLost(game.Data.Turn) > 0 Then
                    pts = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SupplyLost(game.Data.Turn)
                    If s <> "" Then
                        s += vbCrLf
                    End If
                    s += "Supply lost in hex = " & Trim(Str(pts))
                End If
                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).PowerPointsLost(game.Data.Turn) > 0 Then
                    pts = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).PowerPointsLost(game.Data.Turn)
                    If s <> "" Then
                        s += vbCrLf
                    End If
                    s += "Power points lost in hex = " & Trim(Str(pts))
                End If
                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SupplyKilled(game.Data.Turn) > 0 Then
                    pts = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SupplyKilled(game.Data.Turn)
                    If s <> "" Then
                        s += vbCrLf
                    End If
                    s += "Supply points destroyed by you = " & Trim(Str(pts))
                End If
                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).PowerPointsKilled(game.Data.Turn) > 0 Then
                    pts = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).PowerPointsKilled(game.Data.Turn)
                    If s <> "" Then
                        s += vbCrLf
                    End If
                    s += "Power points destroyed by you = " & Trim(Str(pts))
                End If

                ' The body and the title are both upper-cased before measuring, so the centring
                ' uses the final text.
                s = UCase(s)
                shex = UCase(shex)

                siz = g.MeasureString(shex, game.BradatroFont5)
                ' The title is centred on the screen: a 200-pixel title on a 1280-pixel screen
                ' starts at x 540.
                tx = CInt(game.ScreenWidth / 2 - siz.Width / 2)

                DrawMod.DrawTextColouredBradatro(g, shex, game.BradatroFont5, tx, 47, Color.White, False)

                ' The tooltip region is 260×62, centred on the screen, and carries no data code,
                ' so hovering shows the report but clicking is not a tab action.
                Me.AddMouse(New Rectangle(CInt(game.ScreenWidth / 2) - 130, 0, 260, 62), shex, s, -1, -1)

            End If
        End If

    End Sub


    ''' <summary>
    ''' Writes the turn line at x 83, y 45: the current regime's name followed by a round number or
    ''' a calendar date, unless a special round label replaces it. It also adds a tooltip region
    ''' naming the round.
    ''' </summary>
    Public Sub DrawDate(ByRef g As Graphics)

        ' No text is drawn while no regime has the turn (Turn = −1).
        If game.Data.Turn > -1 Then
            If IsNothing(game.Data.TurnString) Then
                game.Data.TurnString = ""
            End If

            Dim s As String
            Dim dum As DateTime
            Dim ad As TimeSpan
            Dim ctr As Integer
            Dim siz As New SizeF
            Dim rect As Rectangle

            ' A non-empty TurnString is drawn as it stands, with no regime name and a tooltip
            ' saying the round is special.
            If game.Data.TurnString.Length > 0 Then
                s = game.Data.TurnString
                siz = g.MeasureString(s, game.BradatroFont4)
                ctr = 83
                rect = New Rectangle(ctr, 45, siz.Width, siz.Height)
                Me.AddMouse(rect, "", "This is a non-regular and special round.", -1, -1)

            Else
                ' AlternateRound = −1 means plain rounds: "Round n" is shown, unless
                ' AlternateRound2 is also set.
                If game.Data.AlternateRound = -1 Then
                    s = "Round " & Str(game.Data.Round)
                    ' AlternateRound2 counts hours per round. The date is built from a default
                    ' DateTime (year 1, month 1, day 1) by adding the start's year, month and day
                    ' minus one and its hour. Round 3 with 6 hours per round adds 12 hours to the
                    ' start time.
                    If game.Data.AlternateRound2 > -1 Then
                        dum = New DateTime
                        dum = dum.AddYears(game.Data.StartData.Year - 1)
                        dum = dum.AddMonths(game.Data.StartData.Month - 1)
                        dum = dum.AddDays(game.Data.StartData.Day - 1)
                        dum = dum.AddHours(game.Data.StartData.Hour)
                        ' The four-argument TimeSpan is (days, hours, minutes, seconds), so this
                        ' adds hours only.
                        ad = New TimeSpan(0, (game.Data.Round - 1) * game.Data.AlternateRound2, 0, 0)
                        dum = dum.Add(ad)
                        s = Trim(Str(dum.Day)) & "." & Left(game.HandyFunctionsObj.GetMonth(dum.Month), 3) & " " & Trim(Str(dum.Year)) & " " & Trim(Str(dum.Hour)) & ":00"
                        siz = g.MeasureString(s, game.BradatroFont4)
                        ctr = 83
                        rect = New Rectangle(ctr - 20, 45, siz.Width + 50, 20)
                        Me.AddMouse(rect, "", "This is round " & Trim(Str(game.Data.Round)) & ".", -1, -1)
                    End If
                    s = game.Data.RegimeObj(game.Data.Turn).Name & " " & s
                Else
                    dum = New DateTime
                    dum = dum.AddYears(game.Data.StartData.Year - 1)
                    dum = dum.AddMonths(game.Data.StartData.Month - 1)
                    dum = dum.AddDays(game.Data.StartData.Day - 1)
                    ' AlternateRound = 31 steps one calendar month per round; any other value is a
                    ' number of days per round. Round 4 at 7 days per round adds 21 days.
                    If game.Data.AlternateRound = 31 Then
                        dum = dum.AddMonths((game.Data.Round - 1) * 1)
                    Else
                        ' The day-based branch leaves the start hour out, so only day, month and
                        ' year are shown.
                        ad = New TimeSpan((game.Data.Round - 1) * game.Data.AlternateRound, 0, 0, 0)
                        dum = dum.Add(ad)
                    End If
                    ' The month is shortened to the first three characters returned by GetMonth.
                    s = Trim(Str(dum.Day)) & "." & Left(game.HandyFunctionsObj.GetMonth(dum.Month), 3) & "." & Trim(Str(dum.Year))
                    siz = g.MeasureString(s, game.BradatroFont4)
                    ctr = 83
                    rect = New Rectangle(ctr - 20, 45, siz.Width + 50, 20)
                    Me.AddMouse(rect, "", "This is round " & Trim(Str(game.Data.Round)) & ".", -1, -1)
                    s = game.Data.RegimeObj(game.Data.Turn).Name & " " & s
                End If
            End If

            ' The text is drawn once, after the branches, so all three cases share the same
            ' position and style.
            siz = g.MeasureString(s, game.BradatroFont4)
            ctr = 83
            DrawMod.DrawTextColouredNicely(g, s, game.BradatroFont4, ctr, 45, Color.LightGray, 1)
        End If


    End Sub

    ''' <summary>
    ''' Draws a 135×25 victory meter at x 248. A bar shows the share of map VP held by regime A, and
    ''' four markers show its major and minor thresholds. Its colour shows the result band, from the
    ''' point of view of whoever has the turn. The tooltip explains the numbers, and the result
    ''' counts can be cached across redraws.
    ''' </summary>
    Public Sub DrawVP(ByRef g As Graphics)

        Dim tx As Integer
        Dim ty As Integer
        Dim s As String

        tx = 248
        ty = 8

        Dim bp As Bitmap
        ' The slot frame is built from three 25-pixel pieces of the options bitmap, with the
        ' middle stretched to 85 pixels, all drawn at 75% colour.
        bp = BitmapStore.GetBitmap(game.MARCOPTSLOTS, 0)
        Dim rect As Rectangle
        Dim prect As Rectangle

        rect = New Rectangle(0, 0, 25, 25)
        prect = New Rectangle(tx, ty, 25, 25)
        DrawMod.DrawSimplePart2ColouredNew(g, bp, rect, prect, 0.75, 0.75, 0.75, 1)


        bp = BitmapStore.GetBitmap(game.MARCOPTSLOTS, 0)
        prect = New Rectangle(25, 0, 25, 25)
        rect = New Rectangle(tx + 25, ty, 85, 25)
        DrawMod.DrawSimplePart2ColouredNew(g, bp, prect, rect, 0.75, 0.75, 0.75, 1)


        bp = BitmapStore.GetBitmap(game.MARCOPTSLOTS, 0)
        prect = New Rectangle(50, 0, 25, 25)
        rect = New Rectangle(tx + 110, ty, 25, 25)
        DrawMod.DrawSimplePart2ColouredNew(g, bp, prect, rect, 0.75, 0.75, 0.75, 1)

        Dim vpA As Integer
        Dim vpB As Integer
        Dim ind As Integer
        ' The two sides and all thresholds are library variables of "VR Basic Lib". A missing
        ' variable reads as −1, except the casualty divider and last round, which default to 0.
        ind = game.Data.FindLibVar("VictoryRegimeA", "VR Basic Lib")

        vpA = -1
        If ind > -1 Then
            vpA = game.Data.LibVarObj(ind).value
        End If
        ind = game.Data.FindLibVar("VictoryRegimeB", "VR Basic Lib")
        vpB = -1
        If ind > -1 Then
            vpB = game.Data.LibVarObj(ind).value
        End If


        ' The frame is drawn before this check. The meter is then left empty when either side is
        ' missing or both sides are 0 or less.
        If (vpA <= 0 And vpB <= 0) Or vpA < 0 Or vpB < 0 Then
            Exit Sub
        End If

        Dim vp2 As Integer
        Dim vp3 As Integer
        Dim vp4 As Integer
        Dim vp5 As Integer

        Dim vpResults As Integer

        Dim vpLastround As Integer


        ' vp2 and vp4 are A's major and minor victory thresholds; vp3 and vp5 are the levels for
        ' B's major and minor victory.
        ind = game.Data.FindLibVar("VictoryMajorA", "VR Basic Lib")
        vp2 = -1
        If ind > -1 Then
            vp2 = game.Data.LibVarObj(ind).value
        End If

        ind = game.Data.FindLibVar("VictoryMinorA", "VR Basic Lib")
        vp4 = -1
        If ind > -1 Then
            vp4 = game.Data.LibVarObj(ind).value
        End If

        ind = game.Data.FindLibVar("VictoryMajorB", "VR Basic Lib")
        vp3 = -1
        If ind > -1 Then
            vp3 = game.Data.LibVarObj(ind).value
        End If

        ind = game.Data.FindLibVar("VictoryMinorB", "VR Basic Lib")
        vp5 = -1
        If ind > -1 Then
            vp5 = game.Data.LibVarObj(ind).value
        End If

        Dim vpRatio As Integer
        ind = game.Data.FindLibVar("VictoryCasualtyDivider", "VR Basic Lib")
        vpRatio = 0
        If ind > -1 Then
            vpRatio = game.Data.LibVarObj(ind).value
        End If


        ind = game.Data.FindLibVar("VictoryLastRound", "VR Basic Lib")
        vpLastround = 0
        If ind > -1 Then
            vpLastround = game.Data.LibVarObj(ind).value
        End If


        Dim killa As Integer
        Dim killb As Integer
        Dim pen As Integer

        Dim pen2killsA As Integer


        ' Kill counts are queried only on the first draw after the cache flag was cleared; later
        ' redraws read them from the fields.
        If game.EditObj.resourceVpCacheSet = False Then
            killa = game.EventRelatedObj.CheckRegimeKills(vpA, -1, -1, 1)
            killb = game.EventRelatedObj.CheckRegimeKills(vpB, -1, -1, 1)
            Me.cacheKillA = killa
            Me.cacheKillB = killb
        Else
            killa = Me.cacheKillA
            killb = Me.cacheKillB
        End If


        ' The casualty adjustment is A's kills minus B's kills, divided by the divider and rounded
        ' down with Int. 50 and 20 kills with a divider of 10 give +3, and 20 and 45 give −3.
        ' Without a divider there is no adjustment.
        pen = killa - killb
        pen2killsA = 0

        If vpRatio > 0 Then
            pen = Int(pen / vpRatio)
            pen2killsA = pen
        End If


        Dim i As Integer
        Dim j As Integer


        Dim total As Integer = 0
        Dim lastRound As Integer = 0

        Dim VPposscore As Integer = 0


        ' The map scan adds up all hex VP and the VP on hexes owned by A, and both go into the
        ' cache.
        If game.EditObj.resourceVpCacheSet = False Then

            For i = 0 To game.Data.MapObj(0).MapWidth
                For j = 0 To game.Data.MapObj(0).MapHeight
                    total += game.Data.MapObj(0).HexObj(i, j).VP
                    If vpA = game.Data.MapObj(0).HexObj(i, j).Regime Then
                        VPposscore += game.Data.MapObj(0).HexObj(i, j).VP
                    End If
                Next
            Next

            Me.cacheTotalVp = total
            Me.cacheVpA = VPposscore

        Else
            total = Me.cacheTotalVp
            VPposscore = Me.cacheVpA
        End If

        ' An empty VP map would make every division below fail, so the total is forced to 1.
        If total = 0 Then total = 1
        vpResults = VPposscore


        ' vpResults keeps the plain hex VP for the tooltip before the casualty adjustment is
        ' added.
        VPposscore += pen2killsA

        tx = 258
        ty = 16

        Dim width As Integer = 100
        Dim height As Integer = 7

        Dim bca As Color = Color.FromArgb(255, 100, 100, 100)
        Dim bc2 As Color = Color.FromArgb(255, 140, 140, 140)

        DrawMod.DrawBlock(g, tx, ty, width, height, bca.R, bca.G, bca.B, bca.A)

        DrawMod.DrawRectangle(g, tx, ty, width, height, bc2.R, bc2.G, bc2.B, bc2.A, 1)

        Dim tx2 As Integer = tx + 1
        Dim ty2 As Integer = ty + 1

        ' Bar length is 98 × score / total rounded down: 30 of 120 VP gives 24 pixels, inside a
        ' 100-pixel track that starts at 258.
        Dim w2 As Integer = Math.Floor(98 * VPposscore / total)
        Dim h2 As Integer = 5

        Dim result As Integer = 0


        Dim c2 As Color


        ' Bands: at least vp2 is A major (1), at least vp4 is A minor (2), above vp5 is a draw
        ' (3), above vp3 is B minor (4), otherwise B major (5). Green means good for A when A has
        ' the turn, and the colours are mirrored for anyone else.
        If game.Data.Turn = vpA Then
            If VPposscore >= vp2 Then
                c2 = Color.GreenYellow
                result = 1
            ElseIf VPposscore >= vp4 Then
                c2 = Color.Yellow
                result = 2
            ElseIf VPposscore > vp5 Then
                c2 = Color.LightBlue
                result = 3
            ElseIf VPposscore > vp3 Then
                c2 = Color.Orange
                result = 4
            Else
                c2 = Color.Red
                result = 5
            End If
        Else
            ' Same bands with the colour scale reversed, so red always marks the outcome worst for
            ' the viewer.
            If VPposscore >= vp2 Then
                c2 = Color.Red
                result = 1
            ElseIf VPposscore >= vp4 Then
                c2 = Color.Orange
                result = 2
            ElseIf VPposscore > vp5 Then
                c2 = Color.LightBlue
                result = 3
            ElseIf VPposscore > vp3 Then
                c2 = Color.Yellow
                result = 4
            Else
                c2 = Color.GreenYellow
                result = 5
            End If
        End If


        ' The band colour is darkened, and the gradient runs from half its brightness to it.
        c2 = DrawMod.LightenColor(c2, -35)

        Dim c22 As Color = c2
        c22 = Color.FromArgb(255, c2.R * 0.5, c2.G * 0.5, c2.B * 0.5)

        DrawMod.DrawBlockGradient(g, tx2, ty2, w2, h2, c22, c2)


        ' Each marker is grey unless it is the reached band, in which case it takes the band
        ' colour as its outline and a darker fill. The highlight colour is swapped when regime B
        ' has the turn.
        bc2 = Color.FromArgb(255, 140, 140, 140)
        Dim col3 As Color
        If vp2 > 0 Then
            If result = 1 Then

                col3 = Color.GreenYellow
                If game.Data.Turn = vpB Then
                    col3 = Color.Red
                End If

                bc2 = col3
                col3 = DrawMod.LightenColor(col3, -40)
            ElseIf vp2 < VPposscore Then
                col3 = Color.FromArgb(120, 120, 120, 120)
            Else
                col3 = Color.FromArgb(120, 120, 120, 120)
            End If
        End If

        ' Marker position is 258 + 100 × threshold / total − 2: a vp2 of 60 out of 100 puts the
        ' major marker at 316.
        tx = 258 + Math.Floor(100 * vp2 / total) - 2
        ty = 14
        width = 4
        height = 11

        DrawMod.DrawBlock(g, tx, ty, width, height, col3.R, col3.G, col3.B, col3.A)
        DrawMod.DrawRectangle(g, tx, ty, width, height, bc2.R, bc2.G, bc2.B, bc2.A, 1)

        Dim temtx As Integer = tx

        bc2 = Color.FromArgb(255, 140, 140, 140)
        If vp4 > 0 Then
            If result = 2 Then
                col3 = Color.Yellow
                If game.Data.Turn = vpB Then
                    col3 = Color.Orange
                End If
                bc2 = col3
                col3 = DrawMod.LightenColor(col3, -40)
            ElseIf vp4 < VPposscore Then
                col3 = Color.FromArgb(120, 120, 120, 120)
            Else
                col3 = Color.FromArgb(120, 120, 120, 120)
            End If
        End If

        ' Each later marker is kept at least 4 pixels left of the one before. With vp4 = 58 out of
        ' 100 the marker would be at 314, so it moves to 312.
        tx = 258 + Math.Floor(100 * vp4 / total) - 2
        If tx > temtx - 4 Then
            tx = temtx - 4
        End If
        ty = 14
        width = 4
        height = 11


        DrawMod.DrawBlock(g, tx, ty, width, height, col3.R, col3.G, col3.B, col3.A)
        DrawMod.DrawRectangle(g, tx, ty, width, height, bc2.R, bc2.G, bc2.B, bc2.A, 1)
        temtx = tx


        bc2 = Color.FromArgb(255, 140, 140, 140)
        If vp5 > 0 Then
            If result = 4 Then
                col3 = Color.Orange
                If game.Data.Turn = vpB Then
                    col3 = Color.Yellow
                End If
                bc2 = col3
                col3 = DrawMod.LightenColor(col3, -40)
            ElseIf vp5 < VPposscore Then
                col3 = Color.FromArgb(120, 120, 120, 120)
            Else
                col3 = Color.FromArgb(120, 120, 120, 120)
            End If
        End If


        ' The draw marker is pushed left of the minor marker in the same way.
        tx = 258 + Math.Floor(100 * vp5 / total) - 2
        If tx > temtx - 4 Then
            tx = temtx - 4
        End If
        ty = 14
        width = 4
        height = 11


        DrawMod.DrawBlock(g, tx, ty, width, height, col3.R, col3.G, col3.B, col3.A)
        DrawMod.DrawRectangle(g, tx, ty, width, height, bc2.R, bc2.G, bc2.B, bc2.A, 1)
        temtx = tx


        bc2 = Color.FromArgb(255, 140, 140, 140)
        If vp3 > 0 Then
            If result = 5 Then
                col3 = Color.Red
                If game.Data.Turn = vpB Then
                    col3 = Color.GreenYellow
                End If
                bc2 = col3
                col3 = DrawMod.LightenColor(col3, -40)
            ElseIf vp5 < VPposscore Then
                col3 = Color.FromArgb(120, 120, 120, 120)
            Else
                col3 = Color.FromArgb(120, 120, 120, 120)
            End If
        End If


        ' The B-major marker is placed last, left of all others.
        tx = 258 + Math.Floor(100 * vp3 / total) - 2
        If tx > temtx - 4 Then
            tx = temtx - 4
        End If
        ty = 14
        width = 4
        height = 11

        DrawMod.DrawBlock(g, tx, ty, width, height, col3.R, col3.G, col3.B, col3.A)
        DrawMod.DrawRectangle(g, tx, ty, width, height, bc2.R, bc2.G, bc2.B, bc2.A, 1)


        ' Box for the flags, the score text and the tooltip region; tx and ty return to the frame
        ' origin.
        tx = 248
        ty = 8
        width = 135
        height = 25
        Dim ExtraInfo As String = ""
        Dim infoSt As String

        ' The tooltip starts with A's adjusted VP and, if there was a casualty adjustment, the
        ' signed change and the plain hex VP.
        infoSt = game.Data.RegimeObj(vpA).Name & " has " & VPposscore.ToString() & " VP. "
        ' A negative adjustment already has its minus sign; a positive one gets an explicit "+".
        If pen2killsA < 0 Then
            infoSt = infoSt & "Was modified with " & pen2killsA.ToString() & " VP for excess losses. " & _
            "(hex VP=" & vpResults.ToString() & ")"
        ElseIf pen2killsA > 0 Then
            infoSt = infoSt & "Was modified with +" & pen2killsA.ToString() & " VP for good loss ratio. " & _
                "(hex VP=" & vpResults.ToString() & ")"
        End If

        infoSt = infoSt & vbCrLf & vbCrLf

        If result = 1 Then
            infoSt = infoSt & "That means current VP results in '" & game.Data.RegimeObj(vpA).Name & " Major Victory' "
            ExtraInfo = game.Data.RegimeObj(vpA).Name & " Major Victory"
        ElseIf result = 2 Then
            infoSt = infoSt & "That means current VP results in '" & game.Data.RegimeObj(vpA).Name & " Minor Victory' "
            ExtraInfo = game.Data.RegimeObj(vpA).Name & " Minor Victory"
        ElseIf result = 3 Then
            infoSt = infoSt & "That means current VP results in 'Draw' "
            ExtraInfo = "Draw"
        ElseIf result = 4 Then
            infoSt = infoSt & "That means current VP results in '" & game.Data.RegimeObj(vpB).Name & " Minor Victory' "
            ExtraInfo = game.Data.RegimeObj(vpB).Name & " Minor Victory"

        ElseIf result = 5 Then
            infoSt = infoSt & "That means current VP results in '" & game.Data.RegimeObj(vpB).Name & " Major Victory' "
            ExtraInfo = game.Data.RegimeObj(vpB).Name & " Major Victory"
        End If

        Dim infoStExtra As String = ""

        ' The end-of-game date uses the hour-based calendar from VictoryLastRound, the same way
        ' DrawDate does.
        If game.Data.AlternateRound2 > -1 Then

            Dim dum As New DateTime
            dum = dum.AddYears(game.Data.StartData.Year - 1)
            dum = dum.AddMonths(game.Data.StartData.Month - 1)
            dum = dum.AddDays(game.Data.StartData.Day - 1)
            dum = dum.AddHours(game.Data.StartData.Hour)

            Dim scro As Integer
            scro = vpLastround

            ' The three-argument TimeSpan is (hours, minutes, seconds): last round 20 at 6 hours
            ' per round adds 114 hours.
            Dim ad As New TimeSpan((scro - 1) * game.Data.AlternateRound2, 0, 0)
            dum = dum.Add(ad)
            infoStExtra = Trim(Str(dum.Day)) & "." & Left(game.HandyFunctionsObj.GetMonth(dum.Month), 3) & " " & Trim(Str(dum.Year)) & " " & Trim(Str(dum.Hour)) & ":00"

        End If


        ' Once a winner is set, the title names it and the tooltip drops the thresholds. It shows
        ' the occupied VP and the casualty adjustment instead.
        If game.Data.Winner > -1 Then
            ExtraInfo = "Game won by " & game.Data.RegimeObj(game.Data.Winner).Name
            infoSt = game.Data.RegimeObj(vpA).Name & " currently has " & VPposscore.ToString() & " VP on map occupied. "
            If pen > 0 Then
                infoSt = infoSt & vbCrLf & "And on top of that a bonus of " & pen.ToString() & " VP for casualty ratio."
            End If
            If pen < 0 Then
                infoSt = infoSt & vbCrLf & "Which should be diminished with " & pen.ToString() & " VP for casualty ratio."
            End If

        Else

            ' Rounds left count the current round: with last round 20 and round 18 the title reads
            ' "… in 3 rounds"; on the last round or later nothing is added.
            Dim rogr As Integer = vpLastround + 1 - game.Data.Round
            If rogr > 0 Then
                ExtraInfo += " in " & rogr.ToString & " rounds"
            End If
            ' The threshold list is worded from A's side, and its colour words follow the same
            ' turn-based mirroring as the bar.
            infoSt += vbCrLf & "when game ends after the last round on " & infoStExtra & "." & vbCrLf & "(round " & vpLastround.ToString & ")."


            infoSt = infoSt & vbCrLf
            infoSt = infoSt & vbCrLf
            If vpA = game.Data.Turn Then
                infoSt = infoSt & "If " & game.Data.RegimeObj(vpA).Name & " has " & vp2.ToString() & " or more VP it is a Major " & game.Data.RegimeObj(vpA).Name & " Victory. (GREEN)" & vbCrLf
                infoSt = infoSt & "If " & game.Data.RegimeObj(vpA).Name & " has " & vp4.ToString() & " or more VP it is a Minor " & game.Data.RegimeObj(vpA).Name & " Victory. (YELLOW)" & vbCrLf
                infoSt = infoSt & "If " & game.Data.RegimeObj(vpA).Name & " has " & vp5.ToString() & " or less VP it is a Minor " & game.Data.RegimeObj(vpB).Name & " Victory. (ORANGE)" & vbCrLf
                infoSt = infoSt & "If " & game.Data.RegimeObj(vpA).Name & " has " & vp3.ToString() & " or less VP it is a Major " & game.Data.RegimeObj(vpB).Name & " Victory. (RED)" & vbCrLf
            Else
                infoSt = infoSt & "If " & game.Data.RegimeObj(vpA).Name & " has " & vp2.ToString() & " or more VP it is a Major " & game.Data.RegimeObj(vpA).Name & " Victory. (RED)" & vbCrLf
                infoSt = infoSt & "If " & game.Data.RegimeObj(vpA).Name & " has " & vp4.ToString() & " or more VP it is a Minor " & game.Data.RegimeObj(vpA).Name & " Victory. (ORANGE)" & vbCrLf
                infoSt = infoSt & "If " & game.Data.RegimeObj(vpA).Name & " has " & vp5.ToString() & " or less VP it is a Minor " & game.Data.RegimeObj(vpB).Name & " Victory. (YELLOW)" & vbCrLf
                infoSt = infoSt & "If " & game.Data.RegimeObj(vpA).Name & " has " & vp3.ToString() & " or less VP it is a Major " & game.Data.RegimeObj(vpB).Name & " Victory. (GREEN)" & vbCrLf
            End If
        End If

        ' B's flag goes at the left end and A's at the right, matching bar growth from left to
        ' right as A gains VP.
        bp = BitmapStore.GetBitmap(game.Data.RegimeObj(vpB).NationalIconSprite, 1)
        DrawMod.DrawSimple(g, bp, tx - 2, ty + 4)

        bp = BitmapStore.GetBitmap(game.Data.RegimeObj(vpA).NationalIconSprite, 1)
        DrawMod.DrawSimple(g, bp, tx + width - 24, ty + 5)

        ' The score is right-aligned against A's flag.
        s = VPposscore.ToString()
        Dim siz As SizeF
        siz = g.MeasureString(s, game.BradatroFont4)
        ' The text is drawn twice, black one pixel down-right and then white, for a drop shadow.
        DrawMod.DrawTextColouredNicely(g, s, game.BradatroFont4, tx + width - 24 - siz.Width + 1, ty + 2 + 1, Color.Black, 1)
        DrawMod.DrawTextColouredNicely(g, s, game.BradatroFont4, tx + width - 24 - siz.Width, ty + 2, Color.White, 1)
        Me.AddMouse(New Rectangle(tx, ty, width, height), ExtraInfo, infoSt, -1, -1)
        ' Later redraws reuse the cached kills and VP until something clears the flag again, as
        ' the constructor does.
        game.EditObj.resourceVpCacheSet = True

        Return

    End Sub


    ''' <summary>
    ''' Draws the political-points slot for the current regime, plus up to three script-defined info
    ''' slots in the two-row layout. It is skipped entirely when rule variable 814 is 1 or more, and
    ''' for an AI regime when rule variable 976 equals 1.
    ''' </summary>
    Public Sub DrawPP(ByRef g As Graphics)

        If game.Data.Turn > -1 And game.Data.RuleVar(814) < 1 Then
            If game.Data.RegimeObj(game.Data.Turn).AI = True And game.Data.RuleVar(976) = 1 Then
                Exit Sub
            End If


            ' Product 6 and later use the two-row layout at the right; older products use a single
            ' slot at x 75.
            If game.Data.Product >= 6 Then

                Dim i As Integer, j As Integer, tx As Integer, ty As Integer
                Dim g1 As String
                Dim k As Integer
                Dim l As String
                Dim bp As Bitmap

                ' The empty Then skips the info slots in history start-up; the PP slot is still
                ' drawn.
                If game.EditObj.OrderType = OrderEnum.StartingUp Then
                Else

                    tx = game.ScreenWidth - 330
                    ty = 10

                    ' Each info slot reads four strings from TempString 750 + 4i: event picture
                    ' number, frame index, label and tooltip. A slot whose first string is empty
                    ' is skipped.
                    For i = 0 To 2
                        ' Slots fill from ScreenWidth − 330 at y 10, 130 pixels apart. Only
                        ' drawing slot 1 moves the next one to the second row, so with all three
                        ' set they land at −330 and −200 on row 1 and −330 on row 2.
                        If game.Data.TempString(750 + (i * 4)).Length > 0 Then
                            j = Val(game.Data.TempString(750 + (i * 4)))
                            k = Val(game.Data.TempString(751 + (i * 4)))

                            g1 = game.Data.TempString(752 + (i * 4))
                            l = game.Data.TempString(753 + (i * 4))


                            ' Each slot frame is built from three 25-pixel pieces, the middle
                            ' stretched to 85, giving 135 pixels.
                            bp = BitmapStore.GetBitmap(game.MARCOPTSLOTS, 0)
                            Dim rect As Rectangle
                            Dim prect As Rectangle

                            rect = New Rectangle(0, 0, 25, 25)
                            prect = New Rectangle(tx, ty, 25, 25)
                            DrawMod.DrawSimplePart2(g, bp, rect, prect)


                            bp = BitmapStore.GetBitmap(game.MARCOPTSLOTS, 0)
                            prect = New Rectangle(25, 0, 25, 25)
                            rect = New Rectangle(tx + 25, ty, 85, 25)
                            DrawMod.DrawSimplePart2(g, bp, prect, rect)


                            bp = BitmapStore.GetBitmap(game.MARCOPTSLOTS, 0)
                            prect = New Rectangle(50, 0, 25, 25)
                            rect = New Rectangle(tx + 110, ty, 25, 25)
                            DrawMod.DrawSimplePart2(g, bp, prect, rect)


                            ' The icon is frame k of a strip of 24×16 cells in the event picture,
                            ' so frame 2 reads source x 48.
                            bp = BitmapStore.GetBitmap(game.Data.EventPicNr(j), 0)
                            prect = New Rectangle(k * 24, 0, 24, 16)
                            rect = New Rectangle(tx + 3, ty + 5, 24, 16)


                            DrawMod.DrawSimplePart2(g, bp, prect, rect)
                            DrawMod.DrawTextColouredNicely(g, g1, game.BradatroFont8, tx + 27, ty + 5, Color.LightGray, 1)
                            Me.AddMouse(New Rectangle(tx, ty, 135, 20), g1, l, -1, -1)
                            ' Advances to the next column; the row change below overrides it after
                            ' the second slot.
                            tx += 130

                            If i = 1 Then
                                tx = game.ScreenWidth - 330
                                ty = 43
                            End If
                        End If
                    Next i
                End If

                ' The PP slot sits on the second row at ScreenWidth − 200, beside the third info
                ' slot.
                tx = game.ScreenWidth - 330 + 130
                ty = 43


                bp = BitmapStore.GetBitmap(game.MARCOPTSLOTS, 0)
                Dim rect2 As Rectangle
                Dim prect2 As Rectangle

                rect2 = New Rectangle(0, 0, 25, 25)
                prect2 = New Rectangle(tx, ty, 25, 25)
                DrawMod.DrawSimplePart2(g, bp, rect2, prect2)


                bp = BitmapStore.GetBitmap(game.MARCOPTSLOTS, 0)
                prect2 = New Rectangle(25, 0, 25, 25)
                rect2 = New Rectangle(tx + 25, ty, 85, 25)
                DrawMod.DrawSimplePart2(g, bp, prect2, rect2)


                bp = BitmapStore.GetBitmap(game.MARCOPTSLOTS, 0)
                prect2 = New Rectangle(50, 0, 25, 25)
                rect2 = New Rectangle(tx + 110, ty, 25, 25)
                DrawMod.DrawSimplePart2(g, bp, prect2, rect2)

                DrawMod.DrawTextColouredBradatro(g, "pp", game.BradatroFont8, tx + 5, ty + 3, Color.LightGray, False)

                Dim sizept As New SizeF
                ' Large values are shortened: above 9999 to whole thousands with CInt rounding
                ' (12600 shows "13k"), from 1000 to 9999 to one decimal (3460 shows "3.5k").
                Dim sptr As String = game.Data.RegimeObj(game.Data.Turn).ResPts.ToString()
                If game.Data.RegimeObj(game.Data.Turn).ResPts > 9999 Then
                    sptr = CInt(game.Data.RegimeObj(game.Data.Turn).ResPts / 1000).ToString & "k"
                ElseIf game.Data.RegimeObj(game.Data.Turn).ResPts > 999 Then
                    sptr = Math.Round(game.Data.RegimeObj(game.Data.Turn).ResPts / 1000, 1).ToString & "k"
                End If
                sizept = g.MeasureString(sptr, game.BradatroFont6)

                DrawMod.DrawTextColouredNicely(g, sptr, game.BradatroFont8, tx + 60 - sizept.Width, ty + 3, Color.White, 1)
                Me.AddMouse(New Rectangle(tx, ty, 135, 20), "Political Points", "You need PP’s to play Regime Action Cards or make Decisions", -1, -1)

            Else

                ' Single-slot layout for older products, at x 75, y 2 with a 75-pixel tooltip
                ' region.
                Dim tx As Integer = 75
                Dim ty As Integer = 2

                Dim bp As Bitmap
                bp = BitmapStore.GetBitmap(game.MARCOPTSLOTS, 0)
                DrawMod.DrawSimple(g, bp, tx, ty)

                DrawMod.DrawTextColouredBradatro(g, "pp", game.BradatroFont8, tx + 5, ty + 3, Color.White, False)

                Dim sizept As New SizeF
                Dim sptr As String = game.Data.RegimeObj(game.Data.Turn).ResPts.ToString()
                If game.Data.RegimeObj(game.Data.Turn).ResPts > 9999 Then
                    sptr = CInt(game.Data.RegimeObj(game.Data.Turn).ResPts / 1000).ToString & "k"
                ElseIf game.Data.RegimeObj(game.Data.Turn).ResPts > 999 Then
                    sptr = Math.Round(game.Data.RegimeObj(game.Data.Turn).ResPts / 1000, 1).ToString & "k"
                End If
                sizept = g.MeasureString(sptr, game.BradatroFont6)

                DrawMod.DrawTextColouredBradatro(g, sptr, game.BradatroFont8, tx + 60 - sizept.Width, ty + 3, Color.White, False)
                Me.AddMouse(New Rectangle(tx, ty, 75, 20), "Political Points", "You need PP’s to play Regime Action Cards or make Decisions", -1, -1)
                tx += 75
            End If
        End If

    End Sub

    ''' <summary>
    ''' Draws up to three resource slots: the value of a script-defined string-list slot, then the
    ''' game slots and regime slots marked for display. Each gets an icon and a tooltip region. If a
    ''' diary string list is configured, a DIARY button is added after the last slot.
    ''' </summary>
    Public Sub DrawResources(ByRef g As Graphics)

        Dim i As Integer, j As Integer, tx As Integer, ty As Integer
        Dim g1 As String
        Dim k As Integer
        Dim l As String

        Dim siz3 As New SizeF

        Dim gsid As Integer

        tx = 0
        j = 0
        ty = 3

        ' Slot positions by count: the first two sit right of the scope at ScreenWidth / 2 + 320
        ' and + 400 (960 and 1040 on a 1280-pixel screen) and the third at x 165. Rule variable
        ' 419 moves the first two 50 pixels right to clear the extra hex columns.
        Dim tx2(9, 9) As Integer
        tx2(1, 1) = CInt(game.ScreenWidth / 2) + 158 + 162
        tx2(2, 1) = CInt(game.ScreenWidth / 2) + 158 + 162 + 75 + 5
        tx2(3, 1) = 165

        ' The 50-pixel shift matches the width of the extra hex-stat columns that the same rule
        ' enables.
        If game.Data.RuleVar(419) > 0 Then
            tx2(1, 1) += 50
            tx2(2, 1) += 50
        End If

        j = 0
        ' l is the regime slot name that gets per-hex fuel handling: "oil" plus rule variable 949.
        ' When the rule is below 1, a fixed string is used.
        l = "oil" & game.Data.RuleVar(949).ToString()
        If game.Data.RuleVar(949) < 1 Then
            l = "1!impossible!!x423121"
        End If
        ' With rule variable 411 set and a lookup key in TempString(731), the value comes from
        ' that string list for the current regime's id. It is drawn at x 165 and counts as the
        ' first slot, so the next slot goes to the second position.
        If game.Data.RuleVar(411) > 0 Then
            If game.Data.TempString(731).Length > 1 Then
                j += 1
                Dim slId As Integer = game.HandyFunctionsObj.GetStringListByID(game.Data.RuleVar(411))
                ' Values above 9999 are shown as whole thousands rounded down, e.g. 15800 as
                ' "15k", with the label from TempString(732) in front.
                i = Val(game.Data.StringListObj(slId).GetData2(0, game.Data.RegimeObj(game.Data.Turn).id, 1, game.Data.TempString(731), 2))

                g1 = i.ToString

                If i > 9999 Then
                    g1 = CInt(Int(i / 1000)).ToString & "k"
                    g1 = game.Data.TempString(732) & " " & g1
                Else
                    g1 = game.Data.TempString(732) & " " & g1
                End If


                tx = 165

                Dim bp As Bitmap
                bp = BitmapStore.GetBitmap(game.MARCOPTSLOTS, 0)
                DrawMod.DrawSimple(g, bp, tx, 2)

                DrawMod.DrawTextColouredBradatro(g, g1, game.BradatroFont8, tx + 2, ty + 2, Color.White, False)
                Me.AddMouse(New Rectangle(tx, 2, 75, 20), "", game.Data.TempString(733), -1, -1)
            End If
        End If

        ' Game and regime slots are shown only for Product below 7.
        If game.Data.Product < 7 Then

            For i = 0 To 499

                ' A game slot is listed when marked for display and its value is 0 or more. j
                ' counts every listed slot, but only the first three are drawn.
                If game.Data.GameSlotShow2(i) = True And game.Data.GameSlot(i) > -1 Then

                    j += 1
                    If j <= 3 Then

                        g1 = Trim(Str(game.Data.GameSlot(i)))

                        ' Int truncates, so 15800 shows "15k" here, unlike the rounding in DrawPP.
                        If game.Data.GameSlot(i) > 9999 Then
                            g1 = CInt(Int(game.Data.GameSlot(i) / 1000)).ToString & "k"
                        End If

                        ' Icon choice: a small picture when the slot has one, otherwise its NATO
                        ' symbol if that graphic is loaded, otherwise the bare frame. The value is
                        ' drawn 24 pixels in, after the icon area.
                        If game.Data.GameSlotSmallGfx(i) > -1 Then
                            tx = tx2(j, 1)

                            Dim bp As Bitmap
                            bp = BitmapStore.GetBitmap(game.MARCOPTSLOTS, 0)
                            DrawMod.DrawSimple(g, bp, tx, 2)
                            bp = BitmapStore.GetBitmap(game.Data.SmallPicNr(game.Data.GameSlotSmallGfx(i)), 0)
                            DrawMod.DrawSimple(g, bp, tx, 2)

                            tx += 24

                            DrawMod.DrawTextColouredBradatro(g, g1, game.BradatroFont8, tx, ty + 2, Color.White, False)
                            Me.AddMouse(New Rectangle(tx2(j, 1), 2, 75, 20), "", game.Data.GameSlotName(i), -1, -1)
                        Else
                            'nato
                            If game.Data.GameSlotNato(i) > 0 Then
                                ' A NATO slot whose graphic number is 0 or less draws nothing, but
                                ' it has already used up its position count.
                                If game.NATO(game.Data.GameSlotNato(i)) > 0 Then

                                    tx = tx2(j, 1)

                                    Dim bp As Bitmap
                                    bp = BitmapStore.GetBitmap(game.MARCOPTSLOTS, 0)
                                    DrawMod.DrawSimple(g, bp, tx, 2)
                                    bp = BitmapStore.GetBitmap(game.NATO(game.Data.GameSlotNato(i)), 0)
                                    DrawMod.DrawSimple(g, bp, tx, 2)

                                    tx += 24

                                    DrawMod.DrawTextColouredBradatro(g, g1, game.BradatroFont8, tx, ty + 2, Color.White, False)
                                    Me.AddMouse(New Rectangle(tx2(j, 1), 2, 75, 20), "", game.Data.GameSlotName(i), -1, -1)
                                End If
                            Else
                                tx = tx2(j, 1)

                                Dim bp As Bitmap
                                bp = BitmapStore.GetBitmap(game.MARCOPTSLOTS, 0)
                                DrawMod.DrawSimple(g, bp, tx, 2)

                                tx += 24

                                DrawMod.DrawTextColouredBradatro(g, g1, game.BradatroFont8, tx, ty + 2, Color.White, False)
                                Me.AddMouse(New Rectangle(tx2(j, 1), 2, 75, 20), "", game.Data.GameSlotName(i), -1, -1)
                            End If
                        End If

                    End If
                End If
            Next i

            ' Regime slots follow in the same positions, skipped when rule variable 814 is 1 or
            ' more.
            For i = 0 To 499
                If game.Data.RegimeSlotShow(i) = True And game.Data.RuleVar(814) < 1 Then

                    gsid = i

                    ' The fuel slot shows the fuel available at the selected hex, through the slot
                    ' index GetFuelSlot949 returns. It shows "N/A" with no hex selected, and the
                    ' slot is then not drawn at all because gsid is −1.
                    If game.Data.RegimeSlotName(i) = l Then

                        If game.SelectX > -1 And game.SelectY > -1 Then

                            ' Icon, name and value below all come from gsid, so the fuel slot may
                            ' show a different slot's name and picture than the one marked for
                            ' display.
                            gsid = game.HandyFunctionsObj.GetFuelSlot949(-1, game.SelectX, game.SelectY)
                            If gsid > -1 Then
                                k = game.Data.RegimeObj(game.Data.Turn).RegimeSlot(gsid)
                                g1 = k.ToString
                                If k > 9999 Then
                                    g1 = CInt(Int(k / 1000)).ToString & "k"
                                End If

                            Else
                                g1 = "N/A"
                            End If
                        Else
                            g1 = "N/A"
                        End If

                    Else


                        ' Ordinary regime slots show the current regime's value, with thousands
                        ' shortened as for game slots.
                        g1 = Trim(Str(game.Data.RegimeObj(game.Data.Turn).RegimeSlot(i)))

                        If game.Data.RegimeObj(game.Data.Turn).RegimeSlot(i) > 9999 Then
                            g1 = CInt(Int(game.Data.RegimeObj(game.Data.Turn).RegimeSlot(i) / 1000)).ToString & "k"
                        End If

                    End If

                    ' A regime slot with a negative value is left out and does not use a position.
                    If gsid > -1 Then
                        If game.Data.RegimeObj(game.Data.Turn).RegimeSlot(gsid) > -1 Then
                            j += 1
                            If j <= 3 Then


                                ' Here a small picture must be above 0, not just −1 or more, to be
                                ' used.
                                If game.Data.RegimeSlotSmallGfx(gsid) > 0 Then

                                    tx = tx2(j, 1)

                                    Dim bp As Bitmap
                                    bp = BitmapStore.GetBitmap(game.MARCOPTSLOTS, 0)
                                    DrawMod.DrawSimple(g, bp, tx, 2)
                                    bp = BitmapStore.GetBitmap(game.Data.SmallPicNr(game.Data.RegimeSlotSmallGfx(gsid)), 0)
                                    DrawMod.DrawSimple(g, bp, tx, 2)

                                    tx += 24

                                    DrawMod.DrawTextColouredBradatro(g, g1, game.BradatroFont8, tx, ty + 2, Color.White, False)
                                    Me.AddMouse(New Rectangle(tx2(j, 1), 2, 75, 20), "", game.Data.RegimeSlotName(gsid), -1, -1)
                                Else
                                    'nato
                                    If game.Data.RegimeSlotNato(gsid) > 0 Then
                                        tx = tx2(j, 1)

                                        Dim bp As Bitmap
                                        bp = BitmapStore.GetBitmap(game.MARCOPTSLOTS, 0)
                                        DrawMod.DrawSimple(g, bp, tx, 2)
                                        bp = BitmapStore.GetBitmap(game.NATO(game.Data.RegimeSlotNato(gsid)), 0)
                                        DrawMod.DrawSimple(g, bp, tx, 2)

                                        tx += 24

                                        DrawMod.DrawTextColouredBradatro(g, g1, game.BradatroFont8, tx, ty + 2, Color.White, False)
                                        Me.AddMouse(New Rectangle(tx2(j, 1), 2, 75, 20), "", game.Data.RegimeSlotName(gsid), -1, -1)
                                    Else
                                        tx = tx2(j, 1)

                                        Dim bp As Bitmap
                                        bp = BitmapStore.GetBitmap(game.MARCOPTSLOTS, 0)
                                        DrawMod.DrawSimple(g, bp, tx, 2)


                                        tx += 24

                                        DrawMod.DrawTextColouredBradatro(g, g1, game.BradatroFont8, tx, ty + 2, Color.White, False)
                                        Me.AddMouse(New Rectangle(tx2(j, 1), 2, 75, 20), "", game.Data.RegimeSlotName(gsid), -1, -1)
                                    End If
                                End If

                            End If
                        End If

                    End If

                End If
            Next i

        End If

        ' The DIARY button appears when rule variable 971 names an existing string list.
        Dim opm As Boolean = False
        If game.Data.RuleVar(971) > 0 Then

            i = game.HandyFunctionsObj.GetStringListByID(game.Data.RuleVar(971))
            If i > -1 Then
                If game.Data.StringListObj(i).Length > -1 Then
                    opm = True
                End If
            End If
        End If

        ' The button goes 80 pixels right of the last slot position used, or after the first
        ' position when fewer than two slots were drawn.
        If opm Then
            If j <= 1 Then
                i = tx2(1, 1) + 80
            End If

            If j = 2 Then
                i = tx2(2, 1) + 80
            End If

            If j >= 3 Then
                i = tx2(3, 1) + 80
            End If

            ' It is added only if it fits within the bar width; a click on it is handled through
            ' cinButId in HandleMouseClick.
            If i + 80 <= Me.w Then
                Me.cinButId = Me.AddSubPart(New TextButtonPartClass("DIARY", 75, "Click here to re-read the diary of private Paul Brandt shown at the start of turn. ", Me.OwnBitmap, i, 3, False, False, 24, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0), i, 3, 75, 24, 1)
            End If
        End If

    End Sub
    ''' <summary>
    ''' Picks the tooltip for the point under the mouse. Mouse regions are checked first, in
    ''' registration order, so the earliest matching region wins. Sub-parts are checked after that,
    ''' and their Descript is used as a fallback.
    ''' </summary>
    Public Overrides Sub HandleToolTip(x As Integer, y As Integer)

        Dim i As Integer


        ' Regions with a positive data code are clickable tabs and set TipButton; tooltip-only
        ' regions leave it as it was.
        For i = 0 To Me.MouseCounter
            If x > Me.MouseRect(i).X And x < Me.MouseRect(i).X + Me.MouseRect(i).Width Then
                If y > Me.MouseRect(i).Y And y < Me.MouseRect(i).Y + Me.MouseRect(i).Height Then
                    If Me.MouseData(i) > 0 Then
                        game.EditObj.TipButton = True
                    End If
                    game.EditObj.TipTitle = Me.MouseTitle(i)
                    game.EditObj.TipText = Me.MouseText(i)
                    ' DrawScope's report contains a table padded with spaces. The "<FIXEDSYS>"
                    ' marker on the title tells the tip renderer to use a fixed-width font so the
                    ' columns line up.
                    If InStr(game.EditObj.TipText, "MX-ENTR") > 0 Then
                        game.EditObj.TipTitle += "<FIXEDSYS>"
                    End If

                    Exit Sub
                End If
            End If

        Next


        ' Sub-parts are reached only when no mouse region matched. TipButton is cleared first so
        ' it shows whether the part set a tip itself.
        If Me.SubPartCounter > -1 Then
            For i = 0 To Me.SubPartCounter
                If x > Me.SubPartX(i) And x < Me.SubPartX(i) + Me.SubPartW(i) Then
                    If y > Me.SubPartY(i) And y < Me.SubPartY(i) + Me.SubPartH(i) Then

                        game.EditObj.TipButton = False
                        ' Coordinates are passed relative to the sub-part's own origin.
                        Me.SubPartList(i).HandleToolTip(x - Me.SubPartX(i), y - Me.SubPartY(i))
                        If game.EditObj.TipButton = True Then
                            Exit Sub
                        Else
                            ' A part that set no tip but has a description gets that text with an
                            ' empty title.
                            If Me.SubPartList(i).Descript > "" Then
                                game.EditObj.TipButton = True
                                game.EditObj.TipTitle = ""
                                game.EditObj.TipText = Me.SubPartList(i).Descript
                                Exit Sub
                            End If

                        End If
                    End If
                End If
            Next i
        End If

    End Sub

    ''' <summary>
    ''' Ends the human turn: it clears per-turn warnings and the selected card, optionally takes a
    ''' screenshot and an autosave, and fires the after-turn events. It then asks the host to run
    ''' the EndTurnStuff build step. With no human players left and no admin rights, it resets the
    ''' game and returns to the start menu instead.
    ''' </summary>
    Public Function DoEndTurnStuff() As WindowReturnClass
        Dim ret As New WindowReturnClass

        Dim playerCounter As Integer
        ' The human-player count is taken before anything changes, so a game with none left goes
        ' straight back to the menu.
        playerCounter = game.HandyFunctionsObj.GetHumanPlayers


        ' The two warning flags are cleared so the warnings can show again next turn.
        game.EditObj.dc4_temp_warning1done = False
        game.EditObj.dc4_temp_warning2done = False


        game.EditObj.DoCardSlot = -1
        game.EditObj.HandCard = -1

        ' The AI object is created on demand so the following turn steps can rely on it.
        If IsNothing(game.NewAIObj) = True Then
            game.NewAIObj = New NewAIClass(game)
        End If

        ' This branch replaces game.Data and game.EditObj with fresh objects and skips the
        ' autosave and events below, so nothing from the ended game is kept.
        If playerCounter < 1 And game.SuperAdminRights = False Then
            game.Data = New DataClass(25, 25, False)
            game.EditObj = New EditClass(game.AppPath & "editobj.txt")
            If game.Data.UseAI = 1 Then
                game.NewAIObj.LastRegime = -1
            End If
            game.EditObj.ShowInitialMenu = True
            ret.AddCommand(WindowCommandEnum.fromWindowClassSetBuildStep, BuildStepEnum.StartupMenu)
            ret.SetFlag(True)
            Return ret
        End If


        Dim ctr As Integer
        ' The AIlist marker of every historical unit is cleared before the other players move.
        For ctr = 0 To game.Data.HistoricalUnitCounter
            game.Data.HistoricalUnitObj(ctr).AIlist = 0
        Next

        ' The wait cursor is set here; the host has to restore it after the end-turn processing.
        game.FormRef.Cursor = Cursors.WaitCursor
        If game.EditObj.Screenshoton = True Then
            game.HandyFunctionsObj.doscreenshot("b", 0)
        End If

        ' The autosave is skipped in PBEM games. The file is named after the scenario and round,
        ' e.g. "<name>_autosave_7.dc4" in savedgames, then zipped. It is written before the
        ' after-turn events, so it holds the state before they run.
        If game.EditObj.AutoSave = True And game.Data.PBEM = False Then
            Dim newfile As String = game.AppPath & "savedgames\" & game.Data.Name & "_autosave_" & game.Data.Round.ToString & ".dc4"
            game.Data.serialize(newfile)
            game.HandyFunctionsObj.ZipFile(newfile)
        End If

        ' After-turn events run only for a human regime.
        If game.Data.Turn <> -1 Then
            If game.Data.RegimeObj(game.Data.Turn).AI = False Then
                game.EventRelatedObj.DoCheckEvents(EventsEnum.AfterTurn)
            End If
        End If

        game.EditObj.dc4_last_supply_x = -1
        game.EditObj.MapPopupMode = False

        ' The actual turn hand-over happens in the host's EndTurnStuff build step, not in this
        ' window.
        ret.AddCommand(WindowCommandEnum.fromWindowClassSetBuildStep, BuildStepEnum.EndTurnStuff)
        ret.SetFlag(True)
        Return ret
    End Function

    ''' <summary>
    ''' Handles clicks on the bar. Sub-part buttons come first, then tab regions by data code. A
    ''' view tab toggles its view and returns the build steps that rebuild the windows below; the
    ''' MAP and HIS tabs switch between play and history mode. Clicks high on the bar that hit
    ''' nothing close any open view. A return flagged True means the click was consumed.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim ret As New WindowReturnClass

        ' While a tutorial order is active, all clicks on the bar are ignored.
        If game.EditObj.TutOrder > -1 Then
            Return ret
        End If


        Dim i As Integer

        ' Buttons are matched by sub-part id against the stored ids; the cases are checked in
        ' order diary, end turn, history, play.
        If Me.SubPartCounter > -1 Then

            For i = 0 To Me.SubPartCounter
                If x > Me.SubPartX(i) And x < Me.SubPartX(i) + Me.SubPartW(i) Then
                    If y > Me.SubPartY(i) And y < Me.SubPartY(i) + Me.SubPartH(i) Then

                        ' The id fields are 0 for buttons that are not present.
                        Select Case Me.SubPartID(i)

                            Case Me.cinButId
                                ret.AddCommand(WindowCommandEnum.fromWindowClassSetBuildStep, BuildStepEnum.Loading)
                                Me.SubPartFlag(i) = True
                                ret.SetFlag(True)
                                Return ret


                            ' The don't-show-AI preference is copied again before ending the turn,
                            ' in case it changed since the last repaint.
                            Case Me.butNextTurnId

                                game.Data.DontShowAIMove = game.EditObj.dontShowAImoves

                                Return Me.DoEndTurnStuff()


                            ' Entering history: the supply layer is switched off and OrderType set
                            ' to StartingUp before the host builds history mode.
                            Case Me.butHistoryId

                                game.EditObj.LayerSupplyOn = False
                                game.EditObj.OrderType = OrderEnum.StartingUp


                                ret.AddCommand(WindowCommandEnum.fromWindowClassSetBuildStep, BuildStepEnum.SetHistoryMode)
                                ret.SetFlag(True)
                                Return ret

                            ' Leaving history: the coordinate list is reset and OrderType returns
                            ' to Nothing before the host rebuilds the normal view.
                            Case Me.butPlayId

                                game.EditObj.TempCoordList = New CoordList
                                ret.AddCommand(WindowCommandEnum.fromWindowClassSetBuildStep, BuildStepEnum.SetViewMode)
                                game.EditObj.OrderType = OrderEnum.Nothing

                                ret.SetFlag(True)
                                Return ret

                        End Select

                    End If
                End If
            Next i
        End If

        ' Only regions with a positive code are tabs. The loop takes the first match, so
        ' overlapping edges go to the tab drawn earlier.
        For i = 0 To Me.MouseCounter
            If Me.MouseData(i) > 0 Then
                If x > Me.MouseRect(i).X And x < Me.MouseRect(i).X + Me.MouseRect(i).Width Then
                    If y > Me.MouseRect(i).Y And y < Me.MouseRect(i).Y + Me.MouseRect(i).Height Then


                        Select Case Me.MouseData(i)
                            ' Every view tab follows one pattern. If its view is open, it goes
                            ' back to 0 and returns NoMouseClickBelow so the map does not also
                            ' take the click. Otherwise it sets the view and queues that window's
                            ' initiation step. dostuff runs before returning in both cases, so the
                            ' raised tab changes at once.
                            Case 1

                                ' Second click on BRIEF while it is open closes it.
                                If game.EditObj.SetViewMode2 = ViewEnum.Brief Then
                                    game.EditObj.SetViewMode2 = 0
                                    Me.dostuff()
                                    ret.AddCommand(WindowCommandEnum.fromWindowClassDoBuildStep, BuildStepEnum.SetViewModeAndInitiateWindows)
                                    ret.AddCommand(WindowCommandEnum.fromWindowClassAssignProductDependables, 12)
                                    ret.SetFlag(True)
                                    ret.NoMouseClickBelow = True
                                    Return ret
                                Else
                                    ' Opening BRIEF also queues the diary initiation step after
                                    ' the window rebuild.
                                    game.EditObj.SetViewMode2 = ViewEnum.Brief
                                    Me.dostuff()
                                    ret.AddCommand(WindowCommandEnum.fromWindowClassDoBuildStep, BuildStepEnum.SetViewModeAndInitiateWindows)
                                    ret.AddCommand(WindowCommandEnum.fromWindowClassAssignProductDependables, 12)
                                    ret.AddCommand(WindowCommandEnum.fromWindowClassQueueBuildStep, BuildStepEnum.DiaryInitiation)

                                    ret.SetFlag(True)
                                    Return ret
                                End If

                            Case 2

                                If game.EditObj.SetViewMode2 = ViewEnum.Stats Then
                                    game.EditObj.SetViewMode2 = 0
                                    Me.dostuff()
                                    ret.AddCommand(WindowCommandEnum.fromWindowClassDoBuildStep, BuildStepEnum.SetViewModeAndInitiateWindows)
                                    ret.AddCommand(WindowCommandEnum.fromWindowClassAssignProductDependables, 12)
                                    ret.SetFlag(True)
                                    ret.NoMouseClickBelow = True
                                    Return ret
                                Else
                                    game.EditObj.SetViewMode2 = ViewEnum.Stats
                                    Me.dostuff()
                                    ret.AddCommand(WindowCommandEnum.fromWindowClassDoBuildStep, BuildStepEnum.SetViewModeAndInitiateWindows)
                                    ret.AddCommand(WindowCommandEnum.fromWindowClassAssignProductDependables, 12)

                                    ret.AddCommand(WindowCommandEnum.fromWindowClassQueueBuildStep, BuildStepEnum.StatsWindowInitiation)

                                    ret.SetFlag(True)
                                    Return ret
                                End If

                            Case 3

                                If game.EditObj.SetViewMode2 = ViewEnum.OOB Then
                                    game.EditObj.SetViewMode2 = 0
                                    Me.dostuff()
                                    ret.AddCommand(WindowCommandEnum.fromWindowClassDoBuildStep, BuildStepEnum.SetViewModeAndInitiateWindows)
                                    ret.AddCommand(WindowCommandEnum.fromWindowClassAssignProductDependables, 12)
                                    ret.SetFlag(True)
                                    ret.NoMouseClickBelow = True
                                    Return ret
                                Else
                                    game.EditObj.SetViewMode2 = ViewEnum.OOB
                                    Me.dostuff()
                                    ret.AddCommand(WindowCommandEnum.fromWindowClassDoBuildStep, BuildStepEnum.SetViewModeAndInitiateWindows)
                                    ret.AddCommand(WindowCommandEnum.fromWindowClassAssignProductDependables, 12)
                                    ret.AddCommand(WindowCommandEnum.fromWindowClassQueueBuildStep, BuildStepEnum.OrderofbattleWindowInitiation)
                                    ret.SetFlag(True)
                                    Return ret
                                End If

                            Case 4
                                If game.EditObj.SetViewMode2 = ViewEnum.Reps Then
                                    game.EditObj.SetViewMode2 = 0
                                    Me.dostuff()
                                    ret.AddCommand(WindowCommandEnum.fromWindowClassDoBuildStep, BuildStepEnum.SetViewModeAndInitiateWindows)
                                    ret.AddCommand(WindowCommandEnum.fromWindowClassAssignProductDependables, 12)
                                    ret.SetFlag(True)
                                    ret.NoMouseClickBelow = True
                                    Return ret
                                Else
                                    game.EditObj.SetViewMode2 = ViewEnum.Reps
                                    Me.dostuff()
                                    ret.AddCommand(WindowCommandEnum.fromWindowClassDoBuildStep, BuildStepEnum.SetViewModeAndInitiateWindows)
                                    ret.AddCommand(WindowCommandEnum.fromWindowClassAssignProductDependables, 12)
                                    ret.AddCommand(WindowCommandEnum.fromWindowClassQueueBuildStep, BuildStepEnum.MessageWindowInitiation)
                                    ret.SetFlag(True)
                                    Return ret
                                End If

                            Case 5
                                If game.EditObj.SetViewMode2 = ViewEnum.Cards Then
                                    game.EditObj.SetViewMode2 = 0
                                    Me.dostuff()
                                    ret.AddCommand(WindowCommandEnum.fromWindowClassDoBuildStep, BuildStepEnum.SetViewModeAndInitiateWindows)
                                    ret.AddCommand(WindowCommandEnum.fromWindowClassAssignProductDependables, 12)
                                    ret.SetFlag(True)
                                    ret.NoMouseClickBelow = True
                                    Return ret
                                Else
                                    game.EditObj.SetViewMode2 = ViewEnum.Cards
                                    Me.dostuff()
                                    ret.AddCommand(WindowCommandEnum.fromWindowClassDoBuildStep, BuildStepEnum.SetViewModeAndInitiateWindows)
                                    ret.AddCommand(WindowCommandEnum.fromWindowClassAssignProductDependables, 12)
                                    ret.AddCommand(WindowCommandEnum.fromWindowClassQueueBuildStep, BuildStepEnum.CardsWindowInitiation)
                                    ret.SetFlag(True)
                                    Return ret
                                End If

                            Case 6

                                If game.EditObj.SetViewMode2 = ViewEnum.ScreenMap Then
                                    game.EditObj.SetViewMode2 = 0
                                    Me.dostuff()
                                    ret.AddCommand(WindowCommandEnum.fromWindowClassDoBuildStep, BuildStepEnum.SetViewModeAndInitiateWindows)
                                    ret.AddCommand(WindowCommandEnum.fromWindowClassAssignProductDependables, 12)
                                    ret.SetFlag(True)
                                    ret.NoMouseClickBelow = True
                                    Return ret
                                Else
                                    game.EditObj.SetViewMode2 = ViewEnum.ScreenMap
                                    Me.dostuff()
                                    ret.AddCommand(WindowCommandEnum.fromWindowClassDoBuildStep, BuildStepEnum.SetViewModeAndInitiateWindows)
                                    ret.AddCommand(WindowCommandEnum.fromWindowClassAssignProductDependables, 12)
                                    ret.AddCommand(WindowCommandEnum.fromWindowClassQueueBuildStep, BuildStepEnum.StrategicMapWindowInitiation)

                                    ret.SetFlag(True)
                                    ret.NoMouseClickBelow = True
                                    Return ret
                                End If

                            Case 7

                                If game.EditObj.SetViewMode2 = ViewEnum.MiniMap Then
                                    game.EditObj.SetViewMode2 = 0
                                    Me.dostuff()
                                    ret.AddCommand(WindowCommandEnum.fromWindowClassDoBuildStep, BuildStepEnum.SetViewModeAndInitiateWindows)
                                    ret.AddCommand(WindowCommandEnum.fromWindowClassAssignProductDependables, 12)
                                    ret.SetFlag(True)
                                    ret.NoMouseClickBelow = True
                                    Return ret
                                Else
                                    game.EditObj.SetViewMode2 = ViewEnum.MiniMap
                                    Me.dostuff()
                                    ret.AddCommand(WindowCommandEnum.fromWindowClassDoBuildStep, BuildStepEnum.SetViewModeAndInitiateWindows)
                                    ret.AddCommand(WindowCommandEnum.fromWindowClassAssignProductDependables, 12)
                                    ret.AddCommand(WindowCommandEnum.fromWindowClassQueueBuildStep, BuildStepEnum.MiniMapWindowInitiation)

                                    ret.SetFlag(True)
                                    Return ret
                                End If

                            Case 8
                                If game.EditObj.SetViewMode2 = ViewEnum.Prefs Then
                                    game.EditObj.SetViewMode2 = 0
                                    Me.dostuff()
                                    ret.AddCommand(WindowCommandEnum.fromWindowClassDoBuildStep, BuildStepEnum.SetViewModeAndInitiateWindows)
                                    ret.AddCommand(WindowCommandEnum.fromWindowClassAssignProductDependables, 12)
                                    ret.SetFlag(True)
                                    ret.NoMouseClickBelow = True
                                    Return ret
                                Else
                                    game.EditObj.SetViewMode2 = ViewEnum.Prefs
                                    Me.dostuff()
                                    ret.AddCommand(WindowCommandEnum.fromWindowClassDoBuildStep, BuildStepEnum.SetViewModeAndInitiateWindows)
                                    ret.AddCommand(WindowCommandEnum.fromWindowClassAssignProductDependables, 12)
                                    ret.AddCommand(WindowCommandEnum.fromWindowClassQueueBuildStep, BuildStepEnum.PreferencesWindowInitiation)
                                    ret.SetFlag(True)
                                    Return ret
                                End If

                            ' Codes 9, 11, 12 and 13 always open their view and have no
                            ' close-on-second-click branch. The management views 11–13 share one
                            ' initiation step and differ only in the view value.
                            Case 9
                                game.EditObj.SetViewMode2 = ViewEnum.Diary

                                Me.dostuff()

                                ret.AddCommand(WindowCommandEnum.fromWindowClassDoBuildStep, BuildStepEnum.SetViewModeAndInitiateWindows)
                                ret.AddCommand(WindowCommandEnum.fromWindowClassAssignProductDependables, 12)
                                ret.AddCommand(WindowCommandEnum.fromWindowClassQueueBuildStep, BuildStepEnum.HelpWindowInitiation)

                                ret.SetFlag(True)
                                Return ret


                            ' Code 11 selects the first management view.
                            Case 11
                                game.EditObj.SetViewMode2 = ViewEnum.ManageScreenUnitDec

                                Me.dostuff()

                                ret.AddCommand(WindowCommandEnum.fromWindowClassDoBuildStep, BuildStepEnum.SetViewModeAndInitiateWindows)
                                ret.AddCommand(WindowCommandEnum.fromWindowClassAssignProductDependables, 12)
                                ret.AddCommand(WindowCommandEnum.fromWindowClassQueueBuildStep, BuildStepEnum.ManagementWindowInitiation)

                                ret.SetFlag(True)
                                Return ret

                            Case 12
                                game.EditObj.SetViewMode2 = ViewEnum.ManageScreenUnitDec2

                                Me.dostuff()

                                ret.AddCommand(WindowCommandEnum.fromWindowClassDoBuildStep, BuildStepEnum.SetViewModeAndInitiateWindows)
                                ret.AddCommand(WindowCommandEnum.fromWindowClassAssignProductDependables, 12)
                                ret.AddCommand(WindowCommandEnum.fromWindowClassQueueBuildStep, BuildStepEnum.ManagementWindowInitiation)

                                ret.SetFlag(True)
                                Return ret

                            Case 13
                                game.EditObj.SetViewMode2 = ViewEnum.ManageScreenUnitDec3

                                Me.dostuff()

                                ret.AddCommand(WindowCommandEnum.fromWindowClassDoBuildStep, BuildStepEnum.SetViewModeAndInitiateWindows)
                                ret.AddCommand(WindowCommandEnum.fromWindowClassAssignProductDependables, 12)
                                ret.AddCommand(WindowCommandEnum.fromWindowClassQueueBuildStep, BuildStepEnum.ManagementWindowInitiation)

                                ret.SetFlag(True)
                                Return ret


                            ' Code 2001 is the MAP tab in history start-up. It leaves history by
                            ' clearing the coordinate list and order type and asking the host to
                            ' rebuild the normal view.
                            Case 2001
                                game.EditObj.TempCoordList = New CoordList
                                game.EditObj.OrderType = OrderEnum.Nothing
                                ret.AddCommand(WindowCommandEnum.fromWindowClassSetBuildStep, BuildStepEnum.SetViewMode)
                                game.EditObj.OrderType = OrderEnum.Nothing
                                ret.SetFlag(True)
                                Return ret

                            ' Code 2002 is the HIS tab or the H key. Supply layer, unit-decision
                            ' mode, last supply hex and map popup are all reset before history
                            ' mode is built, so nothing from play mode leaks into it.
                            Case 2002

                                game.EditObj.LayerSupplyOn = False
                                game.EditObj.udsUnitOrderMode = UnitDecisionSubEnum.NoUnitDecision
                                game.EditObj.dc4_last_supply_x = -1
                                game.EditObj.MapPopupMode = False

                                game.EditObj.OrderType = OrderEnum.StartingUp
                                ret.AddCommand(WindowCommandEnum.fromWindowClassSetBuildStep, BuildStepEnum.SetHistoryMode)
                                ret.SetFlag(True)
                                Return ret

                        End Select

                    End If
                End If
            End If
        Next i

        ' A click in the top 32 pixels that hit no tab or button closes any open view and is
        ' always consumed, even when no view was open.
        If y < 32 Then
            If game.EditObj.SetViewMode2 > 0 Then
                game.EditObj.SetViewMode2 = 0
                Me.dostuff()
                ret.AddCommand(WindowCommandEnum.fromWindowClassDoBuildStep, BuildStepEnum.SetViewModeAndInitiateWindows)
                ret.AddCommand(WindowCommandEnum.fromWindowClassAssignProductDependables, 12)
                ret.SetFlag(True)

            End If
            ret.NoMouseClickBelow = True
            Return ret
        End If

        ' Below that, only the centre 316 pixels over the scope still block the map: 482 to 798 on
        ' a 1280-pixel bar.
        If y < 64 Then
            If x > (Me.w / 2) - 158 And x < (Me.w / 2) + 158 Then
                ret.NoMouseClickBelow = True
            End If
        End If

        ' Anything else is left for the windows beneath.
        ret.SetFlag(False)
        Return ret
    End Function

    ''' <summary>
    ''' Keyboard shortcuts, reusing the click logic by faking a click inside the target region. H
    ''' (72) opens history, F1–F8 (112–119) toggle the tabs, and Escape (27) closes an open view.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass
        Dim ret As New WindowReturnClass
        Dim i As Integer

        ' H finds the region coded 2002. That region exists only while HIS is clickable, so H does
        ' nothing during AI moves or once history is active.
        If nr = 72 Then
            For i = 0 To Me.MouseCounter
                If Me.MouseData(i) = 2002 Then
                    ret = Me.HandleMouseClick(Me.MouseRect(i).X + 1, Me.MouseRect(i).Y + 1, 1)
                    ret.SetFlag(True)
                    Return ret
                End If
            Next i
        End If


        ' If the tab's index is set, the fake click goes just inside its rectangle.
        ' HandleMouseClick then decides whether to open the view or close an already open one.
        If nr = 112 And Me.tab1 > -1 Then
            ret = Me.HandleMouseClick(Me.MouseRect(Me.tab1).X + 10, Me.MouseRect(Me.tab1).Y + 1, 1)
            ret.SetFlag(True)
            Return ret
        End If
        ' If the tab has no index (its view is open or it is disabled), the same key closes
        ' whatever view is open. With STATS open, F3 closes it while F2 switches to BRIEF.
        If nr = 112 And game.EditObj.SetViewMode2 > 0 Then
            game.EditObj.SetViewMode2 = 0
            Me.dostuff()
            ret.AddCommand(WindowCommandEnum.fromWindowClassDoBuildStep, BuildStepEnum.SetViewModeAndInitiateWindows)
            ret.AddCommand(WindowCommandEnum.fromWindowClassAssignProductDependables, 12)
            ret.SetFlag(True)
            Return ret
        End If

        ' BRIEF's fake click lands 20 pixels down instead of 1; the tab rectangle starts at the
        ' raised ty, so both points fall within the same 80×75 region.
        If nr = 113 And Me.tab2 > -1 Then
            ret = Me.HandleMouseClick(Me.MouseRect(Me.tab2).X + 10, Me.MouseRect(Me.tab2).Y + 20, 1)
            ret.SetFlag(True)
            Return ret
        End If
        If nr = 113 And game.EditObj.SetViewMode2 > 0 Then
            game.EditObj.SetViewMode2 = 0
            Me.dostuff()
            ret.AddCommand(WindowCommandEnum.fromWindowClassDoBuildStep, BuildStepEnum.SetViewModeAndInitiateWindows)
            ret.AddCommand(WindowCommandEnum.fromWindowClassAssignProductDependables, 12)
            ret.SetFlag(True)
            Return ret
        End If

        If nr = 114 And Me.tab3 > -1 Then
            ret = Me.HandleMouseClick(Me.MouseRect(Me.tab3).X + 10, Me.MouseRect(Me.tab3).Y + 1, 1)
            ret.SetFlag(True)
            Return ret
        End If
        If nr = 114 And game.EditObj.SetViewMode2 > 0 Then
            game.EditObj.SetViewMode2 = 0
            Me.dostuff()
            ret.AddCommand(WindowCommandEnum.fromWindowClassDoBuildStep, BuildStepEnum.SetViewModeAndInitiateWindows)
            ret.AddCommand(WindowCommandEnum.fromWindowClassAssignProductDependables, 12)
            ret.SetFlag(True)
            Return ret
        End If

        If nr = 115 And Me.tab4 > -1 Then
            ret = Me.HandleMouseClick(Me.MouseRect(Me.tab4).X + 10, Me.MouseRect(Me.tab4).Y + 1, 1)
            ret.SetFlag(True)
            Return ret
        End If
        If nr = 115 And game.EditObj.SetViewMode2 > 0 Then
            game.EditObj.SetViewMode2 = 0
            Me.dostuff()
            ret.AddCommand(WindowCommandEnum.fromWindowClassDoBuildStep, BuildStepEnum.SetViewModeAndInitiateWindows)
            ret.AddCommand(WindowCommandEnum.fromWindowClassAssignProductDependables, 12)
            ret.SetFlag(True)
            Return ret
        End If

        If nr = 116 And Me.tab5 > -1 Then
            ret = Me.HandleMouseClick(Me.MouseRect(Me.tab5).X + 10, Me.MouseRect(Me.tab5).Y + 1, 1)
            ret.SetFlag(True)
            Return ret
        End If
        If nr = 116 And game.EditObj.SetViewMode2 > 0 Then
            game.EditObj.SetViewMode2 = 0
            Me.dostuff()
            ret.AddCommand(WindowCommandEnum.fromWindowClassDoBuildStep, BuildStepEnum.SetViewModeAndInitiateWindows)
            ret.AddCommand(WindowCommandEnum.fromWindowClassAssignProductDependables, 12)
            ret.SetFlag(True)
            Return ret
        End If

        If nr = 117 And Me.tab6 > -1 Then
            ret = Me.HandleMouseClick(Me.MouseRect(Me.tab6).X + 10, Me.MouseRect(Me.tab6).Y + 1, 1)
            ret.SetFlag(True)
            Return ret
        End If
        If nr = 117 And game.EditObj.SetViewMode2 > 0 Then
            game.EditObj.SetViewMode2 = 0
            Me.dostuff()
            ret.AddCommand(WindowCommandEnum.fromWindowClassDoBuildStep, BuildStepEnum.SetViewModeAndInitiateWindows)
            ret.AddCommand(WindowCommandEnum.fromWindowClassAssignProductDependables, 12)
            ret.SetFlag(True)
            Return ret
        End If

        If nr = 118 And Me.tab7 > -1 Then
            ret = Me.HandleMouseClick(Me.MouseRect(Me.tab7).X + 10, Me.MouseRect(Me.tab7).Y + 1, 1)
            ret.SetFlag(True)
            Return ret
        End If
        If nr = 118 And game.EditObj.SetViewMode2 > 0 Then
            game.EditObj.SetViewMode2 = 0
            Me.dostuff()
            ret.AddCommand(WindowCommandEnum.fromWindowClassDoBuildStep, BuildStepEnum.SetViewModeAndInitiateWindows)
            ret.AddCommand(WindowCommandEnum.fromWindowClassAssignProductDependables, 12)
            ret.SetFlag(True)
            Return ret
        End If

        ' tab8 is set only by the mini-map button drawn during AI moves. On a human turn F8 can
        ' only close an open view.
        If nr = 119 And Me.tab8 > -1 Then
            ret = Me.HandleMouseClick(Me.MouseRect(Me.tab8).X + 10, Me.MouseRect(Me.tab8).Y + 1, 1)
            ret.SetFlag(True)
            Return ret
        End If
        If nr = 119 And game.EditObj.SetViewMode2 > 0 Then
            game.EditObj.SetViewMode2 = 0
            Me.dostuff()
            ret.AddCommand(WindowCommandEnum.fromWindowClassDoBuildStep, BuildStepEnum.SetViewModeAndInitiateWindows)
            ret.AddCommand(WindowCommandEnum.fromWindowClassAssignProductDependables, 12)
            ret.SetFlag(True)
            Return ret
        End If

        ' Escape closes an open view except in history start-up, where it is left to other
        ' handlers.
        If nr = 27 Then
            If game.EditObj.SetViewMode2 > 0 Then
                If game.EditObj.OrderType <> OrderEnum.StartingUp Then

                    game.EditObj.SetViewMode2 = 0
                    Me.dostuff()
                    ret.AddCommand(WindowCommandEnum.fromWindowClassDoBuildStep, BuildStepEnum.SetViewModeAndInitiateWindows)
                    ret.AddCommand(WindowCommandEnum.fromWindowClassAssignProductDependables, 12)
                    ret.SetFlag(True)
                    Return ret
                End If
            End If
        End If


        ' An unhandled key returns an unflagged result so other windows can act on it.
        Return ret
    End Function

End Class
