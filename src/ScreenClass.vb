''' <summary>
''' The screen: the open windows in layers (each with its screen rectangle and id; popups above the
''' others), their painting, the routing of mouse, keys and timer to them, and the host side of the
''' commands they return (WindowReturnClass). Window ids the windows name in their commands: 9 the
''' view's tab window (Cards ...), 12 the map, 67 the top bar, 68 the bottom bar, 69 the right side
''' bar; popups get 100.
''' </summary>
Public Class ScreenClass
    Public Const TabWindowID As Integer = 9
    Public Const MapWindowID As Integer = 12
    Public Const TopBarID As Integer = 67
    Public Const BottomBarID As Integer = 68
    Public Const RightBarID As Integer = 69
    Public Const PopupID As Integer = 100

    Public game As GameClass
    Public formref As Form1
    ' Windows bottom to top; WindowCounter is the last index.
    Public WindowCounter As Integer = -1
    Public WindowList() As WindowClass
    Public WindowRect() As Rectangle
    Public WindowID() As Integer
    Public WindowPopup() As Boolean
    Private WindowPicture() As Bitmap
    Private WindowDirty() As Boolean
    ' For a popup: the window to refresh when it closes (UDS popups), or Nothing.
    Private PopupRefresh() As WindowClass
    Public MouseX As Integer = -1
    Public MouseY As Integer = -1

    Public Sub New(ByVal tGame As GameClass, ByVal tForm As Form1)
        game = tGame
        formref = tForm
        ReDim WindowList(0), WindowRect(0), WindowID(0), WindowPopup(0), WindowPicture(0), WindowDirty(0), PopupRefresh(0)
    End Sub

    ' ---- Windows ----

    ''' <summary>The top-most open window of exactly this type, or Nothing.</summary>
    Public Function GetWindow(ByVal t As Type) As WindowClass
        For i As Integer = WindowCounter To 0 Step -1
            If WindowList(i).GetType() Is t Then Return WindowList(i)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Adds a window with its id. rect gives its place on the screen; without one (Nothing) the
    ''' window goes to its ScreenX/ScreenY, or centred when it is a popup, else to 0,0. Popups lie
    ''' above every other window; other windows go below the popups.
    ''' </summary>
    Public Sub AddWindow(ByVal w As WindowClass, ByVal id As Integer, Optional ByVal popup As Boolean = False, Optional ByVal rect As Rectangle = Nothing)
        If rect.Width = 0 Or rect.Height = 0 Then
            Dim ww As Integer = w.OwnBitmap.Width
            Dim wh As Integer = w.OwnBitmap.Height
            If w.ScreenX > -1 And w.ScreenY > -1 Then
                rect = New Rectangle(w.ScreenX, w.ScreenY, ww, wh)
            ElseIf popup Then
                rect = New Rectangle(Math.Max(0, (game.ScreenWidth - ww) \ 2), Math.Max(0, (game.ScreenHeight - wh) \ 2), ww, wh)
            Else
                rect = New Rectangle(0, 0, ww, wh)
            End If
        End If
        Dim pos As Integer = WindowCounter + 1
        If Not popup Then
            For i As Integer = 0 To WindowCounter
                If WindowPopup(i) Then
                    pos = i
                    Exit For
                End If
            Next
        End If
        WindowCounter += 1
        ReDim Preserve WindowList(WindowCounter), WindowRect(WindowCounter), WindowID(WindowCounter), WindowPopup(WindowCounter)
        ReDim Preserve WindowPicture(WindowCounter), WindowDirty(WindowCounter), PopupRefresh(WindowCounter)
        For i As Integer = WindowCounter To pos + 1 Step -1
            CopyWindow(i - 1, i)
        Next
        WindowList(pos) = w
        WindowRect(pos) = rect
        WindowID(pos) = id
        WindowPopup(pos) = popup
        WindowPicture(pos) = Nothing
        WindowDirty(pos) = True
        PopupRefresh(pos) = Nothing
        Invalidate()
    End Sub

    Public Sub RemoveWindow(ByVal w As WindowClass)
        Dim nr As Integer = WindowNr(w)
        If nr = -1 Then Exit Sub
        For i As Integer = nr To WindowCounter - 1
            CopyWindow(i + 1, i)
        Next
        WindowCounter -= 1
        Invalidate()
    End Sub

    ''' <summary>Removes every window with this id.</summary>
    Public Sub RemoveWindowID(ByVal id As Integer)
        For i As Integer = WindowCounter To 0 Step -1
            If WindowID(i) = id Then RemoveWindow(WindowList(i))
        Next
    End Sub

    Public Sub RemoveAllWindows()
        WindowCounter = -1
        Invalidate()
    End Sub

    Private Sub CopyWindow(ByVal src As Integer, ByVal dst As Integer)
        WindowList(dst) = WindowList(src)
        WindowRect(dst) = WindowRect(src)
        WindowID(dst) = WindowID(src)
        WindowPopup(dst) = WindowPopup(src)
        WindowPicture(dst) = WindowPicture(src)
        WindowDirty(dst) = WindowDirty(src)
        PopupRefresh(dst) = PopupRefresh(src)
    End Sub

    Private Function WindowNr(ByVal w As WindowClass) As Integer
        For i As Integer = 0 To WindowCounter
            If WindowList(i) Is w Then Return i
        Next
        Return -1
    End Function

    Private Function TopPopupNr() As Integer
        If WindowCounter > -1 AndAlso WindowPopup(WindowCounter) Then Return WindowCounter
        Return -1
    End Function

    ''' <summary>Marks the window for a new picture at the next paint.</summary>
    Public Sub SetDirty(ByVal w As WindowClass)
        Dim nr As Integer = WindowNr(w)
        If nr > -1 Then WindowDirty(nr) = True
        Invalidate()
    End Sub

    ''' <summary>Rebuilds (DoRefresh) every window with this id.</summary>
    Public Sub RefreshWindow(ByVal id As Integer)
        For Each w As WindowClass In Snapshot()
            Dim nr As Integer = WindowNr(w)
            If nr > -1 AndAlso WindowID(nr) = id Then
                w.DoRefresh()
                SetDirty(w)
            End If
        Next
    End Sub

    ''' <summary>Rebuilds every window that is not a popup, except skip.</summary>
    Public Sub RefreshAll(Optional ByVal skip As WindowClass = Nothing)
        For Each w As WindowClass In Snapshot()
            Dim nr As Integer = WindowNr(w)
            If nr > -1 AndAlso Not WindowPopup(nr) AndAlso w IsNot skip Then
                w.DoRefresh()
                SetDirty(w)
            End If
        Next
    End Sub

    Private Function Snapshot() As WindowClass()
        Dim l(WindowCounter) As WindowClass
        For i As Integer = 0 To WindowCounter
            l(i) = WindowList(i)
        Next
        Return l
    End Function

    Private Sub Invalidate()
        If formref IsNot Nothing Then formref.Invalidate()
    End Sub

    ' ---- Painting ----

    ''' <summary>Draws every window bottom to top, then the tooltip (EditObj.TipTitle/TipText).</summary>
    Public Sub Paint(ByVal g As Graphics)
        For i As Integer = 0 To WindowCounter
            If WindowDirty(i) Or IsNothing(WindowPicture(i)) Then
                If WindowPicture(i) IsNot Nothing Then WindowPicture(i).Dispose()
                WindowPicture(i) = WindowList(i).Paint()
                WindowDirty(i) = False
            End If
            g.DrawImage(WindowPicture(i), WindowRect(i).X, WindowRect(i).Y, WindowPicture(i).Width, WindowPicture(i).Height)
        Next
        PaintToolTip(g)
    End Sub

    Private Sub PaintToolTip(ByVal g As Graphics)
        If game.EditObj Is Nothing Or MouseX < 0 Then Exit Sub
        Dim title As String = game.EditObj.TipTitle
        If IsNothing(title) Then title = ""
        Dim text As String = game.EditObj.TipText
        If IsNothing(text) Then text = ""
        If title = "" And text = "" Then Exit Sub
        Dim fTitle As Font = game.BradatroFont4
        If IsNothing(fTitle) Then fTitle = SystemFonts.DefaultFont
        Dim fText As Font = game.BradatroFont5
        If IsNothing(fText) Then fText = SystemFonts.DefaultFont
        Dim sTitle As SizeF
        If title = "" Then
            sTitle = New SizeF(0, 0)
        Else
            sTitle = g.MeasureString(title, fTitle)
        End If
        Dim sText As SizeF
        If text = "" Then
            sText = New SizeF(0, 0)
        Else
            sText = g.MeasureString(text, fText, 360)
        End If
        Dim w As Integer = CInt(Math.Max(sTitle.Width, sText.Width)) + 12
        Dim h As Integer = CInt(sTitle.Height + sText.Height) + 10
        Dim x As Integer = Math.Max(0, Math.Min(MouseX + 16, game.ScreenWidth - w - 1))
        Dim y As Integer = MouseY + 20
        If y + h > game.ScreenHeight Then y = Math.Max(0, MouseY - h - 4)
        DrawMod.DrawBlock(g, x, y, w, h, 20, 20, 20, 230)
        DrawMod.DrawRectangle(g, x, y, w, h, 200, 190, 160, 255)
        If title <> "" Then DrawMod.DrawTextColoured(g, title, fTitle, x + 6, y + 5, Color.White)
        If text <> "" Then
            Using br As New SolidBrush(Color.LightGray)
                g.DrawString(text, fText, br, New RectangleF(x + 6, y + 5 + sTitle.Height, 362, sText.Height + 2))
            End Using
        End If
    End Sub

    ' ---- Input ----

    ''' <summary>
    ''' A click (b 1 = left, 2 = right) goes to the top window under the mouse, and on down to the
    ''' next windows under it as long as they answer NoMouseClickBelow = False, no flag and no command. An open popup takes
    ''' every click itself (clicks outside it are dropped).
    ''' </summary>
    Public Sub HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer)
        Dim popupNr As Integer = TopPopupNr()
        If popupNr > -1 Then
            Dim w As WindowClass = WindowList(popupNr)
            If WindowRect(popupNr).Contains(x, y) Then
                DoCommands(w, w.HandleMouseClick(x - WindowRect(popupNr).X, y - WindowRect(popupNr).Y, b))
            End If
            Exit Sub
        End If
        Dim snap() As WindowClass = Snapshot()
        For k As Integer = UBound(snap) To 0 Step -1
            Dim w As WindowClass = snap(k)
            Dim nr As Integer = WindowNr(w)
            If nr > -1 AndAlso WindowRect(nr).Contains(x, y) Then
                Dim ret As WindowReturnClass = w.HandleMouseClick(x - WindowRect(nr).X, y - WindowRect(nr).Y, b)
                DoCommands(w, ret)
                If ret.NoMouseClickBelow Or ret.Flag Or ret.CommandCounter > -1 Then Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' The move goes to the top window under the mouse (and below it while a window answers
    ''' allowOtherMouseOverWindow), once more to windows the mouse just left, and the top window
    ''' under the mouse fills the tooltip.
    ''' </summary>
    Public Sub HandleMouseMove(ByVal x As Integer, ByVal y As Integer)
        MouseX = x
        MouseY = y
        Dim popupNr As Integer = TopPopupNr()
        Dim routing As Boolean = True
        Dim tipWindow As Integer = -1
        Dim snap() As WindowClass = Snapshot()
        For k As Integer = UBound(snap) To 0 Step -1
            Dim w As WindowClass = snap(k)
            Dim nr As Integer = WindowNr(w)
            If nr > -1 Then
                Dim inside As Boolean = WindowRect(nr).Contains(x, y) And (popupNr = -1 Or nr = popupNr)
                Dim wasInside As Boolean = w.MouseInThisWindow
                w.MouseInThisWindow = inside And routing
                If (inside And routing) Or wasInside Then
                    Dim ret As WindowReturnClass = w.HandleMouseMove(x - WindowRect(nr).X, y - WindowRect(nr).Y)
                    DoCommands(w, ret)
                    If inside And routing Then
                        If tipWindow = -1 Then tipWindow = WindowNr(w)
                        If Not ret.allowOtherMouseOverWindow Then routing = False
                    End If
                End If
            End If
        Next
        If game.EditObj Is Nothing Then Exit Sub
        game.EditObj.TipTitle = ""
        game.EditObj.TipText = ""
        game.EditObj.TipButton = False
        If tipWindow > -1 Then
            WindowList(tipWindow).HandleToolTip(x - WindowRect(tipWindow).X, y - WindowRect(tipWindow).Y)
        End If
        Invalidate()
    End Sub

    ''' <summary>A key goes to the top popup, else to the windows from the top down until one acts on it.</summary>
    Public Sub HandleKeyPress(ByVal nr As Integer)
        RouteKey(nr, False)
    End Sub

    Public Sub HandleKeyUp(ByVal nr As Integer)
        RouteKey(nr, True)
    End Sub

    ''' <summary>The key to one window: its HandleKeyup when keyUp, else its HandleKeyPress.</summary>
    Private Function SendKey(ByVal w As WindowClass, ByVal nr As Integer, ByVal keyUp As Boolean) As WindowReturnClass
        If keyUp Then
            Return w.HandleKeyup(nr)
        Else
            Return w.HandleKeyPress(nr)
        End If
    End Function

    Private Sub RouteKey(ByVal nr As Integer, ByVal keyUp As Boolean)
        Dim popupNr As Integer = TopPopupNr()
        If popupNr > -1 Then
            DoCommands(WindowList(popupNr), SendKey(WindowList(popupNr), nr, keyUp))
            Exit Sub
        End If
        Dim snap() As WindowClass = Snapshot()
        For k As Integer = UBound(snap) To 0 Step -1
            Dim w As WindowClass = snap(k)
            If WindowNr(w) > -1 Then
                Dim ret As WindowReturnClass = SendKey(w, nr, keyUp)
                DoCommands(w, ret)
                If ret.Flag Or ret.CommandCounter > -1 Then Exit For
            End If
        Next
    End Sub

    ''' <summary>The timer tick goes to every window.</summary>
    Public Sub HandleTimer()
        If game.EditObj.BattleTimerActive AndAlso Now >= game.EditObj.BattleTimer Then StartBattle()
        For Each w As WindowClass In Snapshot()
            If WindowNr(w) > -1 Then
                DoCommands(w, w.handleTimer())
            End If
        Next
    End Sub

    ' ---- Commands ----

    ''' <summary>Carries out what a window returned, in order; the flag repaints the window.</summary>
    Public Sub DoCommands(ByVal sender As WindowClass, ByVal ret As WindowReturnClass)
        If ret Is Nothing Then Exit Sub
        If ret.Flag Then SetDirty(sender)
        For i As Integer = 0 To ret.CommandCounter
            Dim kind As Integer = ret.Command(i)
            Dim value As Integer = ret.Value(i)
            Select Case kind
                Case 1
                    ' Close the window with this id (9: the view's tab window).
                    RemoveWindowID(value)
                Case 3
                    ' 12 a fresh world (start menu), 4 / 13 a loaded game, 11 after a battle.
                    If value = 11 Then
                        RefreshAll()
                    ElseIf value = 12 Then
                        DoBuildStep(BuildStepEnum.StartupMenu)
                    Else
                        DoBuildStep(BuildStepEnum.Loading)
                    End If
                Case 4, 7
                    RefreshWindow(value)
                Case 5
                    ' 14: the new popup replaces the sender when that is a popup; 10: over it.
                    Dim nr As Integer = WindowNr(sender)
                    Dim caller As WindowClass = sender
                    If value = 14 And nr > -1 AndAlso WindowPopup(nr) Then
                        caller = sender.LowerWindow
                        RemoveWindow(sender)
                    End If
                    OpenPopup(Nothing, caller)
                Case 6
                    ClosePopup(sender)
                Case WindowCommandEnum.fromWindowClassSetBuildStep, WindowCommandEnum.fromWindowClassDoBuildStep, WindowCommandEnum.fromWindowClassQueueBuildStep
                    DoBuildStep(value)
                Case WindowCommandEnum.fromWindowClassAssignProductDependables
                    RefreshWindow(value)
                Case WindowReturnClass.ECommand.DoNextAfterUDS, WindowReturnClass.ECommand.DoNextAfterUDS_with_RefreshCurrentWindow
                    DoUDSCommand(sender, value, kind = WindowReturnClass.ECommand.DoNextAfterUDS_with_RefreshCurrentWindow)
            End Select
        Next
    End Sub

    Private Sub DoUDSCommand(ByVal sender As WindowClass, ByVal code As Integer, ByVal refreshSender As Boolean)
        Select Case code
            Case Enums.UDScode.UDS_popup, Enums.UDScode.UDS_popupShowWithClickHere
                If refreshSender Then
                    OpenPopup(sender, sender)
                Else
                    OpenPopup(Nothing, sender)
                End If
            Case Enums.UDScode.messageDOALLCONTENTS, Enums.UDScode.messageUNITACTIONOK
                RefreshAll(sender)
            Case Enums.UDScode.messageSETVIEWEXTRAMODE
                DoBuildStep(BuildStepEnum.SetViewModeAndInitiateWindows)
            Case Else
                ' Restore / redraw the sender; reset indexes needs nothing more here.
                SetDirty(sender)
        End Select
    End Sub

    ''' <summary>
    ''' The popup window for EditObj.PopupValue (0 messages, 1 choose a hex, 2 hand card, 3 choose a
    ''' unit, 4 officer, 7 battle, 22 attack ...), or Nothing when there is none for that number.
    ''' </summary>
    Public Overridable Function CreatePopup(ByVal popupValue As Integer, ByVal caller As WindowClass) As WindowClass
        Dim r As Rectangle = MapRect()
        Select Case popupValue
            Case 0, 5, 21
                Return New PopupMessageWindowClass(game, caller, r)
            Case 1, 3, 30
                ' Choosing a hex, a unit or attackers happens on the map itself; the Cards view,
                ' which lies over the map, shuts for it.
                If game.EditObj.SetViewMode2 = ViewEnum.Cards And popupValue <> 30 Then
                    game.EditObj.SetViewMode2 = 0
                    RemoveWindowID(TabWindowID)
                    RefreshWindow(TopBarID)
                End If
                game.EditObj.MapPopupMode = True
                RefreshWindow(MapWindowID)
                Return Nothing
            Case 2
                Return New PopupHandCardWindowClass(game, caller, r)
            Case 7
                ' Tall enough that the buttons at the height less 40 lie below the textual table,
                ' which ends at 670.
                Return New CombatResultWindowClass2(game, 720)
            Case 8
                Return New PopupBattleDetailWindowClass(game, caller, r)
            Case 22
                Return New CombatSelectWindowClass(game)
            Case 4
                Return New PopupOfficerWindowClass(game, caller, r)
            Case 6
                Return New PopupSubformationWindowClass(game, caller, r)
            Case 10
                Return New PopupQuestionWindowClass(game, caller, r)
            Case 26
                Return New PopupTransportWindowClass(game, caller, r)
            Case 27
                Return New PopupBattlegroupWindowClass(game, caller, r)
            Case 31
                Return New PopupSetHQWindowClass(game, caller, r)
            Case 32, 33
                Return New PopupBridgeWindowClass(game, caller, r)
            Case 35
                Return New PopupAutoMoveWindowClass(game, caller, r)
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' The battle timer that the attack's return (RightSideBar.PopUpRefresh) arms: the battle of
    ''' EditObj.TempUnitList on the target hex (OrderType 2 land, 11 ranged) opens as popup 7.
    ''' </summary>
    Public Sub StartBattle()
        game.EditObj.BattleTimerActive = False
        game.TempCombat = New CombatClass(game)
        game.TempCombat.InitBattle(game.EditObj.TargetX, game.EditObj.TargetY, game.EditObj.TargetMap, game.EditObj.OrderType)
        game.EditObj.PopupValue = 7
        OpenPopup(Nothing)
    End Sub

    ''' <summary>Opens popup EditObj.PopupValue on top; refreshOnClose is rebuilt when it closes.</summary>
    Public Sub OpenPopup(ByVal refreshOnClose As WindowClass, Optional ByVal caller As WindowClass = Nothing)
        Dim w As WindowClass = CreatePopup(game.EditObj.PopupValue, caller)
        If w Is Nothing Then Exit Sub
        AddWindow(w, PopupID, True)
        PopupRefresh(WindowNr(w)) = refreshOnClose
    End Sub

    ''' <summary>
    ''' Closes the sender when it is a popup, else the top popup; then calls EditObj.MyDelegate (once)
    ''' and rebuilds the windows below.
    ''' </summary>
    Public Sub ClosePopup(Optional ByVal sender As WindowClass = Nothing)
        Dim nr As Integer = WindowNr(sender)
        If nr = -1 OrElse Not WindowPopup(nr) Then nr = TopPopupNr()
        If nr = -1 Then Exit Sub
        Dim refreshOnClose As WindowClass = PopupRefresh(nr)
        RemoveWindow(WindowList(nr))
        Dim d As EditClass.AfterPopUpRefresh = game.EditObj.MyDelegate
        game.EditObj.MyDelegate = Nothing
        If d IsNot Nothing Then d.Invoke()
        RefreshAll()
        If refreshOnClose IsNot Nothing Then SetDirty(refreshOnClose)
    End Sub

    ''' <summary>
    ''' Runs a build step (BuildStepEnum): the view steps rebuild the play screen for
    ''' EditObj.SetViewMode2, CardsWindowInitiation opens the Cards view over the map, EndTurnStuff
    ''' passes the turn on, the others rebuild the screen for the mode or world now in game.
    ''' </summary>
    Public Sub DoBuildStep(ByVal stepNr As Integer)
        Select Case stepNr
            Case BuildStepEnum.CardsWindowInitiation
                If game.EditObj.SetViewMode2 = ViewEnum.Cards Then
                    RemoveWindowID(TabWindowID)
                    Dim r As Rectangle = MapRect()
                    AddWindow(New TabCardsWindowClass2(game, GetWindow(GetType(MapWindowClass2)), r, r), TabWindowID, False, r)
                End If
            Case BuildStepEnum.StartupMenu
                ' The start menu is not in the source: the fresh world the callers made (it has no
                ' regime for the bars to show) is shown on its own.
                RemoveAllWindows()
                game.SelectX = -1
                game.SelectY = -1
                AddWindow(New MapWindowClass2(game, 0, 0, game.ScreenWidth, game.ScreenHeight), MapWindowID, False, New Rectangle(0, 0, game.ScreenWidth, game.ScreenHeight))
            Case BuildStepEnum.EndTurnStuff
                game.ProcessingObj.EndTurn()
                game.FormRef.Cursor = Cursors.Default
                BuildPlayScreen()
            Case Else
                BuildPlayScreen()
        End Select
        Invalidate()
    End Sub

    ''' <summary>The map's place: what the top bar, the bottom bar and the right side bar leave.</summary>
    Public Function MapRect() As Rectangle
        Return New Rectangle(0, 75, game.ScreenWidth - 320, game.ScreenHeight - 75 - 150)
    End Function

    ''' <summary>
    ''' (Re)creates the play screen's windows: the top bar, the map, the right side bar and the
    ''' bottom bar; the open view's window stays only while EditObj.SetViewMode2 still names it.
    ''' </summary>
    Public Sub BuildPlayScreen()
        Dim keepTab As WindowClass = Nothing
        If game.EditObj.SetViewMode2 = ViewEnum.Cards Then keepTab = GetWindow(GetType(TabCardsWindowClass2))
        Dim r As Rectangle = MapRect()
        Dim map As MapWindowClass2 = GetWindow(GetType(MapWindowClass2))
        For i As Integer = WindowCounter To 0 Step -1
            If WindowList(i) IsNot keepTab And Not WindowPopup(i) Then RemoveWindow(WindowList(i))
        Next
        If map Is Nothing Then map = New MapWindowClass2(game, r.X, r.Y, r.Width, r.Height) Else map.DoRefresh()
        AddWindow(map, MapWindowID, False, r)
        AddWindow(New ResourceWindowClass2(game, map, r), TopBarID, False, New Rectangle(0, 0, game.ScreenWidth, 75))
        AddWindow(New RightSideBar(game, r.Height, map, r), RightBarID, False, New Rectangle(r.Right, r.Y, 320, r.Height))
        AddWindow(New PlayExtraWindowClass2(game), BottomBarID, False, New Rectangle(0, r.Bottom, game.ScreenWidth, 150))
        If keepTab IsNot Nothing Then
            RemoveWindow(keepTab)
            ' The new top bar closes the view in history mode or while the AI moves.
            If game.EditObj.SetViewMode2 = ViewEnum.Cards Then AddWindow(keepTab, TabWindowID, False, r)
        End If
    End Sub
End Class
