''' <summary>
''' Draws and drives a 320-pixel-wide side panel that shows one of three views, chosen by
''' game.EditObj.rightSideBarMode. Mode 1 shows the commanding officer with staff figures and hand
''' cards. Mode 2 shows the selected unit with order buttons and collapsible stat sections. Mode 3
''' shows the selected hex with attack buttons, hex stats, combat history and supply-base details.
''' dostuff is the single redraw path: it releases every sub-part whose id is kept in the fields,
''' clears the mouse regions, repaints OwnBitmap and adds fresh buttons and regions, so every
''' handler that changes state calls it afterwards. HandleMouseMove, HandleToolTip and
''' HandleMouseClick work only from the regions and sub-part ids of the last redraw, and popups
''' opened here return through PopUpRefresh or, for blow bridge and repair, through the form3_
''' fields polled in handleTimer.
''' </summary>
Public Class RightSideBar
    Inherits WindowClass

    ''' <summary>
    ''' Each of these fields holds the id AddSubPart returned for a button, or 0 when no such button
    ''' exists. The unsuffixed field is the clickable variant matched in HandleMouseClick. The field
    ''' ending in 2 is the greyed variant, which only carries a tooltip. In the unit view dostuff
    ''' first uses the unsuffixed fields as plain 1/0 enable flags and then overwrites them with
    ''' real ids, so every one must be zeroed at the start of each redraw.
    ''' </summary>
    Dim attackButtonId As Integer
    Dim artAttackButtonId As Integer
    Dim attackButtonId2 As Integer
    Dim artAttackButtonId2 As Integer
    ''' <summary>
    ''' Ids of the collapse/expand header buttons: 1 to 3 belong to the hex view's sections and 4 to
    ''' 7 to the unit view's. HandleMouseClick toggles the matching Dc4_RightWindow_Expand flag when
    ''' one is clicked. The fields ending in 2 and the eighth pair are released in dostuff like the
    ''' rest.
    ''' </summary>
    Dim expand1id As Integer
    Dim expand2id As Integer
    Dim expand3id As Integer
    Dim expand4id As Integer
    Dim expand5id As Integer
    Dim expand6id As Integer
    Dim expand7id As Integer
    Dim expand1id2 As Integer
    Dim expand2id2 As Integer
    Dim expand3id2 As Integer
    Dim expand4id2 As Integer
    Dim expand5id2 As Integer
    Dim expand6id2 As Integer
    Dim expand7id2 As Integer
    Dim expand8id As Integer
    Dim expand8id2 As Integer
    Dim TransportButtonId As Integer
    Dim TransportButtonId2 As Integer
    Dim BattleGroupButtonId As Integer
    Dim BattleGroupButtonId2 As Integer
    Dim BlowBridgeButtonId As Integer
    Dim BlowBridgeButtonId2 As Integer
    Dim HqUnitButtonId As Integer
    Dim HqUnitButtonId2 As Integer
    Dim infraButtonId As Integer
    Dim infraButtonId2 As Integer
    Dim autoMoveButtonId As Integer
    Dim autoMoveButtonId2 As Integer
    ''' <summary>
    ''' Standing-order and supply-base-mode button ids, indexed by the option's position starting at
    ''' 1. SOrepl fills slots 1 to 6, SOretr and SOintercept 1 to 4, SOsup 1 to 3 and SOmode 1 to 5.
    ''' HandleMouseClick scans slots 1 to 6 of each array to map a click back to an option, so the
    ''' slot order here and there must agree.
    ''' </summary>
    Dim SOretr(9) As Integer
    Dim SOsup(9) As Integer
    Dim SOrepl(9) As Integer
    Dim SOintercept(9) As Integer
    Dim SOmode(9) As Integer
    ''' <summary>
    ''' Panel size in pixels, passed to NewBackGroundAndClearAll on every redraw; w is fixed at 320
    ''' and h comes from the constructor.
    ''' </summary>
    Dim w As Integer
    Dim h As Integer
    ''' <summary>
    ''' Number of the section most recently expanded (1 to 7), or -1 for none. The auto-collapse
    ''' step in dostuff never closes this section, so the one the user just opened stays open while
    ''' older ones give way.
    ''' </summary>
    Dim lastOpened As Integer = -1
    ''' <summary>
    ''' MouseData code (5000 plus the hand index) of the last hand card clicked in left/right-click
    ''' mode; HandleMouseClick subtracts 5000 to read the card from the officer's hand.
    ''' </summary>
    Dim cardsel As Integer
    ''' <summary>
    ''' MouseData code of the card under the pointer: 5000 plus an index into the officer's hand,
    ''' 7000 plus an index into the deck, or -1 for none. dostuff decodes it to highlight that card.
    ''' HandleMouseMove and handleTimer reset it to -1 when the pointer leaves the window.
    ''' </summary>
    Dim cardhover As Integer
    ''' <summary>
    ''' Selected unit saved before a click temporarily swaps in the commanding HQ for a popup.
    ''' PopUpRefresh puts it back and resets this field to -1, so -1 means there is nothing to
    ''' restore.
    ''' </summary>
    Dim cacheUnitSelected As Integer = -1

    ''' <summary>
    ''' Builds the panel at a fixed width of 320 and the given height, keeps the window and
    ''' rectangle it sits over, and draws the first frame at once, so the window has content and
    ''' mouse regions before any event arrives. cardsel and cardhover must be -1 before that first
    ''' dostuff, because dostuff decodes cardhover.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, theight As Integer, ByRef tLowerWindow As WindowClass, ByRef tLowerRect As Rectangle)
        MyBase.New(tGame, 320, theight, 8, -1, False, 0, True, "", True, Nothing, -1, -1, False)
        NewGfx = True
        LowerWindow = tLowerWindow
        LowerRect = tLowerRect
        w = 320
        h = theight
        BlockBlit = True

        cardsel = -1
        cardhover = -1
        dostuff()
    End Sub

    ''' <summary>
    ''' Lets the base class process the move first, then hit-tests this panel's mouse regions from
    ''' the last redraw. Only card regions matter here. Entering a hand card (5000 to 6999) or deck
    ''' card (7000 to 8999) that differs from cardhover stores its code and redraws, so the
    ''' highlight follows the pointer, and the set flag requests a repaint. Moving within the same
    ''' card changes nothing, which avoids a full dostuff for every pixel of movement.
    ''' </summary>
    Public Overrides Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As WindowReturnClass
        Dim tr As Boolean
        Dim tpr As New WindowReturnClass
        tpr = MyBase.HandleMouseMove(x, y)

        Dim m As Integer = -1

        For i As Integer = 0 To MouseCounter
            ' Regions with MouseData 0 or below are plain tooltips and are skipped. The bounds
            ' tests are strict, so a point exactly on a region's edge, for example x equal to
            ' MouseRect.X, counts as outside it.
            If MouseData(i) > 0 Then
                If x > MouseRect(i).X And x < MouseRect(i).X + MouseRect(i).Width Then
                    If y > MouseRect(i).Y And y < MouseRect(i).Y + MouseRect(i).Height Then
                        m = MouseData(i)
                        If MouseData(i) >= 7000 And MouseData(i) < 9000 Then
                            If cardhover = MouseData(i) Then
                                tr = True
                            Else
                                cardhover = MouseData(i)
                                dostuff()
                                tpr.SetFlag(True)
                                tr = True
                            End If
                        ElseIf MouseData(i) >= 5000 And MouseData(i) < 7000 Then
                            If cardhover = MouseData(i) Then
                                tr = True
                            Else
                                cardhover = MouseData(i)
                                dostuff()
                                tpr.SetFlag(True)
                                tr = True
                            End If
                        End If
                    End If
                End If
            End If
        Next
        ' When the pointer has left the window, a leftover highlight is cleared and the panel
        ' redrawn so no card stays raised.
        If MouseInThisWindow = False And cardhover > -1 Then
            cardhover = -1
            dostuff()
            tpr.SetFlag(True)
        End If

        ' With no view open (mode 0 or below) the panel lets other windows react to the mouse-over
        ' as well.
        If game.EditObj.rightSideBarMode < 1 Then
            tpr.allowOtherMouseOverWindow = True
        End If

        Return tpr

    End Function

    ''' <summary>
    ''' Refresh requests, including the one at the end of PopUpRefresh, go through the same full
    ''' rebuild as every other redraw.
    ''' </summary>
    Public Overrides Sub DoRefresh()
        dostuff()
    End Sub

    ''' <summary>
    ''' Polled regularly. It first consumes a one-shot result that a popup left in the form3_
    ''' fields, then clears a stale card highlight. form3_returnInstruction is reset before the
    ''' result is handled, so the same result is never processed twice. Only codes 35 and 36 are
    ''' acted on; any other code is consumed with no effect.
    ''' </summary>
    Public Overrides Function handleTimer() As WindowReturnClass
        Dim tempRet As New WindowReturnClass

        If form3_returnInstruction = True Then
            form3_returnInstruction = False
            ' Code 35, on success: the blow sound plays, popup 5 is requested through command
            ' (5,14) with PopUpRefresh as return delegate, the map selection moves to the order's
            ' map and the temporary coordinate list is emptied. On failure only the popup and
            ' delegate are set, so the previous selection and coordinate list remain.
            If form3_data1 = 35 Then
                Dim ord As OrderResult
                ord = form3_orderResult
                If ord.OK = True Then
                    SoundMod.PlayAWave(game.AppPath & "sound/blow.wav", game.EditObj, False, 0)
                    DrawMod.TGame.EditObj.PopupValue = 5
                    tempRet.AddCommand(5, 14)
                    game.EditObj.MyDelegate = AddressOf PopUpRefresh
                    game.EditObj.MapSelected = game.EditObj.OrderMap
                    game.EditObj.TempCoordList = New CoordList()
                Else
                    DrawMod.TGame.EditObj.PopupValue = 5
                    tempRet.AddCommand(5, 14)
                    game.EditObj.MyDelegate = AddressOf PopUpRefresh
                End If
                tempRet.SetFlag(True)
                Return tempRet
            End If
            ' Code 36: the building sound plays when sound is on, whether or not the order
            ' succeeded. Only a successful order clears the coordinate list, reruns the location
            ' production forecast and opens popup 5. The repaint flag is set either way.
            If form3_data1 = 36 Then
                Dim ord As OrderResult
                ord = form3_orderResult
                If game.EditObj.SoundOn Then
                    SoundMod.PlayAWave(game.AppPath & "sound/building.wav", game.EditObj, False, 0)
                End If
                If ord.OK = True Then
                    game.EditObj.TempCoordList = New CoordList()
                    game.ProcessingObj.LocationProductionPrognosis()
                    DrawMod.TGame.EditObj.PopupValue = 5
                    tempRet.AddCommand(5, 14)
                    game.EditObj.MyDelegate = AddressOf PopUpRefresh
                End If

                tempRet.SetFlag(True)
                Return tempRet
            End If
        End If

        ' Repeats the leave check from HandleMouseMove on every tick, so the highlight also clears
        ' without waiting for another mouse move.
        If cardhover > -1 And MouseInThisWindow = False Then
            cardhover = -1
            dostuff()
            tempRet.SetFlag(True)
        End If

        Return tempRet
    End Function

    ''' <summary>
    ''' Rebuilds the whole panel in a fixed order. It releases every sub-part and mouse region from
    ''' the previous draw, trims open sections to what fits the screen, repaints the background and
    ''' builds the hex combat-history list. It then draws the view selected by rightSideBarMode,
    ''' adding new sub-parts and regions as it goes. Handlers call it after every state change;
    ''' field ids and MouseData codes are only valid until the next call.
    ''' </summary>
    Public Sub dostuff()

        ' Each sub-part is released and its field zeroed before anything new is added. Without
        ' this the old buttons would stay on the window, a stale id could still match a click in
        ' HandleMouseClick, and the unit view could not use these fields as 0/1 enable flags
        ' further down.
        If attackButtonId > 0 Then
            RemoveSubPart(attackButtonId)
            attackButtonId = 0
        End If

        If artAttackButtonId > 0 Then
            RemoveSubPart(artAttackButtonId)
            artAttackButtonId = 0
        End If

        If attackButtonId2 > 0 Then
            RemoveSubPart(attackButtonId2)
            attackButtonId2 = 0
        End If

        If artAttackButtonId2 > 0 Then
            RemoveSubPart(artAttackButtonId2)
            artAttackButtonId2 = 0
        End If

        If TransportButtonId > 0 Then
            RemoveSubPart(TransportButtonId)
            TransportButtonId = 0
        End If

        If BattleGroupButtonId > 0 Then
            RemoveSubPart(BattleGroupButtonId)
            BattleGroupButtonId = 0
        End If

        If BlowBridgeButtonId > 0 Then
            RemoveSubPart(BlowBridgeButtonId)
            BlowBridgeButtonId = 0
        End If

        If infraButtonId > 0 Then
            RemoveSubPart(infraButtonId)
            infraButtonId = 0
        End If

        If HqUnitButtonId > 0 Then
            RemoveSubPart(HqUnitButtonId)
            HqUnitButtonId = 0
        End If

        If TransportButtonId2 > 0 Then
            RemoveSubPart(TransportButtonId2)
            TransportButtonId2 = 0
        End If

        If BattleGroupButtonId2 > 0 Then
            RemoveSubPart(BattleGroupButtonId2)
            BattleGroupButtonId2 = 0
        End If

        If BlowBridgeButtonId2 > 0 Then
            RemoveSubPart(BlowBridgeButtonId2)
            BlowBridgeButtonId2 = 0
        End If

        If infraButtonId2 > 0 Then
            RemoveSubPart(infraButtonId2)
            infraButtonId2 = 0
        End If

        If HqUnitButtonId2 > 0 Then
            RemoveSubPart(HqUnitButtonId2)
            HqUnitButtonId2 = 0
        End If

        If autoMoveButtonId > 0 Then
            RemoveSubPart(autoMoveButtonId)
            autoMoveButtonId = 0
        End If

        If expand1id > 0 Then
            RemoveSubPart(expand1id)
            expand1id = 0
        End If

        If expand2id > 0 Then
            RemoveSubPart(expand2id)
            expand2id = 0
        End If

        If expand3id > 0 Then
            RemoveSubPart(expand3id)
            expand3id = 0
        End If

        If expand4id > 0 Then
            RemoveSubPart(expand4id)
            expand4id = 0
        End If

        If expand5id > 0 Then
            RemoveSubPart(expand5id)
            expand5id = 0
        End If

        If expand6id > 0 Then
            RemoveSubPart(expand6id)
            expand6id = 0
        End If

        If expand7id > 0 Then
            RemoveSubPart(expand7id)
            expand7id = 0
        End If


        If expand1id2 > 0 Then
            RemoveSubPart(expand1id2)
            expand1id2 = 0
        End If

        If expand2id2 > 0 Then
            RemoveSubPart(expand2id2)
            expand2id2 = 0
        End If

        If expand3id2 > 0 Then
            RemoveSubPart(expand3id2)
            expand3id2 = 0
        End If

        If expand4id2 > 0 Then
            RemoveSubPart(expand4id2)
            expand4id2 = 0
        End If

        If expand5id2 > 0 Then
            RemoveSubPart(expand5id2)
            expand5id2 = 0
        End If

        If expand6id2 > 0 Then
            RemoveSubPart(expand6id2)
            expand6id2 = 0
        End If

        If expand7id2 > 0 Then
            RemoveSubPart(expand7id2)
            expand7id2 = 0
        End If

        If expand8id > 0 Then
            RemoveSubPart(expand8id)
            expand8id = 0
        End If

        If expand8id2 > 0 Then
            RemoveSubPart(expand8id2)
            expand8id2 = 0
        End If

        ' All ten slots of each standing-order array are released, although only slots 1 to 6 are
        ' ever filled; slots holding 0 are skipped.
        For i As Integer = 0 To 9
            If SOmode(i) > 0 Then
                RemoveSubPart(SOmode(i))
                SOmode(i) = 0
            End If
            If SOretr(i) > 0 Then
                RemoveSubPart(SOretr(i))
                SOretr(i) = 0
            End If
            If SOsup(i) > 0 Then
                RemoveSubPart(SOsup(i))
                SOsup(i) = 0
            End If
            If SOrepl(i) > 0 Then
                RemoveSubPart(SOrepl(i))
                SOrepl(i) = 0
            End If
            If SOintercept(i) > 0 Then
                RemoveSubPart(SOintercept(i))
                SOintercept(i) = 0
            End If
        Next

        ' Drops every AddMouse region, so the tooltips and click codes (50, 5000 plus index) read
        ' by the mouse handlers always belong to the current draw.
        ClearMouse()

        Dim c As Integer
        Dim p As Integer = 1

        ' Number of collapsible sections that fit beside the fixed parts: one, plus one per full
        ' 148 pixels of screen height above 768. A 1080-high screen gives 312 / 148 = 2.1, floored
        ' to 2, so three sections. A 768-high screen gives one. A 720-high screen gives -48 / 148,
        ' floored to -1, so zero.
        Dim newheight As Integer = game.ScreenHeight - 768
        Dim maxlines As Integer = 1 + Math.Floor(newheight / 148)
        Dim tcount As Integer

        ' Unit view: counts how many of its four sections (4 to 7) are open, for comparison with
        ' the limit.
        If game.EditObj.rightSideBarMode = 2 Then
            tcount = 0
            If game.EditObj.Dc4_RightWindow_Expand4 = True Then
                tcount += 1
            End If
            If game.EditObj.Dc4_RightWindow_Expand5 = True Then
                tcount += 1
            End If
            If game.EditObj.Dc4_RightWindow_Expand6 = True Then
                tcount += 1
            End If
            If game.EditObj.Dc4_RightWindow_Expand7 = True Then
                tcount += 1
            End If

            ' Two passes, each closing at most one open section other than lastOpened, checked in
            ' the order 4, 5, 6, 7. Example with a limit of 1, sections 4, 5 and 7 open and 7 just
            ' opened: the first pass closes 4 and the second closes 5, leaving only 7. At most two
            ' sections close per redraw, and the section in lastOpened is never closed.
            For i As Integer = 1 To 2
                If tcount > maxlines Then
                    If game.EditObj.Dc4_RightWindow_Expand4 = True And Not (lastOpened = 4) Then
                        game.EditObj.Dc4_RightWindow_Expand4 = False
                        tcount -= 1
                    ElseIf game.EditObj.Dc4_RightWindow_Expand5 = True And Not (lastOpened = 5) Then
                        game.EditObj.Dc4_RightWindow_Expand5 = False
                        tcount -= 1
                    ElseIf game.EditObj.Dc4_RightWindow_Expand6 = True And Not (lastOpened = 6) Then
                        game.EditObj.Dc4_RightWindow_Expand6 = False
                        tcount -= 1
                    ElseIf game.EditObj.Dc4_RightWindow_Expand7 = True And Not (lastOpened = 7) Then
                        game.EditObj.Dc4_RightWindow_Expand7 = False
                        tcount -= 1
                    End If
                End If
            Next
        End If

        ' Hex view: the same trim over sections 1 to 3, but checked in the reverse order 3, 2, 1,
        ' so the lower sections close first.
        If game.EditObj.rightSideBarMode = 3 Then
            tcount = 0
            If game.EditObj.Dc4_RightWindow_Expand1 = True Then
                tcount += 1
            End If
            If game.EditObj.Dc4_RightWindow_Expand2 = True Then
                tcount += 1
            End If
            If game.EditObj.Dc4_RightWindow_Expand3 = True Then
                tcount += 1
            End If

            For i As Integer = 1 To 2
                If tcount > maxlines Then
                    If game.EditObj.Dc4_RightWindow_Expand3 = True And Not (lastOpened = 3) Then
                        game.EditObj.Dc4_RightWindow_Expand3 = False
                        tcount -= 1
                    ElseIf game.EditObj.Dc4_RightWindow_Expand2 = True And Not (lastOpened = 2) Then
                        game.EditObj.Dc4_RightWindow_Expand2 = False
                        tcount -= 1
                    ElseIf game.EditObj.Dc4_RightWindow_Expand1 = True And Not (lastOpened = 1) Then
                        game.EditObj.Dc4_RightWindow_Expand1 = False
                        tcount -= 1
                    End If
                End If
            Next
        End If

        ' Starts the panel bitmap anew at the stored size; everything below draws onto OwnBitmap
        ' through g.
        NewBackGroundAndClearAll(w, h)

        ' This Graphics object serves the whole redraw and is disposed at the very end of dostuff.
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)

        Dim tt As Boolean = False
        ' Any open view (mode 1 to 3) gets a full-size backing block under its content; in mode 0
        ' nothing is laid down here.
        If game.EditObj.rightSideBarMode > 0 Then
            tt = True

        End If

        If tt = True Then
            DrawMod.DrawBlock(g, 0, 0, w, h, 0, 0, 0, 200)
        End If

        Dim r, rt1, rt2, rt3, rt4 As String
        Dim rt5, rt6, rt7, rt8, rt9, rt10 As String
        ' The rule value names a string list by id. GetStringListByID turns it into an index into
        ' StringListObj, and a negative result leaves the combat history empty. The list is read
        ' here in every mode, though only the hex view draws it.
        Dim key As Integer = Val(game.Data.RuleVar(485))

        key = game.HandyFunctionsObj.GetStringListByID(key)


        Dim sh As Integer
        Dim allowedOrd As Integer
        Dim ord As SimpleList = New SimpleList()
        Dim rows As SimpleStringList = New SimpleStringList()

        If key >= 0 Then
            ' Each row describes one recorded event. Columns 1 and 2 are matched against the
            ' selected hex and column 0 against the current Turn. Column 3 chooses the icon, and
            ' columns 4, 5, 7, 8 and 9 supply regimes, round, regime and label text. Only rows for
            ' the selected hex and the current Turn are kept.
            For i As Integer = 0 To game.Data.StringListObj(key).Length
                Dim sv, st, og, oc, oe, rr, rs As Integer
                sh = Val(game.Data.StringListObj(key).Data(i, 1))
                If sh = game.SelectX Then
                    sv = Val(game.Data.StringListObj(key).Data(i, 2))
                    If sv = game.SelectY Then
                        st = Val(game.Data.StringListObj(key).Data(i, 0))
                        If st = game.Data.Turn Then
                            og = Val(game.Data.StringListObj(key).Data(i, 3))
                            oc = Val(game.Data.StringListObj(key).Data(i, 4))
                            oe = Val(game.Data.StringListObj(key).Data(i, 5))
                            rr = Val(game.Data.StringListObj(key).Data(i, 7))
                            rs = Val(game.Data.StringListObj(key).Data(i, 8))
                            rt4 = game.Data.StringListObj(key).Data(i, 9)

                            rt2 = game.Data.RegimeObj(oc).Name
                            rt3 = game.Data.RegimeObj(oe).Name

                            Dim errorcourseofaction As Boolean = False
                            ' An event counts as current when its round equals the current Round
                            ' and column 8 equals the current Turn; a current event whose column 4
                            ' is also the current Turn is hidden by the skip below.
                            If rr = game.Data.Round And rs = game.Data.Turn Then
                                errorcourseofaction = True
                            End If

                            Dim tts As String = ""

                            If oc = game.Data.Turn Then
                                tts = "OUR"
                            Else
                                tts = "ENEMY"
                            End If

                            Dim skipEvent As Boolean = False

                            ' A column 3 value of 1 gives icon frame 4 and a value of 2 gives
                            ' frame 5 in the fire-list strip. The label gets ' (r)' when columns 4
                            ' and 8 hold the same regime and ' (incp)' otherwise.
                            If og = 1 Then
                                If oc = rs Then
                                    rt1 = rt4 & " (r)"
                                Else
                                    rt1 = rt4 & " (incp)"
                                End If
                                allowedOrd = 4
                            ElseIf og = 2 Then
                                If oc = rs Then
                                    rt1 = rt4 & " (r)"
                                Else
                                    rt1 = rt4 & " (incp)"
                                End If
                                allowedOrd = 5
                            End If

                            If errorcourseofaction = True And tts = "OUR" Then
                                skipEvent = True
                            End If

                            If skipEvent = False Then
                                ' ord and rows are appended together, so index i in both refers to
                                ' the same event. ord carries the icon frame as Id and the
                                ' colouring regime as Data1, and rows carries the label.
                                ord.Add(allowedOrd, 1, oc, 0, 0, 0, 0, False, False)
                                rows.Add(rt1, 1, 0, 0, 0, 0, 0, False, False)
                            End If

                        End If
                    End If

                End If
            Next
        End If

        ' Officer view: shows the commanding officer of the selected unit or of its HQ,
        ' staff-derived bonuses, a strip of attribute icons and the officer's hand of cards in two
        ' columns.
        If game.EditObj.rightSideBarMode = 1 Then

            Dim staffx As Integer = 10
            Dim staffy As Integer = 10

            Dim maximgw As Integer = 300
            Dim maximgh As Integer = 171
            Dim imgy As Integer = staffy

            Dim unit As Integer
            Dim unitHistorical As Integer = -1
            Dim myPr As Rectangle
            Dim myRec As Coordinate
            ' myRec.x is a visibility level compared against thresholds below: 0 with no unit; 3
            ' for own units, in round 0 or with fog of war off; otherwise whatever
            ' GetReconMinusHide returns for the current regime.
            unit = game.EditObj.UnitSelected
            If game.EditObj.UnitSelected = -1 Then
                myRec.x = 0
            ElseIf game.Data.UnitObj(unit).Regime = game.Data.Turn Or (game.Data.Round = 0 Or game.Data.FOWOn = False) Then
                myRec.x = 3
            Else
                myRec = game.HandyFunctionsObj.GetReconMinusHide(unit, game.Data.Turn)
            End If

            ' A non-HQ unit with an HQ is replaced by that HQ, so the officer shown is the one in
            ' command. unitHistorical stays -1 when there is no unit, which leads to the
            ' no-officer text.
            If unit > -1 Then
                If game.Data.UnitObj(unit).IsHQ = False Then
                    If game.Data.UnitObj(unit).HQ > -1 Then
                        unit = game.Data.UnitObj(unit).HQ
                    End If
                End If
                unitHistorical = game.Data.UnitObj(unit).Historical
            End If

            ' The staff area grows with screen height: 425 pixels at 768 and 737 at 1080. imgw2 is
            ' its bottom edge and later bounds the space left for cards.
            Dim sminimgh As Integer = 425 + (game.ScreenHeight - 768)
            Dim imgw2 As Integer = staffy + sminimgh

            DrawMod.DrawBlock(g, staffx, staffy, maximgw, sminimgh + 10, 0, 0, 0, 255)

            Dim stafftext As String
            ' Placeholder when the unit is seen below level 2 or has no historical record; the
            ' officer block below is skipped in the same cases.
            If myRec.x < 2 Or unitHistorical = -1 Then
                stafftext = "No officer available"
                staffy += 40
                Dim tsize As SizeF
                tsize = g.MeasureString(stafftext, game.BradatroFont8c)
                DrawMod.DrawTextColouredBradatro(g, stafftext, game.BradatroFont8c, staffx + 35, staffy, Color.LightGray)
                staffy += 40
            End If

            If myRec.x > 1 And unitHistorical > -1 Then
                If game.Data.HistoricalUnitObj(unitHistorical).CommanderSpriteID < 0 Then
                    stafftext = "No officer available"
                    staffy += 40
                    Dim tsize As SizeF
                    tsize = g.MeasureString(stafftext, game.BradatroFont8c)
                    DrawMod.DrawTextColouredBradatro(g, stafftext, game.BradatroFont8c, staffx + 35, staffy, Color.LightGray)
                    staffy += 40
                Else

                    ' The text column starts 135 pixels right of the portrait area. staffx is
                    ' pulled back 5 for this block, and the original value is kept in prex for the
                    ' portrait.
                    staffy = 22
                    Dim prex As Integer = staffx
                    staffx -= 5


                    rt1 = game.Data.HistoricalUnitObj(unitHistorical).CommanderName
                    rt2 = game.Data.UnitObj(unit).Name

                    Dim tsize As SizeF
                    ' Measuring with a 155-pixel wrap width gives the height of a possibly
                    ' multi-line name, so the next line starts right below it.
                    tsize = g.MeasureString(rt1, game.BradatroFont6, 155)


                    DrawMod.DrawTextColouredConsoleMultiline(g, rt1, game.BradatroFont6, staffx + 135, staffy, Color.White, 155, 50)
                    staffy += tsize.Height + 3
                    DrawMod.DrawTextColouredConsoleMultiline(g, "Commander of", game.BradatroFont8, staffx + 135, staffy, Color.LightGray, 155, 50)
                    staffy += 15
                    tsize = g.MeasureString(rt2, game.BradatroFont8, 156)
                    DrawMod.DrawTextColouredConsoleMultiline(g, rt2, game.BradatroFont8, staffx + 135, staffy, Color.WhiteSmoke, 155, 50)
                    staffy += tsize.Height

                    ' staffp is the HQ's staff points and staffn what its command needs. staffn is
                    ' raised to 1 when it is 0, so every staffp / staffn below is defined.
                    ' Wherever Math.Min(1, ...) wraps the ratio, a value above 1 counts as 1.
                    Dim staffp As Integer = game.HandyFunctionsObj.GetStaffPoints(unit)
                    Dim staffn As Integer = game.HandyFunctionsObj.GetStaffNeeded(unit)
                    If staffn = 0 Then
                        staffn = 1
                    End If
                    Dim fbar As Integer
                    fbar = CInt(40 * (staffp / staffn))
                    If fbar > 80 Then
                        fbar = 80
                    End If

                    Dim tstaff As Integer = game.Data.HistoricalUnitObj(unitHistorical).StaffSize
                    fbar = CInt(40 * (tstaff / staffn))
                    If fbar > 80 Then
                        fbar = 80
                    End If

                    ' bc is the officer's skill bonus in percent. It applies only when the
                    ' historical type is below 6 or rule 927 is 0, and it is scaled down when the
                    ' staff needed exceeds the officer's staff size. Example: CombatMod 20,
                    ' StaffSize 50 and staffn 100 give 20 * min(1, 0.5) = 10. With StaffSize 0 or
                    ' no historical record it stays 0.
                    Dim bc As Integer = 0
                    Dim sp As Integer = 0
                    Dim ts As Integer = 0
                    If game.Data.UnitObj(unit).Historical > -1 Then
                        If game.Data.HistoricalUnitObj(unitHistorical).StaffSize > 0 Then
                            If game.Data.HistoricalUnitObj(unitHistorical).Type < 6 Or game.Data.RuleVar(927) = 0 Then

                                If staffn > game.Data.HistoricalUnitObj(unitHistorical).StaffSize Then
                                    bc = Math.Min(game.Data.HistoricalUnitObj(unitHistorical).CombatMod, game.Data.HistoricalUnitObj(unitHistorical).CombatMod * Math.Min(1, (game.Data.HistoricalUnitObj(unitHistorical).StaffSize / staffn)))
                                Else
                                    bc = game.Data.HistoricalUnitObj(unitHistorical).CombatMod
                                End If
                            Else
                                bc = 0
                            End If
                        End If
                    End If
                    ' Weighted staff quality. ts sums the staff points of all subformations. si
                    ' sums the same points times XP / 100, times the type's staff combat modifier,
                    ' times the capped staffing ratio. Example: one subformation of 10 with 2
                    ' staff points, XP 50, modifier 1 and ratio 0.5 gives ts 20 and si 5, so pc =
                    ' 100 * 5 / 20 = 25.
                    Dim si As Integer
                    If game.Data.UnitObj(unit).SFCount > -1 Then

                        For i As Integer = 0 To game.Data.UnitObj(unit).SFCount

                            ts += game.Data.SFObj(game.Data.UnitObj(unit).SFList(i)).Qty * game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unit).SFList(i)).Type).StaffPts
                            si += (game.Data.SFObj(game.Data.UnitObj(unit).SFList(i)).Qty * game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unit).SFList(i)).Type).StaffPts) * (game.Data.SFObj(game.Data.UnitObj(unit).SFList(i)).Xp / 100) * game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unit).SFList(i)).Type).StaffCombatMod * Math.Min(1, (staffp / staffn))
                        Next
                    End If
                    ' With no staff points at all pc is 0, which also avoids dividing by zero.
                    Dim pc As Integer
                    If ts > 0 Then
                        pc = CInt(100 * (si / ts))
                    Else
                        pc = 0
                    End If
                    ' rpc applies the officer skill bonus to the staff part: pc 25 and bc 10 give
                    ' 25 * 1.10 = 27.5, which CInt rounds to the even value 28.
                    Dim rpc As Integer = CInt((pc) * ((100 + bc) / 100))

                    ' Both figures then receive the same base bonus, 100 times rule 140 times the
                    ' capped staffing ratio; a rule value of 0.1 and a ratio of 0.5 add 5. pc
                    ' holds the unmodified staff part plus base, and rpc the modified part plus
                    ' base.
                    pc += CInt(100 * game.Data.RuleVar(140) * Math.Min(1, (staffp / staffn)))

                    Dim bbar As Integer = game.HandyFunctionsObj.GetStaffCombatMod(unit)
                    rpc += CInt(100 * game.Data.RuleVar(140) * Math.Min(1, (staffp / staffn)))

                    ' The three staff figures and their tooltips are shown only for the current
                    ' regime's own units or with fog of war off.
                    If game.Data.UnitObj(unit).Regime = game.Data.Turn Or game.Data.FOWOn = False Then
                        'Staff combat mod
                        staffy += 4
                        rt1 = "Combat"
                        rt2 = "bonus"
                        rt3 = rpc.ToString & "%"
                        DrawMod.DrawTextColouredBradatro(g, rt1, game.BradatroFont8c, staffx + 135, staffy, Color.LightGray)
                        DrawMod.DrawTextColouredBradatro(g, rt2, game.BradatroFont8c, staffx + 135, staffy + 15, Color.LightGray)
                        DrawMod.DrawTextColouredBradatroCenter(g, rt3, game.BradatroFont8b, staffx + 135 + 20, staffy + 30, Color.WhiteSmoke)

                        ' minus removes the base from pc again to recover the plain XP-based staff
                        ' part, and plus2 applies the officer skill factor to it. Both only feed
                        ' the tooltip text, which explains how rpc was built.
                        Dim minus As Integer = pc - CInt(100 * game.Data.RuleVar(140) * Math.Min(1, (staffp / staffn)))
                        Dim plus As Integer = CInt(100 * (staffp / staffn)) - (pc - CInt(100 * game.Data.RuleVar(140) * Math.Min(1, (staffp / staffn))))
                        Dim plus2 As Integer = CInt(((100 + bc) / 100) * (pc - CInt(100 * game.Data.RuleVar(140) * Math.Min(1, (staffp / staffn)))))

                        ' The same type/rule test as for bc picks the tooltip, so the skill line
                        ' appears only where the skill bonus was applied.
                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(unit).Historical).Type < 6 Or game.Data.RuleVar(927) = 0 Then
                            AddMouse(New Rectangle(staffx + 133, staffy, 45, 45), "", "Total combat bonus for units" & vbNewLine & "under direct command of this officer." & vbNewLine & "Base bonus for full staff complement: " & LTrim(Str(CInt(100 * game.Data.RuleVar(140) * Math.Min(1, (staffp / staffn))))) & "%." & vbNewLine & "Staff bonus (based on staff XP) is: " & LTrim(Str(minus)) & "%. " & vbNewLine & "Staff bonus is increased with " & LTrim(Str(bc)) & "% for officer skill." & vbNewLine & "Resulting in a modified staff bonus of " & LTrim(Str(plus2)) & "%." & vbNewLine & "Base bonus and modified staff bonus are added up. " & vbNewLine & "And results in " & LTrim(Str(rpc)) & "% total bonus.")
                        Else
                            AddMouse(New Rectangle(staffx + 133, staffy, 45, 45), "", "Total combat bonus for units" & vbNewLine & "under direct command of this HQ." & vbNewLine & "Keep in mind that officers in HQs above the lowest level do not give any combat bonus." & vbNewLine & "Base bonus for full staff complement: " & LTrim(Str(CInt(100 * game.Data.RuleVar(140) * Math.Min(1, (staffp / staffn))))) & "%." & vbNewLine & "Staff bonus (based on staff XP) is: " & LTrim(Str(minus)) & "%. " & vbNewLine & "Base bonus and staff bonus are added up. " & vbNewLine & "And results in " & LTrim(Str(rpc)) & "% total bonus.")
                        End If
                        staffx += 55

                        rt1 = "Off:Stf"
                        rt2 = "ratio"
                        ' Officer staff size over HQ staff points, to two decimals. Both values
                        ' are converted to Double first, so a staffp of 0 yields an infinite or
                        ' NaN text instead of an exception.
                        rt3 = LTrim(Str(Math.Round(CDbl(game.Data.HistoricalUnitObj(unitHistorical).StaffSize) / CDbl(staffp), 2)))
                        DrawMod.DrawTextColouredBradatro(g, rt1, game.BradatroFont8c, staffx + 135, staffy, Color.LightGray)
                        DrawMod.DrawTextColouredBradatro(g, rt2, game.BradatroFont8c, staffx + 135, staffy + 15, Color.LightGray)
                        DrawMod.DrawTextColouredBradatroCenter(g, rt3, game.BradatroFont8b, staffx + 135 + 20, staffy + 30, Color.WhiteSmoke)
                        AddMouse(New Rectangle(staffx + 133, staffy, 45, 45), "", "Officer staff points: " & game.Data.HistoricalUnitObj(unitHistorical).StaffSize.ToString & vbNewLine & "Staff points at HQ: " & staffp.ToString)
                        staffx += 52

                        rt1 = "Stf:Trp"
                        rt2 = "ratio"
                        ' Staff points over points needed, to two decimals; staffn was already
                        ' forced to at least 1.
                        rt3 = LTrim(Str(Math.Round(CDbl(staffp) / CDbl(staffn), 2)))
                        DrawMod.DrawTextColouredBradatro(g, rt1, game.BradatroFont8c, staffx + 135, staffy, Color.LightGray)
                        DrawMod.DrawTextColouredBradatro(g, rt2, game.BradatroFont8c, staffx + 135, staffy + 15, Color.LightGray)
                        DrawMod.DrawTextColouredBradatroCenter(g, rt3, game.BradatroFont8b, staffx + 135 + 20, staffy + 30, Color.WhiteSmoke)
                        AddMouse(New Rectangle(staffx + 133, staffy, 45, 45), "", "Staff points: " & staffp.ToString & vbNewLine & "Power points under command: " & staffn.ToString)


                    End If
                    Dim unitcount As Integer = 0
                    Dim imgx As Integer = prex
                    Dim imgy2 As Integer = staffy + 45
                    ' oright is a constant: (staffy + 45) - (staffy + 28) - 172 + 44 = -111.
                    ' CInt(-111 / 2) rounds -55.5 to the even value -56, so the portrait is drawn
                    ' 40 pixels above staffy whatever staffy is.
                    Dim oright As Integer = imgy2 - (staffy + 28) - 172 + 44
                    DrawMod.DrawOfficer(g, unitHistorical, imgx + 12, staffy + 16 + CInt(oright / 2), 117, 128)
                    ' MouseData 50 marks the portrait; HandleMouseClick opens the officer popup
                    ' for that code.
                    AddMouse(New Rectangle(imgx + 12, staffy + 16 + CInt(oright / 2), 117, 128), game.Data.HistoricalUnitObj(unitHistorical).CommanderName, "Click for more information", 50)

                    staffy += 23
                    staffx = 30
                    ' Draws the officer's attribute icons left to right from x 30, 35 pixels
                    ' apart, while x is below 270, so seven icons fit (x 30 to 240). Entries are
                    ' skipped without using a slot if their type flag string at 1400 plus type is
                    ' '1' or their small picture name contains 'trans.'. Entries with neither a
                    ' NATO symbol nor a small picture also take no slot.
                    Do While staffx < 270 And game.Data.HistoricalUnitObj(unitHistorical).HisVarCount >= unitcount
                        If game.Data.HistoricalUnitObj(unitHistorical).HisVarCount >= unitcount Then
                            Dim dothevar As Boolean = True
                            If game.Data.HistoricalUnitObj(unitHistorical).HisVarType(unitcount) <= 99 Then
                                If game.Data.TempString(1400 + game.Data.HistoricalUnitObj(unitHistorical).HisVarType(unitcount)) = "1" Then
                                    dothevar = False
                                End If
                            End If

                            If game.Data.HistoricalUnitObj(unitHistorical).HisVarSmall(unitcount) > -1 Then
                                If InStr(game.Data.SmallPicName(game.Data.HistoricalUnitObj(unitHistorical).HisVarSmall(unitcount)), "trans.") > 0 Then
                                    dothevar = False
                                End If
                            End If


                            If dothevar = True Then
                                If game.Data.HistoricalUnitObj(unitHistorical).HisVarNato(unitcount) > 0 Or game.Data.HistoricalUnitObj(unitHistorical).HisVarSmall(unitcount) > -1 Then

                                    r = LTrim(Str(game.Data.HistoricalUnitObj(unitHistorical).HisVarValue(unitcount)))

                                    tsize = g.MeasureString(r, game.BradatroFont8b)

                                    ' The value text is centred on the slot's x, and the icon is
                                    ' drawn at the same left edge above it.
                                    Dim prestaffx As Integer = CInt(staffx - (tsize.Width / 2))

                                    DrawMod.DrawTextColouredBradatro(g, r, game.BradatroFont8b, prestaffx, staffy + 19, Color.White)

                                    ' A small picture takes precedence over the NATO symbol; the
                                    ' NATO index is used only if it is below the upper bound of
                                    ' game.NATO.
                                    If game.Data.HistoricalUnitObj(unitHistorical).HisVarSmall(unitcount) > -1 Then
                                        DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.Data.SmallPicNr(game.Data.HistoricalUnitObj(unitHistorical).HisVarSmall(unitcount))), prestaffx, staffy)
                                    ElseIf game.Data.HistoricalUnitObj(unitHistorical).HisVarNato(unitcount) < game.NATO.GetUpperBound(0) Then
                                        DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.NATO(game.Data.HistoricalUnitObj(unitHistorical).HisVarNato(unitcount))), prestaffx, staffy)
                                    End If

                                    ' Icon tooltips come from the string at 1200 plus the entry
                                    ' type and are added only for the current regime's own units.
                                    If game.Data.Turn = game.Data.UnitObj(unit).Regime Then
                                        AddMouse(New Rectangle(prestaffx, staffy, 35, 50), "", game.Data.TempString(1200 + game.Data.HistoricalUnitObj(unitHistorical).HisVarType(unitcount)))
                                    End If


                                    staffx += 35
                                End If
                            End If

                        End If
                        unitcount += 1

                    Loop

                    staffx = 30
                    staffy = staffy + 15

                    staffy += 28

                    ' hcf set to 1 allows the hand cards to be shown: with fog of war off, for own
                    ' or allied units, with no unit, or in round 0. Otherwise the card area stays
                    ' empty.
                    Dim hcf As Integer = 0
                    Dim lastintime As Integer = 290
                    Dim handy As Integer = imgw2 - staffy
                    Dim kl As Integer

                    If game.Data.FOWOn = False Then
                        hcf = 1
                    End If

                    If unit > -1 Then
                        If game.Data.Turn = game.Data.UnitObj(unit).Regime Then
                            hcf = 1
                        End If
                        If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.UnitObj(unit).Regime, False) = True Then
                            hcf = 1
                        End If
                    End If

                    If unit = -1 Then
                        hcf = 1
                    End If

                    If game.Data.Round = 0 Then
                        hcf = 1
                    End If

                    ' cardcounter is the number of cards in hand. bigshow ends up False on every
                    ' screen, so the compact two-column layout below is the one drawn.
                    Dim cardcounter As Integer = game.Data.HistoricalUnitObj(unitHistorical).HandCardCounter + 1
                    Dim bigshow As Boolean = False

                    If game.ScreenHeight >= 1080 Then
                        bigshow = True
                    End If
                    bigshow = False
                    Dim cardspace As Integer
                    If bigshow = True Then
                        cardspace = CInt((handy - 270) / Math.Max(1, cardcounter - 1))
                        If cardspace > 270 Then
                            cardspace = 270
                        End If
                    Else
                        ' Vertical step between card rows: the free height divided by the row
                        ' count plus one, capped at 150. Example: 400 pixels and 5 cards give
                        ' ceil(7 / 2) = 4, so 100 pixels. A single card gives ceil(1.5) = 2, so
                        ' 200, capped to 150.
                        cardspace = CInt(handy / Math.Max(1, Math.Ceiling((cardcounter + 2) / 2)))
                        If cardspace > 150 Then
                            cardspace = 150
                        End If
                    End If


                    If hcf = 1 Then
                        Dim cardid As Integer = -1

                        Dim found As Boolean = False
                        ' Turns cardhover into a card id for highlighting. A hand code past the
                        ' last card is clamped to the last card, so the highlight survives a
                        ' shrinking hand, and -1 yields no id. Codes from 7000 read the deck
                        ' instead. With an empty hand the clamp gives 4999, which is below 5000,
                        ' so nothing is highlighted.
                        If cardhover < 7000 Then
                            If (cardhover - 5000) > game.Data.HistoricalUnitObj(unitHistorical).HandCardCounter Then
                                cardhover = game.Data.HistoricalUnitObj(unitHistorical).HandCardCounter + 5000
                            End If
                            If cardhover >= 5000 Then
                                cardid = game.Data.HistoricalUnitObj(unitHistorical).HandCard(cardhover - 5000)
                            End If
                        Else
                            cardid = game.Data.HistoricalUnitObj(unitHistorical).DeckCard(cardhover - 7000)
                            found = True
                        End If


                        ' At most 16 cards (indexes 0 to 15) are drawn; an empty hand makes maxg
                        ' -1, and the loop does not run.
                        Dim maxg As Integer = Math.Min(15, game.Data.HistoricalUnitObj(unitHistorical).HandCardCounter)
                        Dim tkplod As Integer = 0
                        Dim imgx2 As Integer
                        Dim imgy3 As Integer


                        imgx2 = staffx + 12
                        imgy3 = staffy

                        ' Odd indexes go to the right column at staffx + 130 on the current row.
                        ' Even indexes after the first start a new row one cardspace lower at
                        ' staffx + 12. So card 0 sits at (42, y), card 1 at (160, y) and card 2 at
                        ' (42, y + cardspace).
                        For i As Integer = 0 To maxg
                            If bigshow = False Then
                                If (i + 2) Mod 2 > 0 Then
                                    imgx2 = staffx + 130
                                Else
                                    If i > 0 Then
                                        imgy3 += cardspace
                                        imgx2 = staffx + 12
                                    End If
                                End If
                                tkplod = 0
                                Dim tsel As Boolean = False

                                ' The highlight compares card ids, not positions, so two copies of
                                ' the hovered card are both drawn highlighted.
                                If cardid = game.Data.HistoricalUnitObj(unitHistorical).HandCard(i) Then
                                    tsel = True
                                End If

                                If tsel = True Then
                                    tkplod = 1
                                    DrawMod.Draw(g, game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.UnitObj(unit).Regime, game.Data.HistoricalUnitObj(unitHistorical).HandCard(i), -1, 2, False, 0), imgx2, imgy3, 0.2, 0.2, 0.2, 1)
                                ElseIf tsel = False Then
                                    tkplod = 1
                                    DrawMod.DrawSimple(g, game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.UnitObj(unit).Regime, game.Data.HistoricalUnitObj(unitHistorical).HandCard(i), -1, 2, False, 0), imgx2, imgy3)
                                End If
                                ' Each card's region carries 5000 plus its hand index.
                                ' HandleMouseMove turns that code into cardhover, and
                                ' HandleMouseClick turns it into a card choice.
                                AddMouse(New Rectangle(imgx2, imgy3, 105, 147), "HAND CARD", game.Data.ActionCardObj(game.Data.HistoricalUnitObj(unitHistorical).HandCard(i)).Text & vbNewLine & vbNewLine & game.Data.ActionCardObj(game.Data.HistoricalUnitObj(unitHistorical).HandCard(i)).MouseOver & vbNewLine & vbNewLine & "Click for popup and choice to play it.", 5000 + i)
                            Else
                                ' Single-column layout with large cards: each card sits at staffx
                                ' + 50 with a 190 by 266 region, stepping down by cardspace.
                                imgx2 = staffx + 50
                                tkplod = 0
                                Dim tsel As Boolean = False

                                If cardid = game.Data.HistoricalUnitObj(unitHistorical).HandCard(i) Then
                                    tsel = True
                                End If

                                If tsel = True Then
                                    tkplod = 1
                                    DrawMod.Draw(g, game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.UnitObj(unit).Regime, game.Data.HistoricalUnitObj(unitHistorical).HandCard(i), -1, 1, False, 0), imgx2, imgy3, 0.2, 0.2, 0.2, 1)
                                ElseIf tsel = False Then
                                    tkplod = 1
                                    DrawMod.DrawSimple(g, game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.UnitObj(unit).Regime, game.Data.HistoricalUnitObj(unitHistorical).HandCard(i), -1, 1, False, 0), imgx2, imgy3)
                                End If
                                AddMouse(New Rectangle(imgx2, imgy3, 190, 266), "HAND CARD", game.Data.ActionCardObj(game.Data.HistoricalUnitObj(unitHistorical).HandCard(i)).Text & vbNewLine & vbNewLine & game.Data.ActionCardObj(game.Data.HistoricalUnitObj(unitHistorical).HandCard(i)).MouseOver & vbNewLine & vbNewLine & "Click for popup and choice to play it.", 5000 + i)
                                imgy3 += cardspace
                            End If

                        Next
                    End If


                End If
            End If

            staffy = imgy + 155
            staffy += 3

        End If

        ' Unit view: landscape picture with the unit's sprite, the unit name, two rows of order
        ' buttons, and four collapsible sections: detail stats, weight and carry, replacements and
        ' standing orders.
        If game.EditObj.rightSideBarMode = 2 Then
            Dim staffx As Integer = 10
            Dim staffy As Integer = 10

            Dim maximgw As Integer = 300
            Dim maximgh As Integer = 171
            Dim maxspaceleft As Integer = 200
            Dim ysquash As Integer = 40

            Dim imgy As Integer
            Dim terrain As Integer
            Dim rec As Integer
            Dim hexrec As Integer

            Dim unit As Integer
            Dim closext As Integer = 82
            Dim closexfh As Integer = -57
            Dim myhexinfo As Integer
            Dim myhexinfo2 As Integer


            ' The landscape of the selected hex on map 0 selects every picture layer.
            terrain = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).LandscapeType

            Dim closeyso As Boolean = True
            ' Screens 800 pixels high or less get no picture, only a header bar, which leaves more
            ' room for the sections.
            If game.ScreenHeight <= 800 Then
                closeyso = False
            End If

            unit = game.EditObj.UnitSelected
            Dim myPr As Rectangle
            Dim myRec As Coordinate
            If game.EditObj.UnitSelected = -1 Then
                myRec.x = 0
            ElseIf game.Data.UnitObj(unit).Regime = game.Data.Turn Or (game.Data.Round = 0 Or game.Data.FOWOn = False) Then
                myRec.x = 3
            Else
                myRec = game.HandyFunctionsObj.GetReconMinusHide(unit, game.Data.Turn)
            End If



            If closeyso = True Then
                ' Clips to the visible picture height, 171 - 57 - 17 = 97 pixels, because the
                ' layers are drawn 57 pixels above the frame top.
                g.SetClip(New Rectangle(staffx, staffy, maximgw, maximgh + closexfh - 17))

                'Sky
                If game.Data.RuleVar(845) > 0.0 Then
                    ' Each layer takes a 420 by 200 cell from its event picture sheet, at column
                    ' lx and row ly with 240-pixel rows and a 40-pixel top offset, and scales it
                    ' into the 300 by 171 picture. Layers are drawn sky, background, weather
                    ' background, unit, foreground, weather foreground, so later layers cover
                    ' earlier ones. A picture index of -1 skips a layer.
                    Dim le As Integer = game.Data.LandscapeTypeObj(terrain).NewGfxSkyEventPic
                    Dim lx As Integer = game.Data.LandscapeTypeObj(terrain).NewGfxSkyX
                    Dim ly As Integer = game.Data.LandscapeTypeObj(terrain).NewGfxSkyY

                    If le > -1 Then
                        DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(game.Data.EventPicNr(le)), New Rectangle(lx * (420), (ly * 240) + (ysquash), CInt(420), CInt(200)), New Rectangle(staffx, staffy + closexfh, maximgw, maximgh))
                    End If


                    'Background
                    le = game.Data.LandscapeTypeObj(terrain).NewGfxBackgroundEventPic
                    lx = game.Data.LandscapeTypeObj(terrain).NewGfxBackgroundX
                    ly = game.Data.LandscapeTypeObj(terrain).NewGfxBackgroundY

                    If le > -1 Then
                        DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(game.Data.EventPicNr(le)), New Rectangle(lx * (420), (ly * 240) + (ysquash), CInt(420), CInt(200)), New Rectangle(staffx, staffy + closexfh, maximgw, maximgh))

                    End If

                    'Weather background
                    le = game.Data.LandscapeTypeObj(terrain).NewGfxWeatherBackgroundEventPic
                    lx = game.Data.LandscapeTypeObj(terrain).NewGfxWeatherBackgroundX
                    ly = game.Data.LandscapeTypeObj(terrain).NewGfxWeatherBackgroundY

                    If le > -1 Then
                        DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(game.Data.EventPicNr(le)), New Rectangle(lx * (420), (ly * 240) + (ysquash), CInt(420), CInt(200)), New Rectangle(staffx, staffy + closexfh, maximgw, maximgh))

                    End If

                    If unit > -1 Then

                        ' GetMoveTypeLogo returns in y the subformation whose sideways sprite
                        ' stands for the unit, or -1 for none; that subformation's type and people
                        ' select the sprite and its art variant.
                        Dim tempr As Coordinate = game.HandyFunctionsObj.GetMoveTypeLogo(unit, myRec, True)
                        If tempr.y > -1 Then
                            Dim sty As Integer = game.Data.SFObj(tempr.y).Type
                            Dim sid As Integer = game.Data.SFTypeObj(sty).SidewaysSpriteID
                            Dim spxpeop As Integer = game.Data.SFObj(tempr.y).People

                            ' Regimes flagged Mirror see the sprite flipped. Scale(-1, 1) followed
                            ' by Translate(-320, 0) in GDI+'s default prepend order maps x to 320
                            ' - x, a mirror about x 160, the picture's centre; x 10 lands on 310.
                            ' The transform must be reset afterwards, or every later drawing would
                            ' be flipped too.
                            If game.Data.RegimeObj(game.Data.UnitObj(unit).Regime).Mirror Then
                                Dim newnew As New Drawing2D.Matrix
                                newnew.Scale(-1, 1)
                                newnew.Translate(-(2 * staffx + maximgw), 0)
                                g.Transform = newnew

                                DrawMod.DrawWithArtCode(g, BitmapStore.GetBitmap(sid), 420, 240, sty, spxpeop, staffx, staffy + closexfh + 15, maximgw, maximgh)

                                g.ResetTransform()
                            Else

                                DrawMod.DrawWithArtCode(g, BitmapStore.GetBitmap(sid), 420, 240, sty, spxpeop, staffx, staffy + closexfh + 15, maximgw, maximgh)
                            End If
                        End If
                    End If

                    'Foreground
                    le = game.Data.LandscapeTypeObj(terrain).NewGfxForegroundEventPic
                    lx = game.Data.LandscapeTypeObj(terrain).NewGfxForegroundX
                    ly = game.Data.LandscapeTypeObj(terrain).NewGfxForegroundY

                    If le > -1 Then
                        DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(game.Data.EventPicNr(le)), New Rectangle(lx * (420), (ly * 240) + (ysquash), CInt(420), CInt(200)), New Rectangle(staffx, staffy + closexfh, maximgw, maximgh))

                    End If

                    'Weather foreground
                    le = game.Data.LandscapeTypeObj(terrain).NewGfxWeatherForegroundEventPic
                    lx = game.Data.LandscapeTypeObj(terrain).NewGfxWeatherForegroundX
                    ly = game.Data.LandscapeTypeObj(terrain).NewGfxWeatherForegroundY

                    If le > -1 Then
                        DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(game.Data.EventPicNr(le)), New Rectangle(lx * (420), (ly * 240) + (ysquash), CInt(420), CInt(200)), New Rectangle(staffx, staffy + closexfh, maximgw, maximgh))

                    End If
                End If

                ' The clip is lifted before the bar and frame, which reach outside the picture
                ' area.
                g.ResetClip()
                DrawMod.DrawBlock(g, staffx, staffy + maximgh + closexfh - 17, 300, 30, 0, 0, 0, 255)

                DrawMod.DrawDc4TroopFrame(OwnBitmap, BackBitmap, g, staffx - 1, staffy - 2, CInt(maximgw + 2), CInt(maximgh + 2 + closexfh - 17), 0, 0)

                ' Advances past the picture: 171 - 57 - 17 + 5 = 102 pixels.
                staffy += (maximgh + closexfh - 17) + 5
            Else

                DrawMod.DrawBlock(g, staffx, staffy, 300, 30, 0, 0, 0, 255)


                staffy += 5

            End If

            ' The name line follows the visibility level: below 1 or no selection shows 'No unit
            ' spotted', exactly 1 shows 'Unknown unit', and 2 or more shows the real name. The
            ' first letter is then upper-cased.
            If game.EditObj.UnitSelected = -1 Or myRec.x < 1 Then
                rt1 = "No unit spotted"
            ElseIf myRec.x = 1 Then
                rt1 = "Unknown unit"
            Else
                rt1 = game.Data.UnitObj(game.EditObj.UnitSelected).Name
            End If
            rt1 = Left(rt1, 1).ToUpper & Mid(rt1, 2)

            Dim btsize As SizeF
            btsize = g.MeasureString(rt1, game.BradatroFont6)
            Dim vardr As Integer = CInt(btsize.Width)

            rt2 = game.SelectX.ToString & "," & game.SelectY.ToString

            btsize = g.MeasureString(rt2, game.BradatroFont8c)
            Dim vardr2 As Integer = CInt(btsize.Width)

            ' Name and coordinates are centred together around x 160 by offsetting half their
            ' combined width; the coordinates start where the name ends.
            DrawMod.DrawTextColouredBradatro(g, rt1, game.BradatroFont6, CInt(staffx + 150 - (vardr + vardr2) / 2), staffy + 4, Color.WhiteSmoke)
            DrawMod.DrawTextColouredBradatro(g, rt2, game.BradatroFont8c, CInt(staffx + 150 - (vardr + vardr2) / 2 + vardr), staffy + 6, Color.LightGray)

            staffy += 24
            staffy += 3

            DrawMod.DrawBlock(g, staffx, staffy, 300, 64, 0, 0, 0, 255)

            Dim mybb As String = ""
            Dim mybm As String = ""
            Dim mytt As String = ""
            Dim mybs As String = ""
            Dim mybr As String = ""
            Dim mybn As String = ""
            Dim bbid As Integer = -1

            ' Decides each order button's state. In this block the button fields are only 0/1
            ' flags, and the my... strings collect the reason shown on a disabled button. Later
            ' overrides win: an enemy unit, and then the supply layer, switch everything off and
            ' replace the reasons.
            If game.EditObj.UnitSelected > -1 And myRec.x > 0 Then

                If game.Data.Round > 0 And game.SelectX > -1 Then
                    ' Blow bridge needs a bridge in the hex, blow-bridge points on the unit and a
                    ' lowest AP of at least 50. Each failure records its own reason.
                    If game.HandyFunctionsObj.CanWeBlowBridge(game.SelectX, game.SelectY, game.EditObj.MapSelected) Then
                        Dim bbp As Integer = game.HandyFunctionsObj.GetBlowBridgePts(game.EditObj.UnitSelected)
                        If bbp > 0 Then
                            If game.HandyFunctionsObj.GetLowestAp(game.EditObj.UnitSelected) > 49 Then
                                BlowBridgeButtonId = 1
                            Else
                                BlowBridgeButtonId = 0
                                mybb = "You need at least 50 Action Pts for an attempt."
                            End If
                        Else
                            BlowBridgeButtonId = 0
                            mybb = "Unit does not have capability to blow bridge."

                        End If
                    Else
                        BlowBridgeButtonId = 0
                        mybb = "No bridge is present in this hex."

                    End If
                End If


                If game.Data.Round > 0 And game.SelectX > -1 Then
                    ' Transport and battlegroup buttons are enabled only when their rule value is
                    ' above 0 and Product is at least 6.
                    If game.Data.RuleVar(474) > 0 And game.Data.Product >= 6 Then
                        If game.HandyFunctionsObj.CanTransport(game.EditObj.UnitSelected) = True Then
                            TransportButtonId = 1
                        Else
                            mybs = "Unit is not capable of Transporting other Units."

                        End If
                    End If
                End If


                If game.Data.Round > 0 And game.SelectX > -1 Then
                    If game.Data.RuleVar(475) > 0 And game.Data.Product >= 6 Then
                        BattleGroupButtonId = 1
                    End If
                End If

                ' HQ switching is enabled when rule 521 is 0. Outside tutorial mode it is then
                ' withdrawn if the extra switch cost in PP exceeds the regime's ResPts.
                If game.Data.RuleVar(521) = 0 Then
                    HqUnitButtonId = 1
                End If

                If game.Data.Turn > -1 Then
                    If game.HandyFunctionsObj.ExtraHQSwitchPPCost(game.EditObj.UnitSelected) > game.Data.RegimeObj(game.Data.Turn).ResPts And game.EditObj.TutMode = False Then
                        HqUnitButtonId = 0
                        mybn = "You dont have the required " & Str(game.HandyFunctionsObj.ExtraHQSwitchPPCost(game.EditObj.UnitSelected)) & " PP to switch the HQ of this unit."

                    End If

                End If

                ' Repair needs engineer points, CanUnitInfra and some AP left. When CanUnitInfra
                ' fails, the reason text depends on rule 483 and Product.
                If game.Data.Round > 0 Then

                    If game.HandyFunctionsObj.GetUnitEP(game.EditObj.UnitSelected) > 0 Then
                        If game.HandyFunctionsObj.CanUnitInfra(game.EditObj.UnitSelected) = True Then
                            If game.HandyFunctionsObj.GetLowestAp(game.EditObj.UnitSelected) > 0 Then
                                infraButtonId = 1
                            Else
                                infraButtonId = 0
                                mybm = "Unit has 0 action points."
                            End If
                        Else
                            infraButtonId = 0
                            If game.Data.RuleVar(483) > 0 And game.Data.Product >= 6 Then
                                mybm = "Unit does not have the EP required."
                            Else
                                mybm = "Unit does not have EP required or other side of river is enemy hex."

                            End If

                        End If
                    Else
                        infraButtonId = 0
                        mybm = "Unit has no engineer points."
                    End If
                End If

                If game.Data.RuleVar(83) > 0 Then
                    autoMoveButtonId = 1
                End If


                ' Units of another regime get no usable orders, whatever was enabled above.
                If game.Data.UnitObj(game.EditObj.UnitSelected).Regime <> game.Data.Turn Then
                    HqUnitButtonId = 0
                    autoMoveButtonId = 0
                    infraButtonId = 0
                    TransportButtonId = 0
                    BattleGroupButtonId = 0
                    BlowBridgeButtonId = 0
                    mybb = "Not a friendly Unit"
                    mybm = "Not a friendly Unit"
                    mybs = "Not a friendly Unit"
                    mybn = "Not a friendly Unit"
                    mytt = "Not a friendly Unit"
                    mybr = "Not a friendly Unit"

                End If
            Else
                ' With no selection, or a unit at level 0, every button is disabled with the same
                ' reason.
                HqUnitButtonId = 0
                infraButtonId = 0
                autoMoveButtonId = 0
                TransportButtonId = 0
                BattleGroupButtonId = 0
                BlowBridgeButtonId = 0
                mybb = "No Unit selected"
                mybm = "No Unit selected"
                mybs = "No Unit selected"
                mybn = "No Unit selected"
                mytt = "No Unit selected"
                mybr = "No Unit selected"

            End If

            ' The supply layer overrides everything, including the friendly-unit case.
            If game.EditObj.LayerSupplyOn = True Then
                HqUnitButtonId = 0
                infraButtonId = 0
                autoMoveButtonId = 0
                TransportButtonId = 0
                BattleGroupButtonId = 0
                BlowBridgeButtonId = 0
                mybb = "Impossible while in supply layer mode"
                mybm = "Impossible while in supply layer mode"
                mybs = "Impossible while in supply layer mode"
                mybn = "Impossible while in supply layer mode"
                mytt = "Impossible while in supply layer mode"
                mybr = "Impossible while in supply layer mode"

            End If

            ' Button width grows with rule 458, capped at 2. Width is 29 + 33 * mysx, and each
            ' button advances the slot counter by 1 + mysx, so buttons sit 4 pixels apart. With
            ' mysx 2 the buttons are 95 wide at x 15, 114 and 213; with mysx 0 they are 29 wide at
            ' x 15, 48 and 81.
            Dim mysx As Integer = CInt(Val(game.Data.RuleVar(458)))
            If mysx > 2 Then
                mysx = 2
            End If

            Dim maxxc As Integer = mysx * 33

            Dim kl As Integer = 0
            Dim kl3 As Integer = -18
            Dim ty As Integer = staffy + 2


            'BATTLEGROUP
            If game.Data.RuleVar(475) > 0 Then
                ' Each button comes in two forms. The enabled one is stored in the plain field,
                ' which HandleMouseClick's Select Case matches. The disabled one is stored in the
                ' field ending in 2, carries the reason as its tooltip and matches nothing. When
                ' the rule value is 0, no battlegroup button of either kind is added and the slot
                ' is not used.
                If BattleGroupButtonId > 0 Then
                    kl += 1
                    BattleGroupButtonId = AddSubPart(New BradatroButtonFlexPartClass(game.BUTTONTRANSFER, "Micro", 0, "Click to create Battlegroup, Scrap or Transfer", OwnBitmap, kl3 + (kl * 33), ty, 1, 29 + maxxc, 29), kl3 + (kl * 33), ty, 29 + maxxc, 29, 1)
                    kl += mysx
                Else
                    kl += 1
                    BattleGroupButtonId2 = AddSubPart(New BradatroButtonFlexPartClass(game.BUTTONTRANSFER, "Micro", 1, mytt, OwnBitmap, kl3 + (kl * 33), ty, 1, 29 + maxxc, 29), kl3 + (kl * 33), ty, 29 + maxxc, 29, 0)
                    kl += mysx
                End If
            End If


            'LOAD
            If game.Data.RuleVar(474) > 0 Then
                If TransportButtonId > 0 Then
                    kl += 1
                    TransportButtonId = AddSubPart(New BradatroButtonFlexPartClass(game.BUTTONLOAD, "Trnp", 0, "Click to attach Units for Transport", OwnBitmap, kl3 + (kl * 33), ty, 1, 29 + maxxc, 29), kl3 + (kl * 33), ty, 29 + maxxc, 29, 1)
                    kl += mysx
                Else
                    kl += 1
                    TransportButtonId2 = AddSubPart(New BradatroButtonFlexPartClass(game.BUTTONLOAD, "Trnp", 1, mybs, OwnBitmap, kl3 + (kl * 33), ty, 1, 29 + maxxc, 29), kl3 + (kl * 33), ty, 29 + maxxc, 29, 0)
                    kl += mysx
                End If
            End If


            'HQ unit mode
            If HqUnitButtonId > 0 And (game.EditObj.TutOrder = -1 Or game.EditObj.TutOrder = 3) Then
                ' The HQ button is live only outside tutorials or at tutorial step 3; during a
                ' tutorial the disabled button's reason is blanked.
                kl += 1
                HqUnitButtonId = AddSubPart(New BradatroButtonFlexPartClass(game.BUTTONHQUNIT, "HQ", 0, "Set Units HQ", OwnBitmap, kl3 + (kl * 33), ty, 1, 29 + maxxc, 29), kl3 + (kl * 33), ty, 29 + maxxc, 29, 1)
                kl += mysx
            Else
                kl += 1
                If game.EditObj.TutOrder > -1 Then
                    mybn = ""
                End If
                HqUnitButtonId2 = AddSubPart(New BradatroButtonFlexPartClass(game.BUTTONHQUNIT, "HQ", 1, mybn, OwnBitmap, kl3 + (kl * 33), ty, 1, 29 + maxxc, 29), kl3 + (kl * 33), ty, 29 + maxxc, 29, 0)
                kl += mysx
            End If


            ' Second row, 32 pixels lower, with the slot counter restarted: blow bridge, repair
            ' and auto-move.
            kl = 0
            kl3 = -18
            ty += 32
            'BLOW BRIDGE
            If BlowBridgeButtonId > 0 Then
                kl += 1
                BlowBridgeButtonId = AddSubPart(New BradatroButtonFlexPartClass(game.BUTTONBLOWBRIDGE, "Blow", 0, "Click to blow a bridge", OwnBitmap, kl3 + (kl * 33), ty, 1, 29 + maxxc, 29), kl3 + (kl * 33), ty, 29 + maxxc, 29, 1)
                kl += mysx
            Else
                kl += 1
                If game.EditObj.TutOrder > -1 Then
                    mybb = ""
                End If
                BlowBridgeButtonId2 = AddSubPart(New BradatroButtonFlexPartClass(game.BUTTONBLOWBRIDGE, "Blow", 1, mybb, OwnBitmap, kl3 + (kl * 33), ty, 1, 29 + maxxc, 29), kl3 + (kl * 33), ty, 29 + maxxc, 29, 0)
                kl += mysx
            End If


            'REPAIR
            If infraButtonId > 0 Then
                kl += 1
                infraButtonId = AddSubPart(New BradatroButtonFlexPartClass(game.BUTTONBUILDROAD, "Repair", 0, "Click to build bridge [R]", OwnBitmap, kl3 + (kl * 33), ty, 1, 29 + maxxc, 29), kl3 + (kl * 33), ty, 29 + maxxc, 29, 1)
                kl += mysx
            Else
                kl += 1
                ' Unlike the other buttons, repair blanks its reason in tutorial mode (TutMode)
                ' rather than on a tutorial order.
                If game.EditObj.TutMode = True Then
                    mybm = ""
                End If
                infraButtonId2 = AddSubPart(New BradatroButtonFlexPartClass(game.BUTTONBUILDROAD, "Repair", 1, mybm, OwnBitmap, kl3 + (kl * 33), ty, 1, 29 + maxxc, 29), kl3 + (kl * 33), ty, 29 + maxxc, 29, 0)
                kl += mysx
            End If

            'AUTOMOVE
            If autoMoveButtonId > 0 Then
                kl += 1
                autoMoveButtonId = AddSubPart(New BradatroButtonFlexPartClass(game.BUTTONSTRATEGIC, "A-Move", 0, "Click to go to the auto movement popup", OwnBitmap, kl3 + (kl * 33), ty, 1, 29 + maxxc, 29), kl3 + (kl * 33), ty, 29 + maxxc, 29, 1)
                kl += mysx
            Else
                kl += 1
                autoMoveButtonId2 = AddSubPart(New BradatroButtonFlexPartClass(game.BUTTONSTRATEGIC, "A-Move", 1, mybr, OwnBitmap, kl3 + (kl * 33), ty, 1, 29 + maxxc, 29), kl3 + (kl * 33), ty, 29 + maxxc, 29, 0)
                kl += mysx
            End If


            ' Moves past both button rows and a 3-pixel gap.
            staffy += 32
            staffy += 32
            staffy += 3

            DrawMod.DrawBlock(g, staffx, staffy, 300, 30, 0, 0, 0, 255)
            r = "Unit detail stats"
            btsize = g.MeasureString(r, game.BradatroFont6)

            DrawMod.DrawTextColouredBradatro(g, r, game.BradatroFont6, CInt(staffx + 36), CInt(staffy + 6), Color.LightGray)

            ' The header button's image and tooltip follow the open state; a click toggles
            ' Dc4_RightWindow_Expand4 in HandleMouseClick and redraws.
            If game.EditObj.Dc4_RightWindow_Expand4 = True Then

                expand4id = AddSubPart(New BradatroButtonPartClass(game.DC4_COLLAPSE1, 0, "Hide unit detail stats information", OwnBitmap, staffx + 4, staffy, 1, 29), staffx + 4, staffy, 29 + vardr, 29, 1)
            Else
                expand4id = AddSubPart(New BradatroButtonPartClass(game.DC4_COLLAPSE2, 0, "Show unit detail stats information", OwnBitmap, staffx + 4, staffy, 1, 29), staffx + 4, staffy, 29 + vardr, 29, 1)
            End If

            staffy += 30

            ' An open section with no unit or a level below 3 shows a one-line placeholder instead
            ' of figures.
            If game.EditObj.Dc4_RightWindow_Expand4 = True And (game.EditObj.UnitSelected = -1 Or myRec.x < 3) Then
                staffy += 1
                Dim r1 As String = "No details available"

                DrawMod.DrawBlock(g, staffx + 10, staffy, 290, 40, 0, 0, 0, 255)

                btsize = g.MeasureString(r1, game.BradatroFont8c)

                vardr = 145 - CInt((btsize.Width / 2))
                DrawMod.DrawTextColouredBradatro(g, r1, game.BradatroFont8c, CInt(staffx + 12), CInt(staffy + 14), Color.LightGray)
                staffy += 40
            End If

            ' Three rows of five columns each: supply, fuel, then recon/ZOC/stack/power. Every row
            ' clears all strings first, so a column left blank in one row cannot show text from
            ' the previous one.
            If game.EditObj.Dc4_RightWindow_Expand4 = True And game.EditObj.UnitSelected > -1 And myRec.x > 2 Then
                For i As Integer = 1 To 3
                    Dim dx1 As Integer = 15
                    Dim dx2 As Integer = 113
                    Dim dx3 As Integer = 163
                    Dim dx4 As Integer = 203
                    Dim dx5 As Integer = 251

                    staffy += 1

                    DrawMod.DrawBlock(g, staffx + 10, staffy, 290, 40, 0, 0, 0, 255)
                    rt1 = ""
                    rt2 = ""
                    rt3 = ""
                    rt4 = ""
                    rt5 = ""
                    rt6 = ""
                    r = ""
                    rt9 = ""
                    rt8 = ""
                    rt7 = ""
                    rt10 = ""
                    Dim fa As Single

                    If i = 1 Then
                        rt1 = "Supply"
                        rt2 = "Upkp"
                        rt3 = "Req"
                        r = "In SS"
                        rt10 = "In SB"

                        rt4 = LTrim(Str(game.Data.UnitObj(unit).Supply))
                        rt4 = rt4 & " / " & LTrim(Str(game.HandyFunctionsObj.UnitSupplyStore(unit)))

                        ' Turns of supply left: stock divided by use per turn, to one decimal,
                        ' capped at 99; zero use shows '>99'. Example: 300 supply and 40 use give
                        ' 7.5t.
                        If game.HandyFunctionsObj.UnitSupplyUse(unit) > 0 Then
                            fa = (game.Data.UnitObj(unit).Supply / game.HandyFunctionsObj.UnitSupplyUse(unit))
                            fa = CSng(Math.Round(fa, 1))
                            If fa > 99 Then
                                fa = 99
                            End If
                            rt6 = LTrim(Str(fa))
                        Else
                            rt6 = ">99"
                        End If
                        rt6 += "t"
                        ' Req adds the unit's own request to what comes from a supply base; 'In
                        ' SB' is filled only when rule 462 is above 0.
                        rt7 = LTrim(Str(game.Data.UnitObj(unit).SupplyInReq + game.Data.UnitObj(unit).supplyBaseSupplyIn))
                        rt8 = LTrim(Str(game.Data.UnitObj(unit).SupplyIn))
                        If game.Data.RuleVar(462) > 0 Then
                            rt9 = LTrim(Str(game.Data.UnitObj(unit).supplyBaseSupplyIn))
                        End If

                    End If

                    If i = 2 Then
                        rt1 = "Fuel"
                        rt2 = "AP"
                        rt3 = "Req"
                        r = "In SS"
                        rt10 = "In SB"

                        rt4 = LTrim(Str(game.Data.UnitObj(unit).Fuel))
                        rt4 = rt4 & " / " & LTrim(Str(game.HandyFunctionsObj.UnitMaximumFuelReserve(unit)))


                        ' tu is the fuel the unit's subformations use per move, and fa is fuel
                        ' over tu times 10, rounded. Example: 500 fuel and 200 use give 25. Values
                        ' above 999 show '>999'. A unit with no fuel use shows 'Unl.', and then
                        ' every fuel column becomes '-'.
                        Dim tu As Integer = 0
                        For u As Integer = 0 To game.Data.UnitObj(unit).SFCount
                            Dim v As Integer = game.Data.UnitObj(unit).SFList(u)
                            tu += game.Data.SFTypeObj(game.Data.SFObj(v).Type).FuelForMove * game.Data.SFObj(v).Qty
                        Next
                        If tu > 0 Then
                            fa = (game.Data.UnitObj(unit).Fuel / tu)
                            fa *= 10
                            fa = CSng(Math.Round(fa, 0))
                            If fa > 999 Then
                                rt6 = ">999"
                            Else
                                rt6 = LTrim(Str(fa))
                            End If

                        ElseIf tu = 0 Then
                            rt6 = "Unl."
                        End If
                        rt7 = LTrim(Str(game.Data.UnitObj(unit).FuelRequested + game.Data.UnitObj(unit).supplyBaseFuelIn))
                        rt8 = LTrim(Str(game.Data.UnitObj(unit).FuelReceived))
                        If game.Data.RuleVar(462) > 0 Then
                            rt9 = LTrim(Str(game.Data.UnitObj(unit).supplyBaseFuelIn))
                        End If
                        If rt6 = "Unl." Then
                            rt4 = "-"
                            rt6 = "-"
                            rt7 = "-"
                            rt8 = "-"
                            rt9 = "-"
                        End If
                    End If

                    If i = 3 Then
                        rt1 = ""
                        rt2 = "Rec"
                        rt3 = "Zoc"
                        r = "Stk"
                        rt10 = "Pow"

                        rt4 = ""

                        ' The third row has no first column: rt1 and rt4 stay empty, so its
                        ' first-column block is skipped.
                        Dim newPower2 As Integer = game.HandyFunctionsObj.GetUnitRecon(game.EditObj.UnitSelected, 0, False)
                        rt6 = newPower2.ToString

                        Dim newPower3 As Integer = game.HandyFunctionsObj.GetUnitZOC(game.EditObj.UnitSelected)
                        rt7 = newPower3.ToString

                        Dim newPower4 As Integer = game.HandyFunctionsObj.GetUnitStackPts(game.EditObj.UnitSelected)
                        rt8 = newPower4.ToString

                        Dim newPower5 As Integer = game.HandyFunctionsObj.GetPowerPtsAbsolute(game.EditObj.UnitSelected, False, True)
                        rt9 = newPower5.ToString

                    End If

                    If rt1.Length > 0 Then

                        btsize = g.MeasureString(rt1, game.BradatroFont8c)
                        vardr = CInt(btsize.Width)

                        ' The header is centred in the space up to the next column, and the value
                        ' is centred under the header. Example: a header 40 wide gives dx1 = 15 +
                        ' (113 - 40 - 15) \ 2 = 44, and a value 20 wide is then shifted right by
                        ' 10.
                        dx1 += (dx2 - vardr - dx1) \ 2

                        btsize = g.MeasureString(rt4, game.BradatroFont8b)

                        vardr = CInt((vardr - btsize.Width) / 2)

                        DrawMod.DrawTextColouredBradatro(g, rt1, game.BradatroFont8c, dx1, CInt(staffy + 3), Color.LightGray)
                        DrawMod.DrawTextColouredBradatro(g, rt4, game.BradatroFont8b, CInt(dx1 + vardr), staffy + 20, Color.WhiteSmoke)
                    End If

                    If rt2.Length > 0 Then
                        btsize = g.MeasureString(rt2, game.BradatroFont8c)
                        vardr = CInt(btsize.Width)
                        dx2 += (dx3 - vardr - dx2) \ 2

                        btsize = g.MeasureString(rt6, game.BradatroFont8b)
                        vardr = CInt((vardr - btsize.Width) / 2)

                        DrawMod.DrawTextColouredBradatro(g, rt2, game.BradatroFont8c, dx2, staffy + 3, Color.LightGray)
                        DrawMod.DrawTextColouredBradatro(g, rt6, game.BradatroFont8b, CInt(dx2 + vardr), staffy + 20, Color.WhiteSmoke)
                    End If

                    ' Columns three to five are not re-centred, and all three are gated on rt3, so
                    ' they appear together whenever the row has a third header.
                    If rt3.Length > 0 Then
                        btsize = g.MeasureString(rt3, game.BradatroFont8c)
                        vardr = CInt(btsize.Width)

                        btsize = g.MeasureString(rt7, game.BradatroFont8b)
                        vardr = CInt((vardr - btsize.Width) / 2)

                        DrawMod.DrawTextColouredBradatro(g, rt3, game.BradatroFont8c, dx3, staffy + 3, Color.LightGray)
                        DrawMod.DrawTextColouredBradatro(g, rt7, game.BradatroFont8b, CInt(dx3 + vardr), staffy + 20, Color.WhiteSmoke)
                    End If

                    If rt3.Length > 0 Then
                        btsize = g.MeasureString(r, game.BradatroFont8c)
                        vardr = CInt(btsize.Width)

                        btsize = g.MeasureString(rt8, game.BradatroFont8b)
                        vardr = CInt((vardr - btsize.Width) / 2)

                        DrawMod.DrawTextColouredBradatro(g, r, game.BradatroFont8c, dx4, staffy + 3, Color.LightGray)
                        DrawMod.DrawTextColouredBradatro(g, rt8, game.BradatroFont8b, CInt(dx4 + vardr), staffy + 20, Color.WhiteSmoke)
                    End If

                    If rt3.Length > 0 Then
                        btsize = g.MeasureString(rt10, game.BradatroFont8c)
                        vardr = CInt(btsize.Width)

                        btsize = g.MeasureString(rt9, game.BradatroFont8b)
                        vardr = CInt((vardr - btsize.Width) / 2)

                        DrawMod.DrawTextColouredBradatro(g, rt10, game.BradatroFont8c, dx5, staffy + 3, Color.LightGray)
                        DrawMod.DrawTextColouredBradatro(g, rt9, game.BradatroFont8b, CInt(dx5 + vardr), staffy + 20, Color.WhiteSmoke)
                    End If

                    staffy += 40
                Next

                staffy += 1
            End If


            staffy += 3

            DrawMod.DrawBlock(g, staffx, staffy, 300, 30, 0, 0, 0, 255)
            r = "Unit weight & carry stats"
            btsize = g.MeasureString(r, game.BradatroFont6)

            DrawMod.DrawTextColouredBradatro(g, r, game.BradatroFont6, CInt(staffx + 36), CInt(staffy + 6), Color.LightGray)

            If game.EditObj.Dc4_RightWindow_Expand5 = True Then

                expand5id = AddSubPart(New BradatroButtonPartClass(game.DC4_COLLAPSE1, 0, "Hide unit weight & carry stats information", OwnBitmap, staffx + 4, staffy, 1, 29), staffx + 4, staffy, 29 + vardr, 29, 1)
            Else

                expand5id = AddSubPart(New BradatroButtonPartClass(game.DC4_COLLAPSE2, 0, "Show unit weight & carry stats information", OwnBitmap, staffx + 4, staffy, 1, 29), staffx + 4, staffy, 29 + vardr, 29, 1)
            End If

            staffy += 30
            If game.EditObj.Dc4_RightWindow_Expand5 = True And (game.EditObj.UnitSelected = -1 Or myRec.x < 3) Then
                staffy += 1
                Dim r1 As String = "No details available"

                DrawMod.DrawBlock(g, staffx + 10, staffy, 290, 40, 0, 0, 0, 255)

                btsize = g.MeasureString(r1, game.BradatroFont8c)

                vardr = 145 - CInt((btsize.Width / 2))
                DrawMod.DrawTextColouredBradatro(g, r1, game.BradatroFont8c, CInt(staffx + 12), CInt(staffy + 14), Color.LightGray)
                staffy += 40
            End If
            ' Weight and carry: groups subformations by move type, then estimates how much of the
            ' unit's weight its carriers can lift and how many individuals are left without
            ' transport.
            If game.EditObj.Dc4_RightWindow_Expand5 = True And game.EditObj.UnitSelected > -1 And myRec.x >= 3 Then
                Dim flowObj As SimpleList = New SimpleList()
                Dim flowWeight(99) As Integer
                Dim flowCarry(99) As Integer
                Dim flowManp(99) As Integer
                Dim flowManpC(99) As Integer
                Dim myCounter As Integer

                'Find the highest weights and carry numbers per type
                For i2 As Integer = 0 To game.Data.UnitObj(unit).SFCount
                    ' Only subformations whose move type has transportMovementType 2, or that can
                    ' carry, are counted. Weight and manpower are summed for non-carriers only;
                    ' carry capacity and manpower carry are summed for every counted one. All four
                    ' arrays are indexed by move type.
                    Dim sf As Integer = game.Data.UnitObj(unit).SFList(i2)
                    Dim sftyp As Integer = game.Data.SFObj(sf).Type

                    If game.Data.transportMovementType(game.Data.SFTypeObj(sftyp).MoveType) = 2 Or game.Data.SFTypeObj(sftyp).CarryCap > 0 Then
                        If game.Data.SFTypeObj(sftyp).CarryCap < 1 Then
                            flowWeight(game.Data.SFTypeObj(sftyp).MoveType) += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(sftyp).Weight
                        End If
                        flowCarry(game.Data.SFTypeObj(sftyp).MoveType) += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(sftyp).CarryCap
                        If game.Data.SFTypeObj(sftyp).CarryCap < 1 Then
                            flowManp(game.Data.SFTypeObj(sftyp).MoveType) += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(sftyp).manpower
                        End If
                        flowManpC(game.Data.SFTypeObj(sftyp).MoveType) += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(sftyp).manpowerCarry

                    End If
                Next

                'Add the highest weights and carry numbers per type to a flowobject list
                For i2 As Integer = 0 To 99
                    If flowWeight(i2) > 0 Or flowCarry(i2) > 0 Then
                        myCounter += 1
                        ' Each used move type becomes one entry: Id is the move type, the sort
                        ' weight and Data1 are its weight, Data2 its carry, Data3 its manpower and
                        ' Data4 its manpower carry.
                        flowObj.Add(i2, flowWeight(i2), flowWeight(i2), flowCarry(i2), flowManp(i2), flowManpC(i2), 0, True, False)
                    End If
                Next

                'Sort the flowobject list from biggest to smallest weight
                flowObj.ReverseSortHighSpeed(False)

                'Count the total amount carried in all non-transport units
                Dim counted As Integer = 0
                Dim carcounted As Integer = 0

                Dim carry(99) As Integer
                Dim carryc(99) As Integer
                Dim weight(99) As Integer
                Dim weightc(99) As Integer
                Dim carrywalk(99) As Integer

                ' The second pass indexes by size rather than by move type. weight(n) totals the
                ' weight of non-carrier items of weight n in transportMovementType 2, carry(n)
                ' totals the capacity of carriers of capacity n, and weightc and carryc count
                ' individuals. carrywalk sums capacity per move type for the label choice below.
                For i2 As Integer = 0 To game.Data.UnitObj(unit).SFCount
                    Dim sf As Integer = game.Data.UnitObj(unit).SFList(i2)
                    Dim sftyp As Integer = game.Data.SFObj(sf).Type
                    carrywalk(game.Data.SFTypeObj(sftyp).MoveType) += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(sftyp).CarryCap
                    If game.Data.SFTypeObj(sftyp).CarryCap < 1 And game.Data.transportMovementType(game.Data.SFTypeObj(sftyp).MoveType) = 2 Then
                        weight(game.Data.SFTypeObj(sftyp).Weight) += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(sftyp).Weight
                        counted += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(sftyp).Weight
                        weightc(game.Data.SFTypeObj(sftyp).Weight) += game.Data.SFObj(sf).Qty
                    ElseIf game.Data.SFTypeObj(sftyp).CarryCap > 0 Then
                        carry(game.Data.SFTypeObj(sftyp).CarryCap) += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(sftyp).CarryCap
                        carcounted += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(sftyp).CarryCap
                        carryc(game.Data.SFTypeObj(sftyp).CarryCap) += game.Data.SFObj(sf).Qty
                    End If
                Next
                Dim ml As Integer = 0
                Dim mc As Integer = 0
                ' ml is the carry capacity in move types with transportMovementType 1 and mc that
                ' in type 2; the chance label reads 'Car.' when mc is larger.
                For i2 As Integer = 0 To 99
                    If game.Data.transportMovementType(i2) = 1 Then
                        ml += carrywalk(i2)
                    ElseIf game.Data.transportMovementType(i2) = 2 Then
                        mc += carrywalk(i2)
                    End If
                Next

                'Fill highest weight first from highest carrier to lowest carrier
                For i2 As Integer = 99 To 1 Step -1
                    ' Assigns load from the heaviest weight class down. Each class takes capacity
                    ' from carriers whose per-item capacity is at least that weight, starting with
                    ' the smallest such carrier. Example: weight(3) = 30 with carry(5) = 25 and
                    ' carry(2) = 20 leaves 5 of weight 3 unassigned, because capacity-2 carriers
                    ' cannot take weight-3 items.
                    If weight(i2) > 0 Then
                        For i3 As Integer = i2 To 99
                            If carry(i3) > 0 And weight(i2) > 0 Then
                                Dim ts As Integer = Math.Min(weight(i2), carry(i3))
                                weight(i2) -= ts
                                carry(i3) -= ts
                            End If
                        Next

                    End If
                Next


                ' If total weight exceeds total capacity, the plain shortfall is removed from the
                ' unassigned weight, lightest class first. In the example above total carry is 45
                ' against 30 weight, so diff is negative and nothing is removed.
                Dim diff As Integer = counted - carcounted
                For i2 As Integer = 1 To 99
                    If weight(i2) > 0 And diff > 0 Then
                        Dim ts As Integer = Math.Min(diff, weight(i2))
                        diff -= ts
                        weight(i2) -= ts
                    End If
                Next

                Dim totman As Integer = 0
                Dim totman2 As Integer = 0

                ' Remaining weight is rounded up to whole individuals: totman is their weight and
                ' totman2 their count. Example: 5 left in class 3 gives ceil(5 / 3) = 2
                ' individuals weighing 6.
                For i2 As Integer = 1 To 99
                    If weight(i2) > 0 Then
                        totman += Math.Ceiling(weight(i2) / i2) * i2
                        totman2 += Math.Ceiling(weight(i2) / i2)
                    End If
                Next

                'Display the flowobject list
                If flowObj.Counter > 4 Then
                    ' More than five move types (Counter above 4) would overflow the six display
                    ' rows. All types with transportMovementType 1 are therefore merged into a
                    ' first row with Id -1, shown as 'Mixed Trn.', followed by the rest. The
                    ' merged row exists even when no type 1 is present.
                    Dim newOb As SimpleList = New SimpleList()
                    newOb.Add(-1, 0, 0, 0, 0, 0, 0, True, False)
                    For i2 As Integer = 0 To flowObj.Counter
                        If game.Data.transportMovementType(flowObj.Id(i2)) = 1 Then
                            newOb.Weight(0) += flowObj.Weight(i2)
                            newOb.Data1(0) += flowObj.Data1(i2)
                            newOb.Data2(0) += flowObj.Data2(i2)
                            newOb.Data3(0) += flowObj.Data3(i2)
                            newOb.Data4(0) += flowObj.Data4(i2)
                            newOb.Data5(0) += flowObj.Data5(i2)
                        End If
                    Next
                    For i2 As Integer = 0 To flowObj.Counter
                        If game.Data.transportMovementType(flowObj.Id(i2)) <> 1 Then
                            newOb.Add(flowObj.Id(i2), 0, 0, 0, 0, 0, 0, True, False)
                            newOb.Weight(newOb.Counter) += flowObj.Weight(i2)
                            newOb.Data1(newOb.Counter) += flowObj.Data1(i2)
                            newOb.Data2(newOb.Counter) += flowObj.Data2(i2)
                            newOb.Data3(newOb.Counter) += flowObj.Data3(i2)
                            newOb.Data4(newOb.Counter) += flowObj.Data4(i2)
                            newOb.Data5(newOb.Counter) += flowObj.Data5(i2)
                        End If
                    Next
                    flowObj = newOb
                End If

                ' Totals: ta adds weight only from rows without carry capacity, tw adds all carry,
                ' tc adds manpower only from rows without manpower carry, and tm adds all manpower
                ' carry. Only the six drawn rows (indexes 0 to 5) contribute.
                Dim ta As Integer = 0
                Dim tw As Integer = 0
                Dim tc As Integer = 0
                Dim tm As Integer = 0
                For i2 As Integer = 0 To flowObj.Counter
                    If i2 = 0 Then
                        staffy += 1
                        DrawMod.DrawBlock(g, staffx + 10, staffy, 290, 20, 0, 0, 0, 255)
                        r = "Move Type"
                        DrawMod.DrawTextColouredBradatro(g, r, game.BradatroFont8c, CInt(staffx + 35), CInt(staffy + 3), Color.LightGray)
                        r = "Weight"
                        DrawMod.DrawTextColouredBradatro(g, r, game.BradatroFont8c, CInt(staffx + 105), CInt(staffy + 3), Color.LightGray)
                        r = "Carry"
                        DrawMod.DrawTextColouredBradatro(g, r, game.BradatroFont8c, CInt(staffx + 155), CInt(staffy + 3), Color.LightGray)
                        r = "Manp."
                        DrawMod.DrawTextColouredBradatro(g, r, game.BradatroFont8c, CInt(staffx + 205), CInt(staffy + 3), Color.LightGray)
                        r = "Carry"
                        DrawMod.DrawTextColouredBradatro(g, r, game.BradatroFont8c, CInt(staffx + 255), CInt(staffy + 3), Color.LightGray)
                        staffy += 20
                    End If
                    If i2 <= 5 Then
                        staffy += 1
                        DrawMod.DrawBlock(g, staffx + 10, staffy, 290, 20, 0, 0, 0, 255)
                        If flowObj.Id(i2) = -1 Then
                            r = "Mixed Trn."
                        Else
                            r = game.Data.TempString(flowObj.Id(i2))
                        End If
                        DrawMod.DrawTextColouredBradatro(g, r, game.BradatroFont8c, CInt(staffx + 35), CInt(staffy + 3), Color.WhiteSmoke)
                        r = flowObj.Data1(i2).ToString
                        If flowObj.Data2(i2) < 1 Then
                            ta += flowObj.Data1(i2)
                        End If
                        If flowObj.Data1(i2) > 0 Then
                            DrawMod.DrawTextColouredBradatro(g, r, game.BradatroFont8c, CInt(staffx + 105), CInt(staffy + 3), Color.WhiteSmoke)
                        Else
                            DrawMod.DrawTextColouredBradatro(g, "-", game.BradatroFont8c, CInt(staffx + 105), CInt(staffy + 3), Color.WhiteSmoke)
                        End If
                        r = flowObj.Data2(i2).ToString
                        tw += flowObj.Data2(i2)
                        If flowObj.Data2(i2) > 0 Then
                            DrawMod.DrawTextColouredBradatro(g, r, game.BradatroFont8b, CInt(staffx + 155), CInt(staffy + 3), Color.WhiteSmoke)
                        Else
                            DrawMod.DrawTextColouredBradatro(g, "-", game.BradatroFont8c, CInt(staffx + 155), CInt(staffy + 3), Color.WhiteSmoke)
                        End If
                        r = flowObj.Data3(i2).ToString
                        If flowObj.Data4(i2) < 1 Then
                            tc += flowObj.Data3(i2)
                        End If
                        If flowObj.Data3(i2) > 0 Then
                            DrawMod.DrawTextColouredBradatro(g, r, game.BradatroFont8c, CInt(staffx + 205), CInt(staffy + 3), Color.WhiteSmoke)
                        Else
                            DrawMod.DrawTextColouredBradatro(g, "-", game.BradatroFont8c, CInt(staffx + 205), CInt(staffy + 3), Color.WhiteSmoke)
                        End If
                        r = flowObj.Data4(i2).ToString
                        tm += flowObj.Data4(i2)
                        If flowObj.Data4(i2) > 0 Then
                            DrawMod.DrawTextColouredBradatro(g, r, game.BradatroFont8b, CInt(staffx + 255), CInt(staffy + 3), Color.WhiteSmoke)
                        Else
                            DrawMod.DrawTextColouredBradatro(g, "-", game.BradatroFont8c, CInt(staffx + 255), CInt(staffy + 3), Color.WhiteSmoke)
                        End If
                        staffy += 20
                    End If
                Next


                ' Pads the table to six rows. The first pad row shows 'None' for an empty list and
                ' the totals otherwise. When six or more rows were drawn there is no pad row, and
                ' so no totals line.
                For i2 As Integer = flowObj.Counter + 1 To 5
                    staffy += 1
                    DrawMod.DrawBlock(g, staffx + 10, staffy, 290, 20, 0, 0, 0, 255)
                    If i2 = 0 Then
                        r = "None"
                        DrawMod.DrawTextColouredBradatro(g, r, game.BradatroFont8c, CInt(staffx + 35), CInt(staffy + 3), Color.LightGray)
                    End If
                    If i2 = flowObj.Counter + 1 And flowObj.Counter > -1 Then

                        DrawMod.DrawBlock(g, staffx + 10, staffy, 290, 20, 0, 0, 0, 255)
                        r = "Total"
                        DrawMod.DrawTextColouredBradatro(g, r, game.BradatroFont8c, CInt(staffx + 35), CInt(staffy + 3), Color.WhiteSmoke)
                        r = ta.ToString
                        DrawMod.DrawTextColouredBradatro(g, r, game.BradatroFont8c, CInt(staffx + 105), CInt(staffy + 3), Color.WhiteSmoke)

                        ' The '*' on both capacity totals refers to the chance line drawn below
                        ' them.
                        r = tw.ToString & "*"
                        Dim mycol As Color = Color.WhiteSmoke
                        ' Colour of the capacity total: green when it covers the load, yellow when
                        ' it does so only after adding rule 490 percent, red otherwise. Example:
                        ' tw 100, ta 115 and rule 20 give CInt(100 * 120 / 100) = 120, so yellow.
                        If tw >= ta Then
                            mycol = Color.LightGreen
                        ElseIf CInt(tw * (100 + game.Data.RuleVar(490)) / 100) >= ta Then
                            mycol = Color.Yellow
                        Else
                            mycol = Color.PaleVioletRed
                        End If
                        If tw > 0 Then
                            DrawMod.DrawTextColouredBradatro(g, r, game.BradatroFont8b, CInt(staffx + 155), CInt(staffy + 3), mycol)
                        Else
                            DrawMod.DrawTextColouredBradatro(g, "0", game.BradatroFont8c, CInt(staffx + 155), CInt(staffy + 3), mycol)
                        End If
                        r = tc.ToString
                        DrawMod.DrawTextColouredBradatro(g, r, game.BradatroFont8c, CInt(staffx + 205), CInt(staffy + 3), Color.WhiteSmoke)
                        r = tm.ToString & "*"
                        ' The same colour test applies to manpower carry against manpower.
                        If tm >= tc Then
                            mycol = Color.LightGreen
                        ElseIf CInt(tm * (100 + game.Data.RuleVar(490)) / 100) >= tc Then
                            mycol = Color.Yellow
                        Else
                            mycol = Color.PaleVioletRed
                        End If

                        If tm > 0 Then
                            DrawMod.DrawTextColouredBradatro(g, r, game.BradatroFont8b, CInt(staffx + 255), CInt(staffy + 3), mycol)
                        Else
                            DrawMod.DrawTextColouredBradatro(g, "0", game.BradatroFont8c, CInt(staffx + 255), CInt(staffy + 3), mycol)
                        End If

                        ' The chance line needs a free row below the totals, so it is drawn only
                        ' when the totals row is not the last one (index below 5); it adds 20
                        ' pixels.
                        If i2 < 5 Then
                            Dim wprc As Integer = 100
                            Dim cprc As Integer = 100
                            staffy += 20

                            ' wd is carry capacity minus the stranded weight, and cd is manpower
                            ' carry minus the stranded individuals; both are floored at 0.
                            Dim wd As Integer = tw - totman
                            Dim cd As Integer = tc - totman2
                            If wd < 0 Then
                                wd = 0
                            End If
                            If cd < 0 Then
                                cd = 0
                            End If
                            ' Only entered when totman is above 0; with nothing stranded, wd
                            ' equals tw and wprc stays 100. Example: tw 100, totman 10, wd 90
                            ' gives wdp 0.111. With a rule value of 20, wdp2 is 0.2 and wprc is
                            ' CInt((1 - 0.556) * 100) = 44. The result is clamped to 0..100. With
                            ' all carry stranded (wd 0) the ratio is infinite and the chance 0.
                            If tw > wd Then
                                Dim wdp As Single = 1
                                wdp = tw / wd
                                wdp -= 1
                                Dim wdp2 As Single = game.Data.RuleVar(490) / 100
                                wprc = CInt(Math.Max(0, (1 - (wdp / wdp2)) * 100))
                                If wprc < 0 Then
                                    wprc = 0
                                End If
                                If wprc > 100 Then
                                    wprc = 100
                                End If
                            End If

                            ' Manpower shortfall against manpower carry is scaled the same way.
                            ' Example: tc 110, tm 100 and a rule value of 20 give cdp 0.1 and cprc
                            ' 50. With no manpower carry at all (tm 0) the ratio is infinite and
                            ' the chance 0.
                            If tc > tm Then
                                Dim cdp As Single = 1
                                cdp = tc / tm
                                cdp -= 1
                                Dim cdp2 As Single = game.Data.RuleVar(490) / 100
                                cprc = CInt(Math.Max(0, (1 - (cdp / cdp2)) * 100))
                                If cprc < 0 Then
                                    cprc = 0
                                End If
                                If cprc > 100 Then
                                    cprc = 100
                                End If
                            End If

                            ' The chance shown is the lower of the two, and the line is drawn only
                            ' if one of them is above 0.
                            If cprc > 0 Or wprc > 0 Then
                                DrawMod.DrawBlock(g, staffx + 10, staffy, 290, 20, 0, 0, 0, 255)
                                r = "* = Mot.chance = " & Math.Min(cprc, wprc).ToString & "%"
                                If ml < mc Then
                                    r = "* = Car.Chance = " & Math.Min(cprc, wprc).ToString & "%"
                                End If
                                ' With stranded individuals the line gets '[!]' and a tooltip
                                ' listing individuals per weight class and per carry class, so the
                                ' size mismatch can be traced.
                                If totman > 0 Then
                                    r += " [!]"
                                    rt1 = totman2.ToString & " individual troops [weight:" & totman.ToString & "] is/are without transportation." & vbNewLine
                                    rt1 += "Look at the carry points and weight points in detail please:" & vbNewLine & vbNewLine
                                    For i3 As Integer = 1 To 99
                                        If weightc(i3) > 0 Then
                                            rt1 = rt1 & "Weight '" & i3.ToString & "' = " & weightc(i3).ToString & " individuals." & vbNewLine
                                        End If
                                    Next
                                    rt1 += vbNewLine
                                    For i3 As Integer = 1 To 99
                                        If carryc(i3) > 0 Then
                                            rt1 = rt1 & "Carry '" & i3.ToString & "' = " & carryc(i3).ToString & " individuals." & vbNewLine
                                        End If
                                    Next
                                    AddMouse(New Rectangle(staffx + 10, staffy, 290, 20), "[!] = SPECIAL WEIGHT-CARRY SITUATION", rt1)
                                    DrawMod.DrawTextColouredBradatro(g, r, game.BradatroFont8b, CInt(staffx + 105), CInt(staffy + 3), Color.LightYellow)
                                Else

                                    DrawMod.DrawTextColouredBradatro(g, r, game.BradatroFont8b, CInt(staffx + 105), CInt(staffy + 3), Color.WhiteSmoke)
                                End If
                            End If
                        End If
                    End If
                    staffy += 20
                Next
                staffy += 1

            End If

            staffy += 3

            DrawMod.DrawBlock(g, staffx, staffy, 300, 30, 0, 0, 0, 255)
            r = "Unit replacement stats"
            btsize = g.MeasureString(r, game.BradatroFont6)

            DrawMod.DrawTextColouredBradatro(g, r, game.BradatroFont6, CInt(staffx + 36), CInt(staffy + 6), Color.LightGray)

            If game.EditObj.Dc4_RightWindow_Expand6 = True Then

                expand6id = AddSubPart(New BradatroButtonPartClass(game.DC4_COLLAPSE1, 0, "Hide unit replacements stats information", OwnBitmap, staffx + 4, staffy, 1, 29), staffx + 4, staffy, 29 + vardr, 29, 1)
            Else

                expand6id = AddSubPart(New BradatroButtonPartClass(game.DC4_COLLAPSE2, 0, "Show unit replacements stats information", OwnBitmap, staffx + 4, staffy, 1, 29), staffx + 4, staffy, 29 + vardr, 29, 1)
            End If

            staffy += 30
            If game.EditObj.Dc4_RightWindow_Expand6 = True And (game.EditObj.UnitSelected = -1 Or myRec.x < 3) Then
                staffy += 1
                Dim r1 As String = "No details available"

                DrawMod.DrawBlock(g, staffx + 10, staffy, 290, 40, 0, 0, 0, 255)

                btsize = g.MeasureString(r1, game.BradatroFont8c)

                vardr = 145 - CInt((btsize.Width / 2))
                DrawMod.DrawTextColouredBradatro(g, r1, game.BradatroFont8c, CInt(staffx + 12), CInt(staffy + 14), Color.LightGray)
                staffy += 40
            End If

            ' Replacements: for each pair of people and reinforcement type, sums the unit's log
            ' entries of types 1, 2, 3, 4, 9 and 10 for that pair, each scaled by the
            ' reinforcement ratio. LogData1 is matched to the reinforcement type and LogData2 to
            ' the people.
            If game.EditObj.Dc4_RightWindow_Expand6 = True And game.EditObj.UnitSelected > -1 And myRec.x >= 3 Then
                Dim repsObj As SimpleStringList = New SimpleStringList()
                For i2 As Integer = 0 To game.Data.PeopleCounter
                    For i3 As Integer = 0 To game.Data.ReinfCounter
                        Dim rep As Integer = 0
                        Dim rep2 As Integer = 0
                        Dim rep3 As Integer = 0
                        Dim rep4 As Integer = 0
                        Dim repin As Integer = 0
                        Dim repout As Integer = 0

                        ' The label is the reinforcement name plus the first three letters of the
                        ' people name.
                        rt1 = game.Data.ReinfName(i3) & " (" & Left(game.Data.PeopleObj(i2).Name, 3) & ")"


                        For i4 As Integer = 0 To game.Data.UnitObj(unit).LogCounter
                            If game.Data.UnitObj(unit).LogData1(i4) = i3 And game.Data.UnitObj(unit).LogData2(i4) = i2 Then
                                If game.Data.UnitObj(unit).LogType(i4) = 1 Then
                                    rep += (game.Data.UnitObj(unit).LogData3(i4) * game.Data.ReinfRatio(i3))
                                End If
                                If game.Data.UnitObj(unit).LogType(i4) = 2 Then
                                    rep2 += (game.Data.UnitObj(unit).LogData3(i4) * game.Data.ReinfRatio(i3))
                                End If
                                If game.Data.UnitObj(unit).LogType(i4) = 3 Then
                                    rep3 += (game.Data.UnitObj(unit).LogData3(i4) * game.Data.ReinfRatio(i3))
                                End If
                                If game.Data.UnitObj(unit).LogType(i4) = 4 Then
                                    rep4 += (game.Data.UnitObj(unit).LogData3(i4) * game.Data.ReinfRatio(i3))
                                End If
                                If game.Data.UnitObj(unit).LogType(i4) = 9 Then
                                    repin += (game.Data.UnitObj(unit).LogData3(i4) * game.Data.ReinfRatio(i3))
                                End If
                                If game.Data.UnitObj(unit).LogType(i4) = 10 Then
                                    repout += (game.Data.UnitObj(unit).LogData3(i4) * game.Data.ReinfRatio(i3))
                                End If
                            End If
                        Next

                        ' A pair is listed when any of types 1 to 4 or 9 is positive. Data1 holds
                        ' the type 9 sum, Data2 type 1 and Data3 type 2, which the Miss, Req and
                        ' In columns show. Type 3 goes into Data4, and the type 4 and type 10 sums
                        ' are not stored.
                        If rep > 0 Or rep2 > 0 Or rep3 > 0 Or rep4 > 0 Or repin > 0 Then
                            repsObj.Add(rt1, -1, repin, rep, rep2, rep3, 0, False, False)
                        End If
                    Next

                Next
                repsObj.ReverseSortHighSpeed(False)

                Dim ta As Integer = 0
                Dim tw As Integer = 0
                Dim tc As Integer = 0
                Dim tm As Integer = 0
                For i2 As Integer = 0 To repsObj.Counter
                    If i2 = 0 Then
                        staffy += 1
                        DrawMod.DrawBlock(g, staffx + 10, staffy, 290, 20, 0, 0, 0, 255)
                        r = "Replacements"
                        DrawMod.DrawTextColouredBradatro(g, r, game.BradatroFont8c, CInt(staffx + 35), CInt(staffy + 3), Color.LightGray)
                        r = "Miss"
                        DrawMod.DrawTextColouredBradatro(g, r, game.BradatroFont8c, CInt(staffx + 155), CInt(staffy + 3), Color.LightGray)
                        r = "Req"
                        DrawMod.DrawTextColouredBradatro(g, r, game.BradatroFont8c, CInt(staffx + 205), CInt(staffy + 3), Color.LightGray)
                        r = "In"
                        DrawMod.DrawTextColouredBradatro(g, r, game.BradatroFont8c, CInt(staffx + 255), CInt(staffy + 3), Color.LightGray)
                        staffy += 20
                    End If
                    ' Only the first six pairs are drawn; the pad loop below fills up to six rows
                    ' and writes 'None' in the first when the list is empty.
                    If i2 <= 5 Then
                        staffy += 1
                        DrawMod.DrawBlock(g, staffx + 10, staffy, 290, 20, 0, 0, 0, 255)
                        r = repsObj.Id(i2)
                        DrawMod.DrawTextColouredBradatro(g, r, game.BradatroFont8c, CInt(staffx + 35), CInt(staffy + 3), Color.LightGray)
                        r = repsObj.Data1(i2).ToString

                        DrawMod.DrawTextColouredBradatro(g, r, game.BradatroFont8c, CInt(staffx + 155), CInt(staffy + 3), Color.LightGray)
                        r = repsObj.Data2(i2).ToString

                        DrawMod.DrawTextColouredBradatro(g, r, game.BradatroFont8b, CInt(staffx + 205), CInt(staffy + 3), Color.LightGray)
                        r = repsObj.Data3(i2).ToString

                        DrawMod.DrawTextColouredBradatro(g, r, game.BradatroFont8b, CInt(staffx + 255), CInt(staffy + 3), Color.WhiteSmoke)
                        staffy += 20
                    End If
                Next

                For i2 As Integer = repsObj.Counter + 1 To 5
                    staffy += 1
                    DrawMod.DrawBlock(g, staffx + 10, staffy, 290, 20, 0, 0, 0, 255)
                    If i2 = 0 Then
                        r = "None"
                        DrawMod.DrawTextColouredBradatro(g, r, game.BradatroFont8c, CInt(staffx + 35), CInt(staffy + 3), Color.LightGray)
                    End If

                    staffy += 20
                Next
                staffy += 1

            End If
            staffy += 3

            DrawMod.DrawBlock(g, staffx, staffy, 300, 30, 0, 0, 0, 255)
            r = "Unit standing orders"
            btsize = g.MeasureString(r, game.BradatroFont6)

            DrawMod.DrawTextColouredBradatro(g, r, game.BradatroFont6, CInt(staffx + 36), CInt(staffy + 6), Color.LightGray)

            If game.EditObj.Dc4_RightWindow_Expand7 = True Then

                expand7id = AddSubPart(New BradatroButtonPartClass(game.DC4_COLLAPSE1, 0, "Hide unit standing orders information and options", OwnBitmap, staffx + 4, staffy, 1, 29), staffx + 4, staffy, 29 + vardr, 29, 1)
            Else

                expand7id = AddSubPart(New BradatroButtonPartClass(game.DC4_COLLAPSE2, 0, "Show unit standing orders information and options", OwnBitmap, staffx + 4, staffy, 1, 29), staffx + 4, staffy, 29 + vardr, 29, 1)
            End If

            staffy += 30
            If game.EditObj.Dc4_RightWindow_Expand7 = True And (game.EditObj.UnitSelected = -1 Or myRec.x < 3) Then
                staffy += 1
                Dim r1 As String = "No details available"

                DrawMod.DrawBlock(g, staffx + 10, staffy, 290, 40, 0, 0, 0, 255)

                btsize = g.MeasureString(r1, game.BradatroFont8c)

                vardr = 145 - CInt((btsize.Width / 2))
                DrawMod.DrawTextColouredBradatro(g, r1, game.BradatroFont8c, CInt(staffx + 12), CInt(staffy + 14), Color.LightGray)
                staffy += 40
            End If
            ' Standing orders: two effective-percentage figures, then four columns of option
            ' buttons for replacement, supply request, intercept fire and retreat. The current
            ' value of each order is highlighted, and HandleMouseClick decodes clicks by slot.
            If game.EditObj.Dc4_RightWindow_Expand7 = True And game.EditObj.UnitSelected > -1 And myRec.x >= 3 Then


                staffy += 1

                DrawMod.DrawBlock(g, staffx + 10, staffy, 290, 20, 0, 0, 0, 255)

                r = "Eff.RPL"
                DrawMod.DrawTextColouredBradatro(g, r, game.BradatroFont8c, CInt(staffx + 35), CInt(staffy + 3), Color.LightGray)

                r = "Eff.SUP"
                DrawMod.DrawTextColouredBradatro(g, r, game.BradatroFont8c, CInt(staffx + 100), CInt(staffy + 3), Color.LightGray)
                staffy += 1

                staffy += 20

                DrawMod.DrawBlock(g, staffx + 10, staffy, 290, 20, 0, 0, 0, 255)
                ' The effective percentages come from the aggregated request functions, given the
                ' unit's own replacement and supply settings.
                Dim supNeedbase As Integer = game.HandyFunctionsObj.GetAggregatedReplacementRequest(game.EditObj.UnitSelected, game.Data.UnitObj(game.EditObj.UnitSelected).SOReplacementPercent)

                r = supNeedbase.ToString & "%"
                DrawMod.DrawTextColouredBradatro(g, r, game.BradatroFont8b, CInt(staffx + 35), CInt(staffy + 3), Color.WhiteSmoke)

                supNeedbase = game.HandyFunctionsObj.GetAggregatedSupplyRequest(game.EditObj.UnitSelected, game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent)
                r = supNeedbase.ToString & "%"

                DrawMod.DrawTextColouredBradatro(g, r, game.BradatroFont8b, CInt(staffx + 100), CInt(staffy + 3), Color.WhiteSmoke)
                staffy += 1

                staffy += 20

                DrawMod.DrawBlock(g, staffx + 10, staffy, 290, 20, 0, 0, 0, 255)
                r = "RPL"
                DrawMod.DrawTextColouredBradatro(g, r, game.BradatroFont8c, CInt(staffx + 35), CInt(staffy + 3), Color.LightGray)
                r = "SUP"
                DrawMod.DrawTextColouredBradatro(g, r, game.BradatroFont8c, CInt(staffx + 100), CInt(staffy + 3), Color.LightGray)
                r = "INTC"
                DrawMod.DrawTextColouredBradatro(g, r, game.BradatroFont8c, CInt(staffx + 165), CInt(staffy + 3), Color.LightGray)
                r = "RETR"
                DrawMod.DrawTextColouredBradatro(g, r, game.BradatroFont8c, CInt(staffx + 230), CInt(staffy + 3), Color.LightGray)
                staffy += 1

                Dim tai As Integer = staffx
                Dim bai As Integer = staffy

                ' Six blank row backgrounds are drawn first. The buttons are then placed over them
                ' from the saved position, so staffx and staffy are restored afterwards.
                For i3 As Integer = 1 To 6
                    staffy += 20
                    DrawMod.DrawBlock(g, staffx + 10, staffy, 290, 20, 0, 0, 0, 255)

                    staffy += 1
                Next

                staffx = tai
                staffy = bai


                Dim wid As Integer = 21
                ' Buttons are 60 by 20 and step down by wid (21); the first column starts 20
                ' pixels right of and below the saved position.
                Dim nx As Integer = staffx + wid - 1
                Dim ny As Integer = staffy + wid - 1

                Dim rc As Rectangle

                tai = nx
                bai = ny
                ' Replacement options by slot: 1 is prio (999), 2 to 5 are 100, 75, 50 and 25, and
                ' 6 is disband (0). HandleMouseClick writes the same values back by slot, so the
                ' two orders must match.
                For i3 As Integer = 1 To 6
                    Dim myId As Integer
                    If i3 = 1 Then
                        myId = 999
                    End If
                    If i3 = 2 Then
                        myId = 100
                    End If
                    If i3 = 3 Then
                        myId = 75
                    End If
                    If i3 = 4 Then
                        myId = 50
                    End If
                    If i3 = 5 Then
                        myId = 25
                    End If
                    If i3 = 6 Then
                        myId = 0
                    End If
                    Dim st As Integer = myId
                    Dim reghere As Boolean = False
                    Dim artihere As Boolean = False

                    ' The highlighted button is the one whose value equals SOReplacementPercent; a
                    ' value outside the six leaves none highlighted.
                    If game.Data.UnitObj(game.EditObj.UnitSelected).SOReplacementPercent = myId Then
                        reghere = True
                    End If

                    rt1 = st.ToString & "%"

                    ' Slot 1 is labelled 'prio' and slot 6 'disb.'; the other slots show their
                    ' percentage.
                    If i3 = 1 Or st = 999 Then
                        rt1 = "prio"
                    End If

                    If i3 = 6 Or st = 0 Then
                        rt1 = "disb."
                    End If

                    rt2 = "Unit only receives Replacement Troops if strength drops belows " & st.ToString & "% of its ideal TOE."
                    If i3 = 1 Then
                        rt2 = "Units receives replacements before all non-priority Units. If strength drops belows 100% of its ideal TOE."
                    End If
                    If i3 = 6 Then
                        rt2 = "Disband the unit by returning the troops to higher HQ."

                    End If


                    rc = New Rectangle(tai, bai, 60, 20)

                    If reghere = True Then
                        DrawMod.DrawBlock(g, tai, bai, 60, 20, 80, 80, 80)

                        SOrepl(i3) = AddSubPart(New PlainTextButtonPartClass(New Rectangle(rc.X, rc.Y, rc.Width, rc.Height), rt1, Color.WhiteSmoke, Color.White, rt2, OwnBitmap, rc.X, rc.Y), rc.X, rc.Y, rc.Width, rc.Height, 1)
                    Else
                        SOrepl(i3) = AddSubPart(New PlainTextButtonPartClass(New Rectangle(rc.X, rc.Y, rc.Width, rc.Height), rt1, Color.LightGray, Color.WhiteSmoke, rt2, OwnBitmap, rc.X, rc.Y), rc.X, rc.Y, rc.Width, rc.Height, 1)

                    End If
                    bai += wid


                Next

                tai = staffx + 90
                bai = ny
                ' Supply request options 100, 75 and 50 fill slots 1 to 3, in a column starting at
                ' staffx + 90.
                For i3 As Integer = 1 To 3
                    Dim myId As Integer
                    If i3 = 1 Then
                        myId = 100
                    End If
                    If i3 = 2 Then
                        myId = 75
                    End If
                    If i3 = 3 Then
                        myId = 50
                    End If
                    Dim st As Integer = myId

                    Dim reghere As Boolean = False
                    Dim artihere As Boolean = False

                    If game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = myId Then
                        reghere = True
                    End If

                    rt1 = st.ToString & "%"

                    rt2 = "Unit only allowed to receive up to " & st.ToString & "% of supplies requested."

                    rc = New Rectangle(tai, bai, 60, 20)

                    If reghere = True Then
                        DrawMod.DrawBlock(g, tai, bai, 60, 20, 80, 80, 80)

                        SOsup(i3) = AddSubPart(New PlainTextButtonPartClass(New Rectangle(rc.X, rc.Y, rc.Width, rc.Height), rt1, Color.WhiteSmoke, Color.White, rt2, OwnBitmap, rc.X, rc.Y), rc.X, rc.Y, rc.Width, rc.Height, 1)

                    Else
                        SOsup(i3) = AddSubPart(New PlainTextButtonPartClass(New Rectangle(rc.X, rc.Y, rc.Width, rc.Height), rt1, Color.LightGray, Color.WhiteSmoke, rt2, OwnBitmap, rc.X, rc.Y), rc.X, rc.Y, rc.Width, rc.Height, 1)

                    End If
                    bai += wid


                Next
                tai += 70
                bai = ny
                ' Intercept fire options 100, 66, 33 and 0 fill slots 1 to 4. The word labels
                ' assigned first are replaced by '>N%' text, or 'never' for slot 1, and that text
                ' also serves as the mode name in the tooltip.
                For i3 As Integer = 1 To 4
                    Dim myId As Integer
                    If i3 = 1 Then
                        myId = 100
                        rt1 = "Never"
                    End If
                    If i3 = 2 Then
                        myId = 66
                        rt1 = "Conservative"
                    End If
                    If i3 = 3 Then
                        myId = 33
                        rt1 = "Regular"
                    End If
                    If i3 = 4 Then
                        myId = 0
                        rt1 = "Trigger Happy"
                    End If
                    Dim st As Integer = myId

                    Dim reghere As Boolean = False
                    Dim artihere As Boolean = False

                    If game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = myId Then
                        reghere = True
                    End If

                    rt1 = ">" & st.ToString & "%"
                    If i3 = 1 Then
                        rt1 = "never"
                    End If

                    rt2 = "Unit is allowed to use Intercept Fire in '" & rt1 & "'mode. Which means it has to have at least " & myId.ToString & "% effectiveness of its weapon (distance modifier * LOS modifier) for it to initiate Intercept Fire."
                    If i3 = 1 Then
                        rt2 = "Unit is forbidden to use Intercept Fire."

                    End If
                    If i3 = 4 Then
                        rt2 = "Unit is always allowed to use Intercept Fire."
                    End If

                    rc = New Rectangle(tai, bai, 60, 20)

                    If reghere = True Then
                        DrawMod.DrawBlock(g, tai, bai, 60, 20, 80, 80, 80)

                        SOintercept(i3) = AddSubPart(New PlainTextButtonPartClass(New Rectangle(rc.X, rc.Y, rc.Width, rc.Height), rt1, Color.WhiteSmoke, Color.White, rt2, OwnBitmap, rc.X, rc.Y), rc.X, rc.Y, rc.Width, rc.Height, 1)

                    Else
                        SOintercept(i3) = AddSubPart(New PlainTextButtonPartClass(New Rectangle(rc.X, rc.Y, rc.Width, rc.Height), rt1, Color.LightGray, Color.WhiteSmoke, rt2, OwnBitmap, rc.X, rc.Y), rc.X, rc.Y, rc.Width, rc.Height, 1)

                    End If
                    bai += wid


                Next

                tai += 70
                bai = ny
                ' Retreat options store the inverse: the button labelled N% is highlighted when
                ' SODefendPercent is 100 - N. Example: 'Stubborn' at 75% matches SODefendPercent
                ' 25, which is what a click on slot 2 writes.
                For i3 As Integer = 1 To 4
                    Dim myId As Integer
                    If i3 = 1 Then
                        myId = 100
                        rt2 = "Fight till Last Man"
                    End If
                    If i3 = 2 Then
                        myId = 75
                        rt2 = "Stubborn"
                    End If
                    If i3 = 3 Then
                        myId = 50
                        rt2 = "Regular"
                    End If
                    If i3 = 4 Then
                        myId = 25
                        rt2 = "Flexible"
                    End If
                    Dim st As Integer = myId

                    Dim reghere As Boolean = False
                    Dim artihere As Boolean = False

                    If game.Data.UnitObj(game.EditObj.UnitSelected).SODefendPercent = 100 - myId Then
                        reghere = True
                    End If

                    rt1 = st.ToString & "%"
                    rt2 = "Unit is fighting in '" & rt2 & "' mode. Retreat at " & myId.ToString & "% losses/retreats suffered."

                    rc = New Rectangle(tai, bai, 60, 20)

                    If reghere = True Then
                        DrawMod.DrawBlock(g, tai, bai, 60, 20, 80, 80, 80)

                        SOretr(i3) = AddSubPart(New PlainTextButtonPartClass(New Rectangle(rc.X, rc.Y, rc.Width, rc.Height), rt1, Color.WhiteSmoke, Color.White, rt2, OwnBitmap, rc.X, rc.Y), rc.X, rc.Y, rc.Width, rc.Height, 1)

                    Else
                        SOretr(i3) = AddSubPart(New PlainTextButtonPartClass(New Rectangle(rc.X, rc.Y, rc.Width, rc.Height), rt1, Color.LightGray, Color.WhiteSmoke, rt2, OwnBitmap, rc.X, rc.Y), rc.X, rc.Y, rc.Width, rc.Height, 1)

                    End If
                    bai += wid


                Next

            End If

        End If


        ' Hex view: landscape picture with any location, hex name and victory points, attack
        ' buttons, then three collapsible sections: hex stats, combat history and supply assets.
        If game.EditObj.rightSideBarMode = 3 Then

            Dim staffx As Integer = 10
            Dim staffy As Integer = 10

            Dim maximgw As Integer = 300
            Dim maximgh As Integer = 171
            Dim maxspaceleft As Integer = 200

            Dim ysquash As Integer = 40


            Dim imgy As Integer

            Dim ysquash2 As Integer = 0
            ' On screens 800 pixels high or less the picture is raised 32 pixels and clipped to
            ' 171 - 32 - 17 = 122 pixels.
            If game.ScreenHeight <= 800 Then
                ysquash2 = -32

                g.SetClip(New Rectangle(staffx, staffy, maximgw, maximgh + ysquash2 - 17))

            End If

            Dim closexfh As Integer = -5


            Dim myhexinfo As Integer
            Dim myhexinfo2 As Integer


            '---------- PICTURE --------------
            myhexinfo = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).LandscapeType


            ' The layers are drawn as in the unit view, without the unit sprite, and only when
            ' rule 845 is above 0.
            If game.Data.RuleVar(845) > 0.0 Then
                'Sky
                Dim placer As Integer = game.Data.LandscapeTypeObj(myhexinfo).NewGfxSkyEventPic
                Dim placerx As Integer = game.Data.LandscapeTypeObj(myhexinfo).NewGfxSkyX
                Dim placery As Integer = game.Data.LandscapeTypeObj(myhexinfo).NewGfxSkyY

                If placer > -1 Then
                    DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(game.Data.EventPicNr(placer)), New Rectangle(placerx * (420), (placery * 240) + (ysquash), CInt(420), CInt(200)), New Rectangle(staffx, staffy + ysquash2, maximgw, maximgh))
                End If


                'Background
                placer = game.Data.LandscapeTypeObj(myhexinfo).NewGfxBackgroundEventPic
                placerx = game.Data.LandscapeTypeObj(myhexinfo).NewGfxBackgroundX
                placery = game.Data.LandscapeTypeObj(myhexinfo).NewGfxBackgroundY

                If placer > -1 Then
                    DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(game.Data.EventPicNr(placer)), New Rectangle(placerx * (420), (placery * 240) + (ysquash), CInt(420), CInt(200)), New Rectangle(staffx, staffy + ysquash2, maximgw, maximgh))

                End If

                'Weather background
                placer = game.Data.LandscapeTypeObj(myhexinfo).NewGfxWeatherBackgroundEventPic
                placerx = game.Data.LandscapeTypeObj(myhexinfo).NewGfxWeatherBackgroundX
                placery = game.Data.LandscapeTypeObj(myhexinfo).NewGfxWeatherBackgroundY

                If placer > -1 Then
                    DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(game.Data.EventPicNr(placer)), New Rectangle(placerx * (420), (placery * 240) + (ysquash), CInt(420), CInt(200)), New Rectangle(staffx, staffy + ysquash2, maximgw, maximgh))

                End If


                'Foreground
                placer = game.Data.LandscapeTypeObj(myhexinfo).NewGfxForegroundEventPic
                placerx = game.Data.LandscapeTypeObj(myhexinfo).NewGfxForegroundX
                placery = game.Data.LandscapeTypeObj(myhexinfo).NewGfxForegroundY

                If placer > -1 Then
                    DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(game.Data.EventPicNr(placer)), New Rectangle(placerx * (420), (placery * 240) + (ysquash), CInt(420), CInt(200)), New Rectangle(staffx, staffy + ysquash2, maximgw, maximgh))

                End If

                'Weather foreground
                placer = game.Data.LandscapeTypeObj(myhexinfo).NewGfxWeatherForegroundEventPic
                placerx = game.Data.LandscapeTypeObj(myhexinfo).NewGfxWeatherForegroundX
                placery = game.Data.LandscapeTypeObj(myhexinfo).NewGfxWeatherForegroundY

                If placer > -1 Then
                    DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(game.Data.EventPicNr(placer)), New Rectangle(placerx * (420), (placery * 240) + (ysquash), CInt(420), CInt(200)), New Rectangle(staffx, staffy + ysquash2, maximgw, maximgh))

                End If

            End If

            g.ResetClip()

            rt1 = game.HandyFunctionsObj.GetLandscapeMouseOverText

            ' Tooltip region over the picture with landscape details; its height grows by the
            ' squash amount, so the raised picture stays covered.
            AddMouse(New Rectangle(staffx, staffy + ysquash2, maximgw, maximgh - ysquash2), "Detailed hex info", rt1)

            Dim lg As Integer = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location2
            Dim lt As Integer = -1

            If lg > -1 Then
                lt = game.Data.LocObj(lg).Type
            End If


            Dim showLoc As Boolean = True
            Dim noShowLoc As Boolean = True

            ' Location details are shown only for a hex the current regime owns. Otherwise
            ' noShowLoc replaces the figures with '?' and forces the plain location frame.
            If game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Regime = game.Data.Turn Then
                showLoc = True
                noShowLoc = False
            Else
                showLoc = False
                noShowLoc = True
            End If


            ' The small graphic is a strip of 128 by 96 frames selected by supply base mode; mode
            ' 2, for example, reads from x 256. Mode 1 with supply and fuel both full shows frame
            ' 0 instead.
            If lt > -1 Then
                Dim tempPlace As Integer = game.Data.LocTypeObj(lt).SmallGraphic
                Dim newPlace As Integer = game.Data.LocObj(lg).supplyBaseMode
                If newPlace = 1 Then
                    If game.Data.LocObj(lg).supply >= game.Data.LocTypeObj(lt).maxSupply Then
                        If game.Data.LocObj(lg).fuel >= game.Data.LocTypeObj(lt).maxFuel Then
                            newPlace = 0
                        End If
                    End If
                End If

                If noShowLoc = True Then
                    newPlace = 0
                End If


                ' Strip behind the location sprite and name, covering the picture's lower 62
                ' pixels.
                DrawMod.DrawBlock(g, staffx, staffy + maximgh - 0 - 60 - 2, 300, 62, 0, 0, 0, 100)

                DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(game.Data.SmallPicNr(tempPlace), 1), New Rectangle(128 * newPlace, 0, 128, 96), New Rectangle(staffx - 16, staffy + maximgh - 90, 128, 96))

                rt1 = game.Data.LocTypeObj(lt).Name

                Dim tff As Integer = 13
                DrawMod.DrawTextColouredBradatro(g, rt1, game.BradatroFont8, CInt(staffx - 16 + 108), CInt(staffy + maximgh - 82 + 40), Color.WhiteSmoke)

            End If

            DrawMod.DrawBlock(g, staffx, staffy + maximgh - 2, 300, 32, 0, 0, 0, 255)

            If game.ScreenHeight <= 800 Then

                ' In the squashed layout the frame is shorter and staffy moves up 42 pixels, so
                ' the header ends up at y 144 instead of 186.
                DrawMod.DrawDc4TroopFrame(OwnBitmap, BackBitmap, g, staffx - 1, staffy - 2, CInt(maximgw + 2), CInt(maximgh - 7 + ysquash2), 0, 0)

                staffy += ysquash2
                staffy -= 10
            Else
                DrawMod.DrawDc4TroopFrame(OwnBitmap, BackBitmap, g, staffx - 1, staffy - 2, CInt(maximgw + 2), CInt(maximgh + 2), 0, 0)
            End If

            staffy = staffy + maximgh + 5

            ' Hex name with a capitalised first letter; the ' (b)' and ' (c)' markers are removed.
            rt1 = game.HandyFunctionsObj.GetHexName(game.SelectX, game.SelectY, 0, True)

            rt1 = Left(rt1, 1).ToUpper & Mid(rt1, 2)

            If InStr(rt1, " (b)") > 0 Then
                rt1 = rt1.Replace(" (b)", "")
            End If

            If InStr(rt1, " (c)") > 0 Then
                rt1 = rt1.Replace(" (c)", "")
            End If

            Dim btsize As SizeF
            btsize = g.MeasureString(rt1, game.BradatroFont6)
            Dim vardr As Integer = CInt(btsize.Width)

            rt2 = game.SelectX.ToString & "," & game.SelectY.ToString

            btsize = g.MeasureString(rt2, game.BradatroFont8c)
            Dim vardr2 As Integer = CInt(btsize.Width)

            DrawMod.DrawTextColouredBradatro(g, rt1, game.BradatroFont6, CInt(staffx + 150 - (vardr + vardr2) / 2), staffy + 2, Color.WhiteSmoke)

            DrawMod.DrawTextColouredBradatro(g, rt2, game.BradatroFont8c, CInt(staffx + 150 - (vardr + vardr2) / 2 + vardr), staffy + 4, Color.LightGray)

            ' A hex with victory points shows the number at the left and an icon just after it,
            ' taken from frame 44 of the icon strip (x 1848).
            Dim izr As Integer = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).VP

            If izr > 0 Then
                Dim imgx As Integer = 44
                Dim pic As String = izr.ToString

                btsize = g.MeasureString(pic, game.BradatroFont6)
                vardr = CInt(btsize.Width)
                DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(game.DC4_ICONS), New Rectangle(imgx * 42, 0, 42, 32), New Rectangle(staffx + -6 + vardr, staffy - 2, 42, 32))
                DrawMod.DrawTextColouredBradatro(g, pic, game.BradatroFont6, CInt(staffx + 3), staffy - 0, Color.White)

            End If

            Dim pcntr As Boolean = False

            Dim xt As Integer = game.SelectX
            Dim yt As Integer = game.SelectY
            Dim ii As Integer


            If game.Data.MapObj(0).HexObj(xt, yt).Location2 > -1 Then
                If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(xt, yt).Location2).Type).isSupplyBase = True Then
                    pcntr = True
                End If
                If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(xt, yt).Location2).Type).isSupplySource = True Then
                    pcntr = True
                End If
            End If

            ' The owner's HQ sprite marks hexes that have a supply base or source, victory points,
            ' or a landscape with FuzzyOwnerAssured set.
            If pcntr = True Or game.Data.MapObj(0).HexObj(xt, yt).VP > 0 Or game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(xt, yt).LandscapeType).FuzzyOwnerAssured Then
                ii = game.Data.MapObj(0).HexObj(xt, yt).Regime
                DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.Data.RegimeObj(ii).HQSpriteNr), CInt(staffx + 265), staffy + 0)

            End If

            staffy += 24
            staffy += 3

            DrawMod.DrawBlock(g, staffx, staffy, 300, 32, 0, 0, 0, 255)

            ' Attack is enabled only with visible enemy units in the hex after round 0. Otherwise
            ' both reason strings say there is no enemy, or ask for a declaration of war when the
            ' relation to the hex owner is 1 or more.
            If game.HandyFunctionsObj.VisibleEnemyUnitsInHex(game.SelectX, game.SelectY, game.EditObj.MapSelected, game.Data.Turn, False, False, True) = True And game.Data.Round > 0 Then
                attackButtonId = 1
                artAttackButtonId = 1
            Else
                r = "No enemy unit in hex."
                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime > -1 Then
                    If game.Data.RegimeObj(game.Data.Turn).RegimeRel(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime) >= 1 Then
                        r = "Cannot attack. You need to declare war before you can attack"
                    End If
                End If
                rt2 = r
                rt1 = r
            End If


            ' The ranged attack is also enabled on any hex held by another regime at relation 0,
            ' even with no visible unit; the land attack is not.
            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime > -1 Then
                If game.Data.RegimeObj(game.Data.Turn).RegimeRel(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime) = 0 Then
                    If Not game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = game.Data.Turn Then
                        artAttackButtonId = 1
                    End If
                End If
            End If

            ' The supply layer disables both attacks with its own reason.
            If game.EditObj.LayerSupplyOn = True Then
                attackButtonId = 0
                artAttackButtonId = 0
                rt2 = "Impossible while in supply layer mode"
                rt1 = "Impossible while in supply layer mode"
            End If


            Dim mysx As Integer = CInt(Val(game.Data.RuleVar(458)))
            If mysx > 2 Then
                mysx = 2
            End If

            Dim maxxc As Integer = mysx * 33

            Dim kl2 As Integer = 0
            Dim kl3 As Integer = -18

            Dim ty As Integer = staffy + 2

            'ATTACK
            If attackButtonId > 0 Then
                ' Same slot layout as the unit view's buttons: enabled variants go into the plain
                ' fields and disabled ones into the fields ending in 2.
                kl2 += 1
                Dim nutste As Integer = 2
                attackButtonId = AddSubPart(New BradatroButtonFlexPartClass(game.BUTTONATTACK, "Attack", 0, "Do a Land Attack on this Hex", OwnBitmap, kl3 + (kl2 * 33), ty, nutste, 29 + maxxc, 29), kl3 + (kl2 * 33), ty, 29 + maxxc, 29, 1)
                kl2 += mysx
            Else
                kl2 += 1
                If game.EditObj.TutOrder > -1 Then
                    rt2 = ""
                End If
                attackButtonId2 = AddSubPart(New BradatroButtonFlexPartClass(game.BUTTONATTACK, "Attack", 1, rt2, OwnBitmap, kl3 + (kl2 * 33), ty, 2, 29 + maxxc, 29), kl3 + (kl2 * 33), ty, 29 + maxxc, 29, 0)
                kl2 += mysx
            End If

            ' With rule 953 non-zero no ranged button is created, and both ids are zeroed so no
            ' click can match them.
            If game.Data.RuleVar(953) = 0 Then
                'ART ATTACK
                If artAttackButtonId > 0 Then
                    kl2 += 1
                    artAttackButtonId = AddSubPart(New BradatroButtonFlexPartClass(game.BUTTONARTATTACK, "Ranged", 0, "Do an Artillery Barrage or Ranged Attack on this Hex", OwnBitmap, kl3 + (kl2 * 33), ty, 2, 29 + maxxc, 29), kl3 + (kl2 * 33), ty, 29 + maxxc, 29, 1)
                    kl2 += mysx
                Else
                    kl2 += 1
                    If game.EditObj.TutOrder > -1 Then
                        rt1 = ""
                    End If
                    artAttackButtonId2 = AddSubPart(New BradatroButtonFlexPartClass(game.BUTTONARTATTACK, "Ranged", 1, rt1, OwnBitmap, kl3 + (kl2 * 33), ty, 2, 29 + maxxc, 29), kl3 + (kl2 * 33), ty, 29 + maxxc, 29, 0)
                    kl2 += mysx
                End If
            Else
                artAttackButtonId = 0
                artAttackButtonId2 = 0
            End If

            staffy += 32
            staffy += 3

            DrawMod.DrawBlock(g, staffx, staffy, 300, 30, 0, 0, 0, 255)
            r = "Hex Stats"
            btsize = g.MeasureString(r, game.BradatroFont6)

            DrawMod.DrawTextColouredBradatro(g, r, game.BradatroFont6, CInt(staffx + 36), CInt(staffy + 6), Color.LightGray)

            If game.EditObj.Dc4_RightWindow_Expand1 = True Then

                expand1id = AddSubPart(New BradatroButtonPartClass(game.DC4_COLLAPSE1, 0, "Hide Hex Stats information", OwnBitmap, staffx + 4, staffy, 1, 29), staffx + 4, staffy, 29 + vardr, 29, 1)
            Else

                expand1id = AddSubPart(New BradatroButtonPartClass(game.DC4_COLLAPSE2, 0, "Show Hex Stats information", OwnBitmap, staffx + 4, staffy, 1, 29), staffx + 4, staffy, 29 + vardr, 29, 1)
            End If


            staffy += 30

            ' Seven rows of up to three label/value pairs each; a row whose strings stay empty
            ' just leaves a blank background, as the seventh does.
            If game.EditObj.Dc4_RightWindow_Expand1 = True Then
                Dim dx1 As Integer = 25
                Dim dx2 As Integer = 116
                Dim dx3 As Integer = 211

                For i As Integer = 1 To 7
                    staffy += 1
                    DrawMod.DrawBlock(g, staffx + 10, staffy, 290, 20, 0, 0, 0, 255)
                    rt1 = ""
                    rt2 = ""
                    rt3 = ""
                    rt4 = ""
                    rt5 = ""
                    rt6 = ""
                    r = ""
                    rt9 = ""
                    rt8 = ""
                    rt7 = ""
                    If i = 1 Then
                        rt1 = "Recon"
                        ' Recon row: effective recon, with a tooltip of raw values and two rule
                        ' thresholds; hide is rule 9 plus the landscape's hide points.
                        rt4 = game.HandyFunctionsObj.GetEffectiveRecon(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).MaxRecon).ToString
                        rt3 = "Effective recon: " & rt4 & vbNewLine & "Best raw recon points this turn: " & game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).MaxRecon.ToString & vbNewLine & "Current raw recon points: " & game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).ReconPts(game.Data.Turn).ToString
                        rt3 += vbNewLine & "Minimum effective recon to spot unit at hide 0: " & game.Data.RuleVar(55).ToString
                        rt3 += vbNewLine & "Effective recon needed for full info on unit at hide 0: " & game.Data.RuleVar(56).ToString


                        rt6 = "Hide"
                        rt7 = (Val(game.Data.RuleVar(9)) + game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(xt, yt).LandscapeType).HidePts).ToString


                        rt2 = "Obstruct"
                        rt5 = game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(xt, yt).LandscapeType).Obstruction.ToString
                    End If
                    If i = 2 Then
                        rt1 = "Height"
                        rt4 = Trim(Str(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).HeightLevel))
                        rt6 = "Best Los"
                        rt7 = Trim(Str(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).MaxLos))

                        ' ZOC penalty: for each hostile regime with ZOC in the hex, rule 323
                        ' counts if visible enemy units are in or around the hex. The maximum is
                        ' kept, so the figure is either 0 or that rule value. The best enemy ZOC
                        ' appears in the tooltip only without fog of war.
                        Dim maxlos As Integer = 0
                        Dim eff As Integer = 0
                        Dim zmax As Integer = 0
                        For j As Integer = 0 To game.Data.RegimeCounter
                            Dim tempa As Integer = 0
                            If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, j) = True Then
                                If game.Data.MapObj(0).HexObj(xt, yt).ZocPts(j) > 0 Then

                                    If game.Data.MapObj(0).HexObj(xt, yt).ZocPts(j) > zmax Then
                                        zmax = game.Data.MapObj(0).HexObj(xt, yt).ZocPts(j)
                                    End If

                                    If game.HandyFunctionsObj.VisibleEnemyUnitsInOrAroundHEx(xt, yt, 0, game.Data.Turn, False, False, False) = True Then
                                        tempa += game.Data.RuleVar(323)
                                    End If
                                End If
                            End If
                            If tempa > maxlos Then
                                maxlos = tempa
                            End If
                        Next
                        rt2 = "Zoc Pen."
                        rt5 = maxlos.ToString

                        If game.Data.FOWOn = True Then
                            rt9 = "Best enemy ZOC: ?" & vbNewLine & "Your ZOC: " & game.Data.MapObj(0).HexObj(xt, yt).ZocPts(game.Data.Turn).ToString

                        Else
                            rt9 = "Best enemy ZOC: " & zmax.ToString & vbNewLine & "Your ZOC: " & game.Data.MapObj(0).HexObj(xt, yt).ZocPts(game.Data.Turn).ToString
                        End If
                    End If

                    If i = 3 Then
                        rt1 = "Battle AP"
                        rt4 = Trim(Str(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).BattlePenalty(game.Data.Turn)))

                        rt6 = "Prev Att."
                        rt7 = Trim(Str(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).BattleStack(game.Data.Turn)))

                        rt2 = "Prev Art."
                        rt5 = Trim(Str(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).BattleStackArt(game.Data.Turn)))

                    End If

                    ' Under fog of war, stack points become '?' for a non-allied hex or a
                    ' non-allied selected unit. The sum of what GetStackWithFOW reveals for each
                    ' unit in the hex then replaces '?' when it is positive.
                    If i = 4 Then

                        r = Trim(Str(game.HandyFunctionsObj.GetHexStackPts(xt, yt, game.EditObj.MapSelected)))

                        If game.Data.FOWOn = True Then
                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime > -1 Then
                                If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime, game.Data.Turn, False) = False Then
                                    r = "?"
                                End If
                            End If
                            If game.EditObj.UnitSelected > -1 Then
                                If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(game.EditObj.UnitSelected).Regime, game.Data.Turn, False) = False Then
                                    r = "?"

                                End If
                            End If

                        End If


                        If r = "?" Then
                            Dim foundstack As Integer = 0
                            For jf As Integer = 0 To game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).UnitCounter
                                Dim uf As Integer = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).UnitList(jf)

                                foundstack += game.HandyFunctionsObj.GetStackWithFOW(uf, game.Data.Turn, False)
                            Next
                            If foundstack > 0 Then
                                r = foundstack.ToString

                            End If
                        End If


                        rt1 = "Tot.Stack"
                        rt4 = r
                    End If

                    ' The location name comes from the hex's Location, while the picture and the
                    ' supply section use Location2.
                    If i = 5 Then

                        rt1 = "Location"
                        rt4 = "None"
                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location > -1 Then
                            Dim lg2 As Integer = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location
                            Dim lt2 As Integer = game.Data.LocObj(lg2).Type

                            rt4 = game.Data.LocTypeObj(lt2).Name

                        End If

                        rt6 = ""
                        rt7 = ""

                        rt2 = ""
                        rt5 = ""

                    End If

                    ' Structure shown as current/ideal; without a location the labels are cleared
                    ' and the row stays blank.
                    If i = 6 Then

                        rt1 = "Struc.Pts"
                        rt4 = "n/a"
                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location > -1 Then
                            Dim lg2 As Integer = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location
                            Dim lt2 As Integer = game.Data.LocObj(lg2).Type

                            rt4 = game.Data.LocObj(lg2).StructuralPts.ToString & "/" & game.Data.LocTypeObj(lt2).StructuralPts.ToString

                        Else
                            rt1 = ""
                            rt4 = ""

                        End If

                    End If

                    ' The first pair is drawn when its label is non-empty, the other two only when
                    ' their label is longer than one character; each value sits 3 pixels after its
                    ' label. Tooltips use rt3 for the first pair and rt9 for the third, each 91
                    ' pixels wide (dx2 - dx1).
                    If rt1.Length > 0 Then

                        btsize = g.MeasureString(rt1, game.BradatroFont8c)
                        vardr = CInt(btsize.Width)

                        DrawMod.DrawTextColouredBradatro(g, rt1, game.BradatroFont8c, dx1, CInt(staffy + 3), Color.LightGray)
                        DrawMod.DrawTextColouredBradatro(g, rt4, game.BradatroFont8b, dx1 + vardr + 3, CInt(staffy + 2), Color.WhiteSmoke)

                        If rt3.Length > 1 Then
                            AddMouse(New Rectangle(dx1, staffy, dx2 - dx1, 21), rt1, rt3)
                        End If


                    End If

                    If rt6.Length > 1 Then

                        btsize = g.MeasureString(rt6, game.BradatroFont8c)
                        vardr = CInt(btsize.Width)

                        DrawMod.DrawTextColouredBradatro(g, rt6, game.BradatroFont8c, dx2, CInt(staffy + 3), Color.LightGray)
                        DrawMod.DrawTextColouredBradatro(g, rt7, game.BradatroFont8b, dx2 + vardr + 3, CInt(staffy + 2), Color.WhiteSmoke)

                    End If

                    If rt2.Length > 1 Then

                        btsize = g.MeasureString(rt2, game.BradatroFont8c)
                        vardr = CInt(btsize.Width)

                        DrawMod.DrawTextColouredBradatro(g, rt2, game.BradatroFont8c, dx3, CInt(staffy + 3), Color.LightGray)
                        DrawMod.DrawTextColouredBradatro(g, rt5, game.BradatroFont8b, dx3 + vardr + 3, CInt(staffy + 2), Color.WhiteSmoke)
                        If rt9.Length > 1 Then
                            AddMouse(New Rectangle(dx3, staffy, dx2 - dx1, 21), rt2, rt9)
                        End If

                    End If

                    staffy += 20
                Next
                staffy += 1
            End If


            staffy += 3

            DrawMod.DrawBlock(g, staffx, staffy, 300, 30, 0, 0, 0, 255)
            r = "Hex Combat History"
            btsize = g.MeasureString(r, game.BradatroFont6)

            DrawMod.DrawTextColouredBradatro(g, r, game.BradatroFont6, CInt(staffx + 36), CInt(staffy + 6), Color.LightGray)

            If game.EditObj.Dc4_RightWindow_Expand2 = True Then

                expand2id = AddSubPart(New BradatroButtonPartClass(game.DC4_COLLAPSE1, 0, "Hide Hex Stats information", OwnBitmap, staffx + 4, staffy, 1, 29), staffx + 4, staffy, 29 + vardr, 29, 1)
            Else

                expand2id = AddSubPart(New BradatroButtonPartClass(game.DC4_COLLAPSE2, 0, "Show Hex Stats information", OwnBitmap, staffx + 4, staffy, 1, 29), staffx + 4, staffy, 29 + vardr, 29, 1)
            End If


            staffy += 30

            If game.EditObj.Dc4_RightWindow_Expand2 = True Then

                ' Draws up to seven events from the lists built at the start of dostuff. Each icon
                ' is drawn twice: first frame 0, tinted with the regime colour (components divided
                ' by 255), then the event's frame 4 or 5 on top.
                For i As Integer = 0 To rows.Counter

                    If i <= 6 Then
                        staffy += 1

                        DrawMod.DrawBlock(g, staffx + 10, staffy, 290, 20, 0, 0, 0, 255)

                        Dim rd As Integer = game.Data.RegimeObj(ord.Data1(i)).Red
                        Dim gr As Integer = game.Data.RegimeObj(ord.Data1(i)).Green
                        Dim bl As Integer = game.Data.RegimeObj(ord.Data1(i)).Blue
                        Dim imgw2 As Integer = 24
                        Dim imgh2 As Integer = 24

                        Dim imgx As Integer = 0
                        DrawMod.DrawSimplePart2ColouredNew(g, BitmapStore.GetBitmap(game.FIRELISTICONS, 1), New Rectangle(imgx * imgw2, 0, CInt(imgw2), CInt(imgh2)), New Rectangle(staffx + 13, staffy, CInt(imgw2 - 4), CInt(imgh2 - 4)), rd / 255, gr / 255, bl / 255, 1)

                        imgx = ord.Id(i)
                        r = rows.Id(i)
                        DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(game.FIRELISTICONS, 1), New Rectangle(imgx * imgw2, 0, CInt(imgw2), CInt(imgh2)), New Rectangle(staffx + 13, staffy, CInt(imgw2 - 4), CInt(imgh2 - 4)))

                        DrawMod.DrawTextColouredBradatro(g, r, game.BradatroFont8c, staffx + 35, CInt(staffy + 3), Color.LightGray)

                        staffy += 20
                    End If


                Next

                ' Pad rows after the events. An empty list has Counter -1, so the first pad row
                ' has index -1 and shows 'None'.
                For i As Integer = rows.Counter To 6
                    staffy += 1
                    DrawMod.DrawBlock(g, staffx + 10, staffy, 290, 20, 0, 0, 0, 255)

                    If i = -1 Then
                        rt1 = "None"
                        DrawMod.DrawTextColouredBradatro(g, rt1, game.BradatroFont8c, staffx + 35, CInt(staffy + 3), Color.LightGray)
                    End If


                    staffy += 20
                Next
                staffy += 1
            End If

            staffy += 3

            DrawMod.DrawBlock(g, staffx, staffy, 300, 30, 0, 0, 0, 255)
            r = "Hex Supply Assets"
            ' The header shows the location type's name when the hex has a location.
            If lt > -1 Then
                r = game.Data.LocTypeObj(lt).Name

            End If
            btsize = g.MeasureString(r, game.BradatroFont6)


            DrawMod.DrawTextColouredBradatro(g, r, game.BradatroFont6, CInt(staffx + 36), CInt(staffy + 6), Color.LightGray)

            If game.EditObj.Dc4_RightWindow_Expand3 = True Then

                expand3id = AddSubPart(New BradatroButtonPartClass(game.DC4_COLLAPSE1, 0, "Hide Hex Stats information", OwnBitmap, staffx + 4, staffy, 1, 29), staffx + 4, staffy, 29 + vardr, 29, 1)
            Else

                expand3id = AddSubPart(New BradatroButtonPartClass(game.DC4_COLLAPSE2, 0, "Show Hex Stats information", OwnBitmap, staffx + 4, staffy, 1, 29), staffx + 4, staffy, 29 + vardr, 29, 1)
            End If


            staffy += 30

            If game.EditObj.Dc4_RightWindow_Expand3 = True Then

                staffy += 1

                If lt < 0 Then
                    DrawMod.DrawBlock(g, staffx + 10, staffy, 290, 20, 0, 0, 0, 255)
                    rt1 = "None"
                    DrawMod.DrawTextColouredBradatro(g, rt1, game.BradatroFont8c, staffx + 35, CInt(staffy + 3), Color.LightGray)
                    staffy += 20
                End If

                If lt > -1 And lg > -1 Then

                    ' Mode buttons appear only for a supply base on a hex the current regime owns:
                    ' five 59-wide slots from x 19 (19, 78, 137 and so on). The current mode is
                    ' drawn highlighted without a sub-part, so it cannot be clicked, and with a
                    ' fixed mode no mode gets a sub-part. Only the other modes become SOmode
                    ' buttons.
                    If game.Data.LocTypeObj(lt).isSupplyBase = True And game.Data.MapObj(0).HexObj(game.Data.LocObj(lg).X, game.Data.LocObj(lg).Y).Regime = game.Data.Turn Then
                        DrawMod.DrawBlock(g, staffx + 10, staffy, 290, 40, 0, 0, 0, 255)

                        For i As Integer = 1 To 5
                            Dim reghere As Boolean = False
                            Dim artihere As Boolean = False

                            If i = game.Data.LocObj(lg).supplyBaseMode Then
                                reghere = True
                            End If

                            rt1 = ""
                            rt3 = ""

                            If i = 1 Then
                                rt1 = "Regular"
                            End If
                            If i = 2 Then
                                rt1 = "Build-Up"
                            End If
                            If i = 3 Then
                                rt1 = "Deplete"
                            End If
                            If i = 4 Then
                                rt1 = "Evacuate"
                            End If
                            If i = 5 Then
                                rt1 = "Destroy"
                            End If

                            If game.Data.LocObj(lg).supplyBaseFixed > 0 And i = game.Data.LocObj(lg).supplyBaseMode Then
                                rt4 = "FIXED"
                            End If


                            If game.Data.LocObj(lg).supplyBaseFixed > 0 Then
                                artihere = True
                            End If


                            If i = 1 Then
                                rt2 = "The Supply Base functions as a Logistical Node. It will NOT request any missing Supply or Fuel."
                            End If
                            If i = 2 Then
                                rt2 = "The Supply Base functions as a Logistical Node. It will request any missing Supply or Fuel."
                            End If
                            If i = 3 Then
                                rt2 = "The Supply Base has not Logistical function. Its Supply and Fuel will be used by your Units."
                            End If
                            If i = 4 Then
                                rt2 = "The Supply Base has not Logistical function. Its Supply and Fuel will be transferred back to high command HQs."
                            End If
                            If i = 5 Then
                                rt2 = "The Supply Base has not Logistical function. Its Supply and Fuel will be destroyed."
                            End If
                            If artihere = True Then
                                rt2 += vbNewLine & "This mode is FIXED for this scenario. This means you cannot change the mode."
                            End If

                            Dim rc As Rectangle
                            rc = New Rectangle
                            rc = New Rectangle(staffx + (i * 59) - 50, staffy + 10, 59, 20)

                            If reghere = True Then
                                If artihere = True Then
                                    DrawMod.DrawBlock(g, rc.X, rc.Y, rc.Width, rc.Height, 80, 160, 80)
                                    DrawMod.DrawRectangle(g, rc.X, rc.Y, rc.Width, rc.Height, 80, 255, 80, 255, 1)
                                Else
                                    DrawMod.DrawBlock(g, rc.X, rc.Y, rc.Width, rc.Height, 80, 80, 80)

                                End If
                                DrawMod.DrawBlock(g, rc.X, rc.Y, rc.Width, rc.Height, 80, 80, 80)


                                DrawMod.DrawTextColouredBradatroCenter(g, rt1, DrawMod.TGame.BradatroFont8c, CInt(rc.Width / 2) + rc.X, rc.Y + 2, Color.White)

                            Else
                                If artihere = True Then
                                    DrawMod.DrawTextColouredBradatroCenter(g, rt1, DrawMod.TGame.BradatroFont8c, CInt(rc.Width / 2) + rc.X, rc.Y + 2, Color.LightGray)
                                Else
                                    SOmode(i) = AddSubPart(New PlainTextButtonPartClass(New Rectangle(rc.X, rc.Y, rc.Width, rc.Height), rt1, Color.LightGray, Color.WhiteSmoke, rt2, OwnBitmap, rc.X, rc.Y), rc.X, rc.Y, rc.Width, rc.Height, 1)

                                End If
                            End If

                        Next
                        staffy += 40
                        staffy += 1
                    End If


                    ' Five rows of two pairs each: structure and logistics, supply and fuel stock,
                    ' supply and fuel received, amounts sent to units, and amounts evacuated.
                    ' Every figure becomes '?' on a hex the current regime does not own.
                    Dim dx1 As Integer = 25
                    Dim dx2 As Integer = 160

                    For i As Integer = 1 To 5
                        staffy += 1
                        DrawMod.DrawBlock(g, staffx + 10, staffy, 290, 20, 0, 0, 0, 255)
                        rt1 = ""
                        rt2 = ""
                        r = ""
                        rt9 = ""
                        rt8 = ""
                        rt7 = ""

                        If i = 1 Then

                            Dim aac As String
                            Dim bac As String
                            Dim bbc As String
                            ' Structure percent: 50 of 100 points reads 50%.
                            aac = CStr(game.Data.LocObj(lg).StructuralPts)
                            bac = CStr(game.Data.LocTypeObj(lt).StructuralPts)
                            Dim tempsk As Integer = CInt(100 * game.Data.LocObj(lg).StructuralPts / (game.Data.LocTypeObj(lt).StructuralPts))
                            bbc = tempsk.ToString & "%"

                            If noShowLoc = True Then
                                aac = "?"
                                bac = "?"
                                bbc = "?"
                            End If

                            rt3 = "This Supply Dump has " & aac & " of its ideal " & bac & " Structural points."

                            rt1 = "Struc.Pts"
                            rt4 = bbc

                            ' A type that stores no fuel or supply counts as full, as the stock
                            ' checks do.
                            aac = "100"
                            If game.Data.LocTypeObj(lt).maxFuel > 0 Then
                                aac = CStr(CInt(100 * game.Data.LocObj(lg).fuel / (game.Data.LocTypeObj(lt).maxFuel)))
                            End If
                            aac = aac & "%"
                            bac = "100"
                            If game.Data.LocTypeObj(lt).maxSupply > 0 Then
                                bac = CStr(CInt(100 * game.Data.LocObj(lg).supply / (game.Data.LocTypeObj(lt).maxSupply)))
                            End If
                            bac = bac & "%"
                            bbc = CStr(CInt(100 * game.Data.LocObj(lg).StructuralPts / (game.Data.LocTypeObj(lt).StructuralPts)))
                            bbc = bbc & "%"

                            ' The logistics bonus is the type's Logistical value scaled by
                            ' structure: Logistical 10 at 50 of 100 structural points gives +5.
                            Dim tempsk2 As String = "+"
                            tempsk2 = tempsk2 & CStr(CInt(game.Data.LocTypeObj(lt).Logistical * game.Data.LocObj(lg).StructuralPts / (game.Data.LocTypeObj(lt).StructuralPts)))
                            rt7 = tempsk2
                            rt8 = CStr(game.Data.LocTypeObj(lt).Logistical) & " AP"

                            If noShowLoc = True Then
                                aac = "?"
                                bac = "?"
                                rt7 = "?"
                                rt8 = "?"
                            End If

                            rt6 = "This Supply Dump gives " & rt7 & " of its ideal +" & rt8 & " AP of Logistical Bonus. This is because the base has " & bac & " Supply reserves and " & aac & " Fuel reserves. Structural Points are at " & bbc & "."

                            rt2 = "Logistics"
                            rt5 = rt7
                        End If

                        If i = 2 Then

                            Dim aac As String
                            Dim bac As String

                            aac = CStr(game.Data.LocObj(lg).supply)
                            bac = CStr(game.Data.LocTypeObj(lt).maxSupply)

                            If noShowLoc = True Then
                                aac = "?"
                                bac = "?"
                            End If


                            rt1 = "Supply Pts"
                            rt4 = aac
                            rt3 = "This Supply Dump has " & r & " of its ideal " & rt2 & " Supply Point reserves."

                            aac = CStr(game.Data.LocObj(lg).fuel)
                            bac = CStr(game.Data.LocTypeObj(lt).maxFuel)

                            If noShowLoc = True Then
                                aac = "?"
                                bac = "?"
                            End If

                            rt2 = "Fuel Pts"
                            rt5 = aac
                            rt6 = "This Supply Dump has " & r & " of its ideal " & rt2 & " Fuel Point reserves."
                        End If
                        If i = 3 Then

                            Dim aac As String
                            Dim bac As String

                            aac = CStr(game.Data.LocObj(lg).supplyIn)
                            bac = CStr(game.Data.LocObj(lg).supplyReq)

                            If noShowLoc = True Then
                                aac = "?"
                                bac = "?"
                            End If

                            rt1 = "Supply In"
                            rt4 = aac
                            rt3 = "This Supply Dump got " & aac & " of its requested " & bac & " Supply Points."

                            aac = CStr(game.Data.LocObj(lg).fuelIn)
                            bac = CStr(game.Data.LocObj(lg).fuelReq)

                            If noShowLoc = True Then
                                aac = "?"
                                bac = "?"
                            End If

                            rt2 = "Fuel In"
                            rt5 = aac
                            rt6 = "This Supply Dump got " & aac & " of its requested " & bac & " Fuel Points."
                        End If
                        If i = 4 Then

                            Dim aac As String
                            Dim bac As String
                            aac = CStr(game.Data.LocObj(lg).supplyOutUnits)

                            If noShowLoc = True Then
                                aac = "?"
                                bac = "?"
                            End If


                            rt1 = "Sup > Units"
                            rt4 = aac
                            rt3 = "This Supply Dump sent " & aac & " of Supply Points to Units."

                            aac = CStr(game.Data.LocObj(lg).fuelOutUnits)

                            If noShowLoc = True Then
                                aac = "?"
                                bac = "?"
                            End If

                            rt2 = "Fuel > Units"
                            rt5 = aac
                            rt6 = "This Supply Dump sent " & aac & " of Fuel Points to Units."
                        End If
                        If i = 5 Then

                            Dim aac As String
                            Dim bac As String
                            aac = CStr(game.Data.LocObj(lg).supplyEvacuated)

                            If noShowLoc = True Then
                                aac = "?"
                                bac = "?"
                            End If

                            rt1 = "Supply evac."
                            rt4 = aac
                            rt3 = "This Supply Dump evacuated " & aac & " of Supply Points."

                            aac = CStr(game.Data.LocObj(lg).fuelEvacuated)

                            If noShowLoc = True Then
                                aac = "?"
                                bac = "?"
                            End If


                            rt2 = "Fuel ecac."
                            rt5 = aac
                            rt6 = "This Supply Dump evacuated " & aac & " of Fuel Points."
                        End If

                        ' Each pair's value starts 3 pixels after its label; the first pair sits
                        ' at dx1 (25) and the second at dx2 (160).
                        If rt1.Length > 0 Then

                            btsize = g.MeasureString(rt1, game.BradatroFont8c)
                            vardr = CInt(btsize.Width)

                            DrawMod.DrawTextColouredBradatro(g, rt1, game.BradatroFont8c, dx1, CInt(staffy + 3), Color.LightGray)
                            DrawMod.DrawTextColouredBradatro(g, rt4, game.BradatroFont8b, dx1 + vardr + 3, CInt(staffy + 2), Color.WhiteSmoke)

                        End If

                        If rt2.Length > 0 Then

                            btsize = g.MeasureString(rt2, game.BradatroFont8c)
                            vardr = CInt(btsize.Width)

                            DrawMod.DrawTextColouredBradatro(g, rt2, game.BradatroFont8c, dx2, CInt(staffy + 3), Color.LightGray)
                            DrawMod.DrawTextColouredBradatro(g, rt5, game.BradatroFont8b, dx2 + vardr + 3, CInt(staffy + 2), Color.WhiteSmoke)

                        End If

                        staffy += 20
                    Next
                    staffy += 1
                End If

            End If


        End If


        ' Releases the Graphics object created for this redraw.
        If IsNothing(g) = False Then
            g.Dispose()
            g = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Finds the tooltip for a point. Mouse regions are searched last-added first, then sub-parts
    ''' last-added first, so later and overlapping items win, and any mouse region takes precedence
    ''' over a sub-part. A region with MouseData above 0 marks the tip as a button tip, and text
    ''' containing 'MX-ENTR' gets '&lt;FIXEDSYS&gt;' appended to its title.
    ''' </summary>
    Public Overrides Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)


        For i As Integer = MouseCounter To 0 Step -1
            If x > MouseRect(i).X And x < MouseRect(i).X + MouseRect(i).Width Then
                If y > MouseRect(i).Y And y < MouseRect(i).Y + MouseRect(i).Height Then
                    If MouseData(i) > 0 Then
                        game.EditObj.TipButton = True
                    End If

                    game.EditObj.TipTitle = MouseTitle(i)
                    game.EditObj.TipText = MouseText(i)

                    If InStr(game.EditObj.TipText, "MX-ENTR") > 0 Then
                        game.EditObj.TipTitle += "<FIXEDSYS>"
                    End If
                    Return
                End If
            End If
        Next

        ' Each sub-part is first asked for its own tooltip. If it did not set TipButton, its
        ' Descript is used when non-empty; otherwise the search continues with the sub-parts below
        ' it.
        If SubPartCounter > -1 Then
            For i As Integer = SubPartCounter To 0 Step -1
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                    If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then

                        game.EditObj.TipButton = False
                        SubPartList(i).HandleToolTip(x - SubPartX(i), y - SubPartY(i))
                        If game.EditObj.TipButton = True Then
                            Return
                        End If


                        If SubPartList(i).Descript > "" Then
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = ""
                            game.EditObj.TipText = SubPartList(i).Descript
                            Return
                        End If
                    End If
                End If
            Next
        End If


    End Sub

    ''' <summary>
    ''' Return delegate for popups opened from this panel. It restores a selection that was swapped
    ''' for an HQ and starts the battle sequence for an attack or ranged order that got units.
    ''' Otherwise it resets the order, reselects the ordering unit, clears the target and area
    ''' fields and redraws.
    ''' </summary>
    Public Sub PopUpRefresh()

        If cacheUnitSelected > -1 Then
            game.EditObj.UnitSelected = cacheUnitSelected
            cacheUnitSelected = -1
        End If

        ' Order type 2 (land attack) or 11 (ranged): with units chosen, the battle timer is armed
        ' to fire one second from now and the method returns without redrawing; with no units the
        ' order is dropped.
        If game.EditObj.OrderType = 2 Then
            If game.EditObj.TempUnitList.Counter > -1 Then
                game.EditObj.BattleTimerActive = True
                game.EditObj.BattleTimerInterceptFire = False
                game.EditObj.BattleAnimNr = 0

                'Calculate new timer
                game.EditObj.BattleTimer = System.DateTime.Now + New TimeSpan(0, 0, 0, 0, 1000)
                Return
            Else
                game.EditObj.TempUnitList = New UnitList
                game.EditObj.OrderType = 0
            End If
        End If

        If game.EditObj.OrderType = 11 Then
            If game.EditObj.TempUnitList.Counter > -1 Then
                game.EditObj.BattleTimerActive = True
                game.EditObj.BattleTimerInterceptFire = False
                game.EditObj.BattleAnimNr = 0
                'Calculate new timer
                game.EditObj.BattleTimer = System.DateTime.Now + New TimeSpan(0, 0, 0, 0, 1000)
                Return
            Else
                game.EditObj.TempUnitList = New UnitList
                game.EditObj.OrderType = 0
            End If
        End If


        ' The selection moves to the unit that gave the order and to its hex; with no order unit
        ' the order type is reset.
        If game.EditObj.OrderUnit > -1 Then
            game.EditObj.UnitSelected = game.EditObj.OrderUnit
            game.SelectX = game.Data.UnitObj(game.EditObj.UnitSelected).X
            game.SelectY = game.Data.UnitObj(game.EditObj.UnitSelected).Y
        Else
            game.EditObj.OrderType = 0
        End If

        game.EditObj.TargetX = -1
        game.EditObj.TargetY = -1

        game.EditObj.AreaSlot = -1
        game.EditObj.AreaX = -1
        game.EditObj.AreaY = -1
        game.EditObj.AreaMap = -1
        game.EditObj.AreaValue = -1

        ' Rule 701 at 1 or more flags the return from a popup.
        If game.Data.RuleVar(701) >= 1.0 Then
            game.EditObj.udsReturnFromPopup = True
        End If
        DoRefresh()
    End Sub

    ''' <summary>
    ''' Click dispatch; tutorials block all clicks. Sub-parts are checked first in the order added,
    ''' and only those with SubPartOverlay above 0. Standing-order slots are matched before the
    ''' header and order buttons. Mouse regions follow, last first, for the portrait (50) and hand
    ''' cards (5000 plus index). Each successful action redraws or opens a popup and returns at
    ''' once.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass

        Dim tcr As New WindowReturnClass

        If game.EditObj.TutOrder > -1 Then
            Return tcr
        End If

        If SubPartCounter > -1 Then
            For i As Integer = 0 To SubPartCounter
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                    If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                        If SubPartOverlay(i) > 0 Then

                            ' j runs over slots 1 to 6 of every standing-order array, in the same
                            ' slot order that dostuff used when creating them.
                            For j As Integer = 1 To 6

                                'MODE ALTERER
                                If SOmode(j) = SubPartID(i) Then
                                    Dim loc As Integer
                                    Dim lot As Integer

                                    ' Mode change for the supply base in the selected hex: modes 1
                                    ' and 2 restore StructuralPts to their value at turn start,
                                    ' and modes 3 to 5 set them to 0. Ownership is not checked
                                    ' again here, because dostuff only creates these buttons for
                                    ' an owned supply base.
                                    loc = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location2
                                    lot = game.Data.LocObj(loc).Type

                                    If j = 1 Then
                                        game.Data.LocObj(loc).supplyBaseMode = 1
                                        game.Data.LocObj(loc).StructuralPts = game.Data.LocObj(loc).startTurnStructuralPts
                                    End If

                                    If j = 2 Then
                                        game.Data.LocObj(loc).supplyBaseMode = 2
                                        game.Data.LocObj(loc).StructuralPts = game.Data.LocObj(loc).startTurnStructuralPts
                                    End If

                                    If j = 3 Then
                                        game.Data.LocObj(loc).supplyBaseMode = 3
                                        game.Data.LocObj(loc).StructuralPts = 0
                                    End If

                                    If j = 4 Then
                                        game.Data.LocObj(loc).supplyBaseMode = 4
                                        game.Data.LocObj(loc).StructuralPts = 0
                                    End If

                                    If j = 5 Then
                                        game.Data.LocObj(loc).supplyBaseMode = 5
                                        game.Data.LocObj(loc).StructuralPts = 0
                                    End If


                                    dostuff()
                                    tcr.SetFlag(True)
                                    Return tcr
                                End If


                                'REPLACER
                                If SOrepl(j) = SubPartID(i) Then
                                    ' Replacement orders change only in round 0 or for the current
                                    ' regime's unit, and the loop finds the selected unit by
                                    ' index. Slot values match the buttons: 1 gives 999, 2 gives
                                    ' 100, 3 gives 75, 4 gives 50, 5 gives 25 and 6 gives 0.
                                    If game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(game.EditObj.UnitSelected).Regime Then
                                        For ii As Integer = 0 To game.Data.UnitCounter
                                            If ii = game.EditObj.UnitSelected Then

                                                If game.Data.Round = 0 Or game.Data.UnitObj(ii).Regime = game.Data.Turn Then
                                                    If j = 2 Then
                                                        game.Data.UnitObj(ii).SOReplacementPercent = 100
                                                    ElseIf j = 6 Then
                                                        game.Data.UnitObj(ii).SOReplacementPercent = 0
                                                    ElseIf j = 5 Then
                                                        game.Data.UnitObj(ii).SOReplacementPercent = 25
                                                    ElseIf j = 4 Then
                                                        game.Data.UnitObj(ii).SOReplacementPercent = 50
                                                    ElseIf j = 1 Then
                                                        game.Data.UnitObj(ii).SOReplacementPercent = 999
                                                    Else
                                                        game.Data.UnitObj(ii).SOReplacementPercent = 75
                                                    End If
                                                End If

                                            End If
                                        Next
                                        dostuff()
                                        tcr.SetFlag(True)
                                        Return tcr
                                    End If
                                End If


                                'RETREAT
                                If SOretr(j) = SubPartID(i) Then

                                    ' Retreat slots write 100 minus the button's percent: slot 1
                                    ' gives 0, slot 2 gives 25, slot 3 gives 50 and slot 4 gives
                                    ' 75.
                                    For ii As Integer = 0 To game.Data.UnitCounter
                                        If ii = game.EditObj.UnitSelected Then
                                            If game.Data.Round = 0 Or game.Data.UnitObj(ii).Regime = game.Data.Turn Then
                                                If j = 2 Then
                                                    game.Data.UnitObj(ii).SODefendPercent = 25
                                                ElseIf j = 3 Then
                                                    game.Data.UnitObj(ii).SODefendPercent = 50
                                                ElseIf j = 4 Then
                                                    game.Data.UnitObj(ii).SODefendPercent = 75
                                                ElseIf j = 1 Then
                                                    game.Data.UnitObj(ii).SODefendPercent = 0
                                                End If
                                            End If
                                        End If
                                    Next

                                    ' The selected unit's SODefendPercent is then copied to every
                                    ' unit that IsUnitInHQChain reports for it, so linked units
                                    ' share one retreat setting.
                                    For ii As Integer = 0 To game.Data.UnitCounter

                                        If game.HandyFunctionsObj.IsUnitInHQChain(ii, game.EditObj.UnitSelected) = True Then

                                            game.Data.UnitObj(ii).SODefendPercent = game.Data.UnitObj(game.EditObj.UnitSelected).SODefendPercent
                                        End If
                                    Next
                                    dostuff()
                                    tcr.SetFlag(True)
                                    Return tcr

                                End If


                                'SUPPLY PERC REQ
                                If SOsup(j) = SubPartID(i) Then
                                    ' Supply request: an HQ is set directly; other units only in
                                    ' round 0 or when they belong to the current regime. Slot 1
                                    ' gives 100, slot 2 gives 75 and slot 3 gives 50.
                                    If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ Then
                                        If j = 2 Then
                                            game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = 75
                                        ElseIf j = 1 Then
                                            game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = 100
                                        Else
                                            game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = 50
                                        End If

                                    Else
                                        For ii As Integer = 0 To game.Data.UnitCounter
                                            If ii = game.EditObj.UnitSelected Then
                                                If game.Data.Round = 0 Or game.Data.UnitObj(ii).Regime = game.Data.Turn Then
                                                    If j = 2 Then
                                                        game.Data.UnitObj(ii).SOSupReqPercent = 75
                                                    ElseIf j = 1 Then
                                                        game.Data.UnitObj(ii).SOSupReqPercent = 100
                                                    Else

                                                        game.Data.UnitObj(ii).SOSupReqPercent = 50
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If
                                    dostuff()
                                    tcr.SetFlag(True)
                                    Return tcr
                                End If

                                'INTERCEPT
                                If SOintercept(j) = SubPartID(i) Then

                                    ' Intercept fire: slot 1 gives 100, 2 gives 66, 3 gives 33 and
                                    ' 4 gives 0, only in round 0 or for own units. A refused click
                                    ' falls through to the Select Case below.
                                    If game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(game.EditObj.UnitSelected).Regime Then
                                        If j = 1 Then
                                            game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 100
                                        ElseIf j = 2 Then
                                            game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 66
                                        ElseIf j = 3 Then
                                            game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 33
                                        ElseIf j = 4 Then
                                            game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 0
                                        End If

                                        dostuff()
                                        tcr.SetFlag(True)
                                        Return tcr
                                    End If

                                End If
                            Next


                            Select Case SubPartID(i)

                                ' Header buttons toggle their section and record it in lastOpened
                                ' only when opening it, so the trim in dostuff spares it.
                                Case expand1id
                                    game.EditObj.Dc4_RightWindow_Expand1 = Not game.EditObj.Dc4_RightWindow_Expand1
                                    If game.EditObj.Dc4_RightWindow_Expand1 = True Then
                                        lastOpened = 1
                                    End If
                                    dostuff()
                                    tcr.SetFlag(True)
                                    Return tcr

                                Case expand2id
                                    game.EditObj.Dc4_RightWindow_Expand2 = Not game.EditObj.Dc4_RightWindow_Expand2
                                    If game.EditObj.Dc4_RightWindow_Expand2 = True Then
                                        lastOpened = 2
                                    End If
                                    dostuff()
                                    tcr.SetFlag(True)
                                    Return tcr

                                Case expand3id
                                    game.EditObj.Dc4_RightWindow_Expand3 = Not game.EditObj.Dc4_RightWindow_Expand3
                                    If game.EditObj.Dc4_RightWindow_Expand3 = True Then
                                        lastOpened = 3
                                    End If
                                    dostuff()
                                    tcr.SetFlag(True)
                                    Return tcr
                                Case expand4id
                                    game.EditObj.Dc4_RightWindow_Expand4 = Not game.EditObj.Dc4_RightWindow_Expand4
                                    If game.EditObj.Dc4_RightWindow_Expand4 = True Then
                                        lastOpened = 4
                                    End If
                                    dostuff()
                                    tcr.SetFlag(True)
                                    Return tcr
                                Case expand5id
                                    game.EditObj.Dc4_RightWindow_Expand5 = Not game.EditObj.Dc4_RightWindow_Expand5
                                    If game.EditObj.Dc4_RightWindow_Expand5 = True Then
                                        lastOpened = 5
                                    End If
                                    dostuff()
                                    tcr.SetFlag(True)
                                    Return tcr
                                Case expand6id
                                    game.EditObj.Dc4_RightWindow_Expand6 = Not game.EditObj.Dc4_RightWindow_Expand6
                                    If game.EditObj.Dc4_RightWindow_Expand6 = True Then
                                        lastOpened = 6
                                    End If
                                    dostuff()
                                    tcr.SetFlag(True)
                                    Return tcr
                                Case expand7id
                                    game.EditObj.Dc4_RightWindow_Expand7 = Not game.EditObj.Dc4_RightWindow_Expand7
                                    If game.EditObj.Dc4_RightWindow_Expand7 = True Then
                                        lastOpened = 7
                                    End If
                                    dostuff()
                                    tcr.SetFlag(True)
                                    Return tcr
                                ' Attack and ranged orders start with an empty unit list and
                                ' target the selected hex. Popup 22 is opened through command
                                ' (5,14), and PopUpRefresh later starts the battle if units were
                                ' picked.
                                Case attackButtonId
                                    game.EditObj.TempUnitList = New UnitList()
                                    game.EditObj.OrderType = 2
                                    game.EditObj.OrderX = game.SelectX
                                    game.EditObj.OrderY = game.SelectY
                                    game.EditObj.OrderMap = game.EditObj.MapSelected
                                    game.EditObj.TargetX = game.SelectX
                                    game.EditObj.TargetY = game.SelectY
                                    game.EditObj.TargetMap = game.EditObj.MapSelected
                                    game.EditObj.PopupValue = 22
                                    tcr.AddCommand(5, 14)
                                    game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                    tcr.SetFlag(True)
                                    Return tcr
                                Case artAttackButtonId
                                    game.EditObj.TempUnitList = New UnitList()
                                    game.EditObj.OrderType = 11
                                    game.EditObj.OrderX = game.SelectX
                                    game.EditObj.OrderY = game.SelectY
                                    game.EditObj.OrderMap = game.EditObj.MapSelected
                                    game.EditObj.TargetX = game.SelectX
                                    game.EditObj.TargetY = game.SelectY
                                    game.EditObj.TargetMap = game.EditObj.MapSelected
                                    game.EditObj.PopupValue = 22
                                    tcr.AddCommand(5, 14)
                                    game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                    tcr.SetFlag(True)
                                    Return tcr

                                ' Order buttons open their popups by number through command
                                ' (5,14), with PopUpRefresh as the return delegate.
                                Case TransportButtonId
                                    DrawMod.TGame.EditObj.PopupValue = 26
                                    tcr.AddCommand(5, 14)
                                    game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                    tcr.SetFlag(True)
                                    Return tcr
                                Case BattleGroupButtonId
                                    DrawMod.TGame.EditObj.PopupValue = 27
                                    tcr.AddCommand(5, 14)
                                    game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                    tcr.SetFlag(True)
                                    Return tcr
                                Case HqUnitButtonId
                                    game.EditObj.PopupValue = 31
                                    game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                    tcr.AddCommand(5, 14)
                                    tcr.SetFlag(True)
                                    Return tcr
                                Case autoMoveButtonId
                                    game.EditObj.PopupValue = 35
                                    game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                    tcr.AddCommand(5, 14)
                                    tcr.SetFlag(True)
                                    Return tcr
                                ' Blow bridge and repair also register this window as
                                ' form3windowClass; their results arrive through the form3_ fields
                                ' that handleTimer reads.
                                Case BlowBridgeButtonId
                                    game.EditObj.form3windowClass = Me
                                    game.EditObj.PopupValue = 32
                                    game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                    tcr.AddCommand(5, 14)
                                    tcr.SetFlag(True)
                                    Return tcr
                                Case infraButtonId
                                    game.EditObj.form3windowClass = Me

                                    game.EditObj.PopupValue = 33
                                    game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                    tcr.AddCommand(5, 14)
                                    tcr.SetFlag(True)
                                    Return tcr

                            End Select

                        End If
                    End If


                End If
            Next

        End If

        For i As Integer = MouseCounter To 0 Step -1
            If x > MouseRect(i).X And x < MouseRect(i).X + MouseRect(i).Width Then
                If y > MouseRect(i).Y And y < MouseRect(i).Y + MouseRect(i).Height Then


                    ' Portrait click: opens officer popup 4 for the commanding HQ, caching the
                    ' real selection so PopUpRefresh can restore it.
                    If MouseData(i) = 50 Then
                        cacheUnitSelected = game.EditObj.UnitSelected

                        Dim unit As Integer = game.EditObj.UnitSelected
                        If unit > -1 Then
                            If game.Data.UnitObj(unit).IsHQ = False Then
                                If game.Data.UnitObj(unit).HQ > -1 Then
                                    unit = game.Data.UnitObj(unit).HQ
                                End If
                            End If
                            game.EditObj.UnitSelected = unit
                        End If

                        If unit > -1 Then
                            game.EditObj.PopupValue = 4
                            game.EditObj.HandCard = 0
                            tcr.AddCommand(5, 14)
                            game.EditObj.MyDelegate = AddressOf PopUpRefresh
                            tcr.SetFlag(True)
                            Return tcr
                        End If


                    End If

                    ' Hand card click, only when rule 701 is above 0 and left/right-click mode is
                    ' on: selects the HQ as the portrait click does, stores the card id in
                    ' HandCard and opens popup 2.
                    If MouseData(i) >= 5000 And MouseData(i) < 7000 Then
                        If game.Data.RuleVar(701) > 0.0 And game.EditObj.useLeftRightClickMode Then
                            cardsel = MouseData(i)
                            Dim unit As Integer

                            unit = game.EditObj.UnitSelected
                            If game.Data.UnitObj(unit).IsHQ = False And game.Data.UnitObj(unit).HQ > -1 Then
                                unit = game.Data.UnitObj(unit).HQ
                            End If
                            Dim u As Integer = game.Data.UnitObj(unit).Historical
                            Dim cardid As Integer
                            game.EditObj.HandCard = game.Data.HistoricalUnitObj(u).HandCard(cardsel - 5000)

                            cacheUnitSelected = game.EditObj.UnitSelected
                            game.EditObj.UnitSelected = unit

                            cardid = game.Data.HistoricalUnitObj(game.Data.UnitObj(game.EditObj.UnitSelected).Historical).HandCard(cardsel - 5000)

                            game.EditObj.PopupValue = 2
                            tcr.AddCommand(5, 14)
                            game.EditObj.MyDelegate = AddressOf PopUpRefresh
                            tcr.SetFlag(True)
                            Return tcr
                        End If

                    End If

                End If
            End If
        Next

        ' Decides whether the click also reaches windows below. With a view open, only the
        ' leftmost 22 pixels pass through; with none open, only the rightmost 30 pixels are
        ' blocked. No redraw is requested.
        If game.EditObj.rightSideBarMode > 0 Then
            If x < 22 Then
                tcr.NoMouseClickBelow = False
            Else
                tcr.NoMouseClickBelow = True
            End If
        ElseIf x > Me.OwnBitmap.Width - 30 Then
            tcr.NoMouseClickBelow = True
        Else
            tcr.NoMouseClickBelow = False
        End If
        tcr.SetFlag(False)
        Return tcr

    End Function

    ''' <summary>
    ''' No keys are handled; an empty result is returned.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass
        Dim tempret As New WindowReturnClass


        Return tempret
    End Function


End Class
