''' <summary>
''' The map window of the play screen: draws the hexes of MapObj(EditObj.MapSelected) from
''' game.CornerX/CornerY (the top-left hex) through CustomBitmapClass.DrawHex/DrawHexTop, scrolls
''' with the arrow keys (and with the mouse resting at the window's edge), and on a left click
''' selects the hex (SelectX/SelectY) and its top unit (EditObj.UnitSelected) and sets
''' EditObj.rightSideBarMode; a right click brings the next unit of a stack to the top. Escape
''' leaves history mode. In the map popup modes (EditObj.MapPopupMode: popups 1, 3 and 30) a
''' click chooses the card's hex or unit, or the attackers (PopupClick).
''' Layout: flat-topped hexes in columns 96 px apart at zoom 1 (48 at 0, 24 at -1), hex (x, y)
''' at (x * 96, y * 96 + 48 when x is odd) from hex (0, 0), a hex box 128 x 96.
''' </summary>
Public Class MapWindowClass2
    Inherits WindowClass

    Public w As Integer
    Public h As Integer
    ' Last mouse position in the window and since when it rests at an edge (edge scrolling).
    Private mouseX As Integer = -1
    Private mouseY As Integer = -1
    Private edgeSince As Date = Date.MinValue
    Private lastEdgeScroll As Date = Date.MinValue

    Public Sub New(ByRef tGame As GameClass, ByVal tx As Integer, ByVal ty As Integer, ByVal tw As Integer, ByVal th As Integer)
        MyBase.New(tGame, tw, th, 8, -1, False, 0, True, "", True, Nothing, tx, ty)
        w = tw
        h = th
        ClampCorner()
        dostuff()
    End Sub

    Public Overrides Sub DoRefresh()
        ClampCorner()
        dostuff()
    End Sub

    ''' <summary>Zoom in use: EditObj.Zoom (-1, 0 or 1).</summary>
    Private Function MapZoom() As Integer
        If game.EditObj.Zoom < -1 Then Return -1
        If game.EditObj.Zoom > 1 Then Return 1
        Return game.EditObj.Zoom
    End Function

    ''' <summary>Draws the visible hexes into OwnBitmap.</summary>
    Public Sub dostuff()
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        Dim map As Integer = game.EditObj.MapSelected
        Dim z As Integer = MapZoom()
        Dim f As Single = CustomBitmapClass.HexScale(z)
        Dim colW As Integer = CInt(96 * f)
        Dim rowH As Integer = CInt(96 * f)
        Dim x, y, tx, ty As Integer

        g.Clear(Color.Black)
        If map < 0 Or map > game.Data.MapCounter Then
            g.Dispose()
            Exit Sub
        End If
        ' Two passes: the ground of every hex, then the top layers (names, selection frame, units),
        ' which reach over the neighbours' ground.
        Dim pass As Integer
        For pass = 1 To 2
            For x = Math.Max(0, game.CornerX) To Math.Min(game.Data.MapObj(map).MapWidth, game.CornerX + w \ colW + 1)
                For y = Math.Max(0, game.CornerY - 1) To Math.Min(game.Data.MapObj(map).MapHeight, game.CornerY + h \ rowH + 1)
                    tx = (x - game.CornerX) * colW
                    ty = (y - game.CornerY) * rowH + (x Mod 2) * (rowH \ 2)
                    If ty < h And ty + rowH > 0 Then
                        If pass = 1 Then
                            game.CustomBitmapObj.DrawHex(x, y, map, False, False, False, g, tx, ty, 0, z, False, True, False, Nothing, True)
                        Else
                            game.CustomBitmapObj.DrawHexTop(x, y, map, g, tx, ty, z, True, True, (x = game.SelectX And y = game.SelectY))
                        End If
                    End If
                Next
            Next
        Next
        If game.EditObj.MapPopupMode Then
            ' Popup 1: the hexes the card's pre-event marked get a yellow frame; popup 3 (and 30): the
            ' hexes holding a unit marked TempUnitSelectable.
            If (game.EditObj.PopupValue = 1 And game.EditObj.AreaSlot > -1) Or game.EditObj.PopupValue = 3 Or game.EditObj.PopupValue = 30 Then
                Using p As New Pen(Color.Yellow, Math.Max(1, CInt(4 * f)))
                    For x = Math.Max(0, game.CornerX) To Math.Min(game.Data.MapObj(map).MapWidth, game.CornerX + w \ colW + 1)
                        For y = Math.Max(0, game.CornerY - 1) To Math.Min(game.Data.MapObj(map).MapHeight, game.CornerY + h \ rowH + 1)
                            Dim marked As Boolean = False
                            If game.EditObj.PopupValue = 1 Then
                                marked = game.Data.MapObj(map).HexObj(x, y).AreaCode(game.EditObj.AreaSlot) = game.EditObj.AreaValue
                            Else
                                For i As Integer = 0 To game.Data.MapObj(map).HexObj(x, y).UnitCounter
                                    If game.Data.UnitObj(game.Data.MapObj(map).HexObj(x, y).UnitList(i)).TempUnitSelectable Then marked = True
                                Next
                            End If
                            If marked Then
                                tx = (x - game.CornerX) * colW
                                ty = (y - game.CornerY) * rowH + (x Mod 2) * (rowH \ 2)
                                g.DrawPolygon(p, CustomBitmapClass.HexCorners(tx, ty, z, Math.Max(2, CInt(6 * f))))
                            End If
                        Next
                    Next
                End Using
            End If
            Dim tip As String = "Choose a marked hex for the card (right click: cancel)"
            If game.EditObj.PopupValue = 3 Then tip = "Choose a marked unit for the card (right click: cancel)"
            If game.EditObj.PopupValue = 30 Then tip = "Click marked units to add or remove attackers (right click: back to the attack)"
            DrawMod.DrawBlock(g, 0, 0, w, 24, 0, 0, 0, 180)
            DrawMod.DrawTextColoured(g, tip, game.BradatroFont4, 8, 4, Color.White)
        End If
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Pixel-to-hex for the flat-topped, odd-column-shifted layout: (px, py) in map pixels at the
    ''' given zoom, with hex (0, 0)'s box starting at 0,0. Returns the hex in .x/.y (may lie off the
    ''' map; .onmap is not set).
    ''' </summary>
    Public Shared Function PixelToHex(ByVal px As Integer, ByVal py As Integer, ByVal Zoom As Integer) As Coordinate
        Dim f As Single = CustomBitmapClass.HexScale(Zoom)
        Dim fx As Double = px / f
        Dim fy As Double = py / f
        Dim c, r, odd As Integer
        Dim lx, ly As Double
        Dim res As New Coordinate

        c = CInt(Math.Floor(fx / 96))
        odd = ((c Mod 2) + 2) Mod 2
        r = CInt(Math.Floor((fy - odd * 48) / 96))
        lx = fx - c * 96
        ly = fy - odd * 48 - r * 96
        res.x = c
        res.y = r
        If lx < 32 Then
            If ly < 48 Then
                ' Left of the upper-left side: the hex up-left.
                If lx < (48 - ly) * 2 / 3 Then
                    res.x = c - 1
                    res.y = r - 1 + odd
                End If
            Else
                ' Left of the lower-left side: the hex down-left.
                If lx < (ly - 48) * 2 / 3 Then
                    res.x = c - 1
                    res.y = r + odd
                End If
            End If
        End If
        Return res
    End Function

    ''' <summary>The hex under window pixel (x, y), .onmap True when it lies on the selected map.</summary>
    Public Function ScreenToHex(ByVal x As Integer, ByVal y As Integer) As Coordinate
        Dim z As Integer = MapZoom()
        Dim f As Single = CustomBitmapClass.HexScale(z)
        Dim res As Coordinate = PixelToHex(x + game.CornerX * CInt(96 * f), y + game.CornerY * CInt(96 * f), z)
        res.map = game.EditObj.MapSelected
        res.onmap = False
        If res.map >= 0 And res.map <= game.Data.MapCounter Then
            If res.x >= 0 And res.y >= 0 And res.x <= game.Data.MapObj(res.map).MapWidth And res.y <= game.Data.MapObj(res.map).MapHeight Then res.onmap = True
        End If
        Return res
    End Function

    ''' <summary>Keeps CornerX/CornerY so that the window stays on the map.</summary>
    Private Sub ClampCorner()
        Dim map As Integer = game.EditObj.MapSelected
        If map < 0 Or map > game.Data.MapCounter Then Exit Sub
        Dim f As Single = CustomBitmapClass.HexScale(MapZoom())
        Dim cols As Integer = CInt(Math.Floor((w - 32 * f) / (96 * f)))
        Dim rows As Integer = CInt(Math.Floor((h - 48 * f) / (96 * f)))
        Dim maxX As Integer = Math.Max(0, game.Data.MapObj(map).MapWidth + 1 - cols)
        Dim maxY As Integer = Math.Max(0, game.Data.MapObj(map).MapHeight + 1 - rows)
        If game.CornerX > maxX Then game.CornerX = maxX
        If game.CornerY > maxY Then game.CornerY = maxY
        If game.CornerX < 0 Then game.CornerX = 0
        If game.CornerY < 0 Then game.CornerY = 0
    End Sub

    ''' <summary>True when hex (x, y) is wholly inside the window.</summary>
    Private Function HexInView(ByVal x As Integer, ByVal y As Integer) As Boolean
        Dim f As Single = CustomBitmapClass.HexScale(MapZoom())
        Dim tx As Integer = (x - game.CornerX) * CInt(96 * f)
        Dim ty As Integer = (y - game.CornerY) * CInt(96 * f) + (x Mod 2) * CInt(48 * f)
        Return tx >= 0 And ty >= 0 And tx + CInt(128 * f) <= w And ty + CInt(96 * f) <= h
    End Function

    Public Overrides Function HandleKeyPress(ByVal nr As Integer, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass
        Dim rv As New WindowReturnClass
        Dim ox As Integer = game.CornerX
        Dim oy As Integer = game.CornerY
        If nr = Keys.Escape And game.EditObj.OrderType = OrderEnum.StartingUp Then
            ' Leaves history mode as the top bar's MAP tab does.
            game.EditObj.TempCoordList = New CoordList
            game.EditObj.OrderType = OrderEnum.Nothing
            rv.AddCommand(WindowCommandEnum.fromWindowClassSetBuildStep, BuildStepEnum.SetViewMode)
            rv.SetFlag(True)
            Return rv
        End If
        If nr = Keys.Left Then game.CornerX -= 1
        If nr = Keys.Right Then game.CornerX += 1
        If nr = Keys.Up Then game.CornerY -= 1
        If nr = Keys.Down Then game.CornerY += 1
        ClampCorner()
        If ox <> game.CornerX Or oy <> game.CornerY Then
            dostuff()
            rv.SetFlag(True)
        End If
        Return rv
    End Function

    Public Overrides Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As WindowReturnClass
        mouseX = x
        mouseY = y
        Return MyBase.HandleMouseMove(x, y)
    End Function

    ''' <summary>
    ''' Edge scrolling: with the mouse resting 6 px or less from an edge of the window for 0.4 s,
    ''' the map moves one hex that way every 0.2 s.
    ''' </summary>
    Public Overrides Function handleTimer() As WindowReturnClass
        Dim rv As New WindowReturnClass
        Dim dx As Integer = 0
        Dim dy As Integer = 0
        If MouseInThisWindow And mouseX > -1 Then
            If mouseX <= 6 Then dx = -1
            If mouseX >= w - 7 Then dx = 1
            If mouseY <= 6 Then dy = -1
            If mouseY >= h - 7 Then dy = 1
        End If
        If dx = 0 And dy = 0 Then
            edgeSince = Date.MinValue
            Return rv
        End If
        If edgeSince = Date.MinValue Then edgeSince = Now
        If Now.Subtract(edgeSince).TotalMilliseconds < 400 Or Now.Subtract(lastEdgeScroll).TotalMilliseconds < 200 Then Return rv
        lastEdgeScroll = Now
        Dim ox As Integer = game.CornerX
        Dim oy As Integer = game.CornerY
        game.CornerX += dx
        game.CornerY += dy
        ClampCorner()
        If ox <> game.CornerX Or oy <> game.CornerY Then
            dostuff()
            rv.SetFlag(True)
        End If
        Return rv
    End Function

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim rv As New WindowReturnClass
        Dim c As Coordinate = ScreenToHex(x, y)
        If game.EditObj.MapPopupMode Then Return PopupClick(c, b)
        If Not c.onmap Then Return rv
        If b = 2 Then Return NextUnitOnTop(c.x, c.y, c.map)
        If b <> 1 Then Return rv
        Return UdsClickUnit(c.x, c.y, c.map, False)
    End Function

    ''' <summary>
    ''' A right click on a hex of more than one visible unit: its unit list is rotated as the jump to
    ''' HQ does (the last unit to UnitList(0)) until another visible unit is on top, which is selected.
    ''' </summary>
    Private Function NextUnitOnTop(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As WindowReturnClass
        Dim top As Integer = game.CustomBitmapObj.TopVisibleUnit(x, y, map)
        Dim newtop As Integer = top
        Dim tempunit, i, k As Integer
        With game.Data.MapObj(map).HexObj(x, y)
            For i = 1 To .UnitCounter + 1
                tempunit = .UnitList(.UnitCounter)
                For k = .UnitCounter To 1 Step -1
                    .UnitList(k) = .UnitList(k - 1)
                Next
                .UnitList(0) = tempunit
                newtop = game.CustomBitmapObj.TopVisibleUnit(x, y, map)
                If newtop <> top Then Exit For
            Next
        End With
        If newtop = top Then Return New WindowReturnClass
        game.EditObj.UnitSelected = newtop
        Return UdsClickUnit(x, y, map, True)
    End Function

    ''' <summary>
    ''' A click while the map stands in for popup 1 (choose a hex for a card), 3 (choose a unit for
    ''' a card) or 30 (choose attackers): a hex the card's pre-event marked (AreaCode(AreaSlot) =
    ''' AreaValue), or a unit marked TempUnitSelectable, is chosen and the card played; for 30 a
    ''' marked unit is added to or taken from TempUnitList. The right button ends the choice: 1 and 3
    ''' without playing (a unit's hand card goes back to its hand), 30 back to the attack window (popup 22).
    ''' </summary>
    Public Function PopupClick(ByVal c As Coordinate, ByVal b As Integer) As WindowReturnClass
        Dim rv As New WindowReturnClass
        Dim unr As Integer = -1
        If c.onmap Then
            With game.Data.MapObj(c.map).HexObj(c.x, c.y)
                For i As Integer = 0 To .UnitCounter
                    If game.Data.UnitObj(.UnitList(i)).TempUnitSelectable Then
                        unr = .UnitList(i)
                        Exit For
                    End If
                Next
            End With
        End If
        If b <> 1 Then
            game.EditObj.MapPopupMode = False
            If game.EditObj.PopupValue = 30 Then
                game.EditObj.PopupValue = 22
                dostuff()
                rv.AddCommand(5, 10)
            Else
                If game.EditObj.HandCard > -1 Then ReturnHandCard()
                EndMapPopup(rv)
            End If
            rv.SetFlag(True)
            Return rv
        End If
        If Not c.onmap Then Return rv
        Select Case game.EditObj.PopupValue
            Case 1
                If game.EditObj.AreaSlot > -1 AndAlso game.Data.MapObj(c.map).HexObj(c.x, c.y).AreaCode(game.EditObj.AreaSlot) <> game.EditObj.AreaValue Then Return rv
                game.EditObj.AreaX = c.x
                game.EditObj.AreaY = c.y
                game.EditObj.AreaMap = c.map
                PlayChosenCard(rv)
            Case 3
                If unr = -1 Then Return rv
                game.EditObj.UnitSelected = unr
                PlayChosenCard(rv)
            Case 30
                If unr = -1 Then Return rv
                If game.EditObj.TempUnitList.CheckIfPresent(unr) Then
                    game.EditObj.TempUnitList.remove(unr)
                Else
                    game.EditObj.TempUnitList.add(unr)
                End If
                dostuff()
        End Select
        rv.SetFlag(True)
        Return rv
    End Function

    ' Plays EditObj.DoCardSlot (a unit's hand card when EditObj.HandCard is set, else a slot of the
    ' regime's hand) on the chosen target, then ends the choice; an event's text follows as popup 21,
    ' else its new messages as popup 0.
    Private Sub PlayChosenCard(ByVal rv As WindowReturnClass)
        game.EditObj.MapPopupMode = False
        game.EditObj.UDSpopupText = ""
        Dim messcount As Integer = game.Data.RegimeObj(game.Data.Turn).MessCounter
        If game.EditObj.HandCard > -1 Then
            game.ProcessingObj.PlayCard(game.EditObj.DoCardSlot)
        Else
            game.ProcessingObj.PlayCard(game.Data.Turn, game.EditObj.DoCardSlot, False)
        End If
        game.EditObj.DoCardSlot = -1
        game.EditObj.HandCard = -1
        EndMapPopup(rv)
        If game.EditObj.UDSpopupText <> "" Then
            game.EditObj.PopupValue = 21
            rv.AddCommand(5, 10)
        ElseIf game.Data.RegimeObj(game.Data.Turn).MessCounter > messcount Then
            game.EditObj.PopupValue = 0
            game.EditObj.FromMessage = messcount + 1
            rv.AddCommand(5, 10)
        End If
    End Sub

    ' A unit's hand card whose choice was cancelled goes back to the hand of the selected unit's
    ' historical, from which PopupHandCardWindowClass took it.
    Private Sub ReturnHandCard()
        Dim unr As Integer = game.EditObj.UnitSelected
        If unr > -1 And unr <= game.Data.UnitCounter AndAlso game.Data.UnitObj(unr).Historical > -1 Then
            Dim hu As HistoricalUnitClass = game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical)
            hu.HandCardCounter += 1
            If hu.HandCard.Length <= hu.HandCardCounter Then ReDim Preserve hu.HandCard(hu.HandCardCounter)
            hu.HandCard(hu.HandCardCounter) = game.EditObj.HandCard
        End If
        game.EditObj.HandCard = -1
        game.EditObj.DoCardSlot = -1
    End Sub

    Private Sub EndMapPopup(ByVal rv As WindowReturnClass)
        Dim d As EditClass.AfterPopUpRefresh = game.EditObj.MyDelegate
        game.EditObj.MyDelegate = Nothing
        If d IsNot Nothing Then d.Invoke()
        dostuff()
        rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS, Enums.UDScode.messageDOALLCONTENTS)
    End Sub

    ''' <summary>
    ''' Selects hex (x, y) of map: SelectX/SelectY and MapSelected. With keepUnit the caller has put
    ''' the unit into EditObj.UnitSelected already and the map is centred on the hex when it is
    ''' out of view; without, the top unit of the hex becomes UnitSelected (-1 for none).
    ''' rightSideBarMode: 2 with a unit, 3 without; a click on the already selected unit steps
    ''' 2 -> 1 (the officer and cards) -> 3 (the hex: attack on a seen enemy) -> 2. Returns the flag (this window redrawn) and DoNextAfterUDS messageDOALLCONTENTS (the others).
    ''' </summary>
    Public Function UdsClickUnit(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal keepUnit As Boolean) As WindowReturnClass
        Dim rv As New WindowReturnClass
        Dim top As Integer = -1
        If map < 0 Or map > game.Data.MapCounter Then Return rv
        If x < 0 Or y < 0 Or x > game.Data.MapObj(map).MapWidth Or y > game.Data.MapObj(map).MapHeight Then Return rv

        If keepUnit Then
            If game.EditObj.UnitSelected > -1 Then
                game.EditObj.rightSideBarMode = 2
            Else
                game.EditObj.rightSideBarMode = 3
            End If
            game.EditObj.MapSelected = map
            If Not HexInView(x, y) Then game.HandyFunctionsObj.CenterOnXY(x, y, False, -1, -1)
        Else
            top = game.CustomBitmapObj.TopVisibleUnit(x, y, map)
            If top > -1 And top = game.EditObj.UnitSelected And x = game.SelectX And y = game.SelectY And map = game.EditObj.MapSelected Then
                ' Unit, officer, then the hex itself (its attack buttons, stats and supply base).
                If game.EditObj.rightSideBarMode = 1 Then
                    game.EditObj.rightSideBarMode = 3
                ElseIf game.EditObj.rightSideBarMode = 3 Then
                    game.EditObj.rightSideBarMode = 2
                Else
                    game.EditObj.rightSideBarMode = 1
                End If
            ElseIf top > -1 Then
                game.EditObj.UnitSelected = top
                game.EditObj.rightSideBarMode = 2
            Else
                game.EditObj.UnitSelected = -1
                game.EditObj.rightSideBarMode = 3
            End If
            game.EditObj.MapSelected = map
        End If
        game.SelectX = x
        game.SelectY = y

        ClampCorner()
        dostuff()
        ' Redraw all the other windows (the sender redraws through the flag).
        rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS, Enums.UDScode.messageDOALLCONTENTS)
        rv.SetFlag(True)
        Return rv
    End Function
End Class
