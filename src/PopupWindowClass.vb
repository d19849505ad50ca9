''' <summary>
''' Base of the popups: a w x h window centred on the screen over the window that opened it
''' (LowerWindow, LowerRect), drawn by dostuff, which DoRefresh calls again. It holds what the
''' popups share: the framed background with its title, the text buttons along the bottom edge, the
''' hit tests of a click on a sub-part or a list row, and the returns that close or redraw a popup.
''' </summary>
Public Class PopupWindowClass
    Inherits WindowClass

    Protected PopupW As Integer
    Protected PopupH As Integer
    ' The id of the button that closes the popup (CLOSE or OK), 0 when there is none.
    Protected closeId As Integer

    ''' <summary>The popup of w x h, centred; the derived class calls dostuff when its own fields are set.</summary>
    Public Sub New(ByRef tGame As GameClass, ByVal w As Integer, ByVal h As Integer, ByRef tLowerWindow As WindowClass, ByRef tLowerRect As Rectangle)
        MyBase.New(tGame, w, h, 8, -1, False, 0, True, "", False, Nothing, Math.Max(0, (tGame.ScreenWidth - w) \ 2), Math.Max(0, (tGame.ScreenHeight - h) \ 2), True)
        PopupW = w
        PopupH = h
        LowerWindow = tLowerWindow
        LowerRect = tLowerRect
    End Sub

    Public Overrides Sub DoRefresh()
        dostuff()
    End Sub

    ''' <summary>Draws the popup anew: background, sub-parts and mouse areas.</summary>
    Public Overridable Sub dostuff()
    End Sub

    ''' <summary>A fresh background with no sub-parts nor mouse areas.</summary>
    Protected Sub ClearPopup()
        NewBackGroundAndClearAll(PopupW, PopupH, -1)
        ClearMouse()
    End Sub

    ''' <summary>The dark framed background, and title centred at the top unless it is "".</summary>
    Protected Sub DrawFrame(ByVal g As Graphics, ByVal title As String)
        DrawMod.DrawBlock(g, 0, 0, PopupW, PopupH, 25, 25, 25, 245)
        DrawMod.DrawRectangle(g, 0, 0, PopupW, PopupH, 160, 150, 120, 255, 2)
        If title <> "" Then DrawMod.DrawTextColouredBradatroCenter(g, title, game.BradatroFont3, PopupW \ 2, 12, Color.White)
    End Sub

    ''' <summary>
    ''' A text button of w x 30 at x on the bottom edge: clickable with tip as tooltip when why is ""
    ''' (returns its id), else greyed with why as tooltip (returns 0).
    ''' </summary>
    Protected Function AddTextButton(ByVal caption As String, ByVal w As Integer, ByVal tip As String, ByVal x As Integer, Optional ByVal why As String = "") As Integer
        Dim y As Integer = PopupH - 45
        If why <> "" Then
            AddSubPart(New TextButtonPartClass(caption, w, why, OwnBitmap, x, y, True, False, 30, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0), x, y, w, 30, 0)
            Return 0
        End If
        Return AddSubPart(New TextButtonPartClass(caption, w, tip, OwnBitmap, x, y, False, False, 30, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0), x, y, w, 30, 1)
    End Function

    ''' <summary>
    ''' No click goes to the windows below. A click on the close button closes the popup; one on
    ''' another sub-part goes to PartClicked, one on a list row (click code 1000 or more) to RowClicked.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim ret As New WindowReturnClass
        ret.NoMouseClickBelow = True
        Dim id As Integer = ClickedPart(x, y)
        If id > 0 And id = closeId Then Return CloseReturn(ret)
        If id > 0 Then Return PartClicked(id, x, y, b, ret)
        Dim row As Integer = ClickedRow(x, y)
        If row > -1 Then Return RowClicked(row, ret)
        Return ret
    End Function

    ''' <summary>Handles a click at (x, y) on the sub-part with id id (not the close button); returns ret.</summary>
    Protected Overridable Function PartClicked(ByVal id As Integer, ByVal x As Integer, ByVal y As Integer, ByVal b As Integer, ByVal ret As WindowReturnClass) As WindowReturnClass
        Return ret
    End Function

    ''' <summary>Handles a click on the list row with click code row; returns ret.</summary>
    Protected Overridable Function RowClicked(ByVal row As Integer, ByVal ret As WindowReturnClass) As WindowReturnClass
        Return ret
    End Function

    ''' <summary>The SubPartID of the first sub-part under (x, y), 0 when there is none.</summary>
    Public Function ClickedPart(ByVal x As Integer, ByVal y As Integer) As Integer
        For i As Integer = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then Return SubPartID(i)
        Next
        Return 0
    End Function

    ''' <summary>The click code (1000 or more: a list row) of the first such mouse area under (x, y), -1 when none.</summary>
    Protected Function ClickedRow(ByVal x As Integer, ByVal y As Integer) As Integer
        For i As Integer = 0 To MouseCounter
            If MouseRect(i).Contains(x, y) And MouseData(i) >= 1000 Then Return MouseData(i)
        Next
        Return -1
    End Function

    ''' <summary>ret with the command that closes the popup (6, 0).</summary>
    Protected Function CloseReturn(ByVal ret As WindowReturnClass) As WindowReturnClass
        ret.AddCommand(6, 0)
        ret.SetFlag(True)
        Return ret
    End Function

    ''' <summary>Redraws the popup; ret asks for a repaint, with refreshMap also of the map window.</summary>
    Protected Function RedrawReturn(ByVal ret As WindowReturnClass, ByVal refreshMap As Boolean) As WindowReturnClass
        dostuff()
        If refreshMap Then ret.AddCommand(4, ScreenClass.MapWindowID)
        ret.SetFlag(True)
        Return ret
    End Function

    ''' <summary>The selected unit, -1 when none (or, with onMap, when it is not on the map).</summary>
    Protected Function SelectedUnit(Optional ByVal onMap As Boolean = False) As Integer
        Dim unr As Integer = game.EditObj.UnitSelected
        If unr < 0 Or unr > game.Data.UnitCounter Then Return -1
        If onMap AndAlso game.Data.UnitObj(unr).X < 0 Then Return -1
        Return unr
    End Function

    ''' <summary>The window that opened a bridge popup (EditObj.form3windowClass), else the window below.</summary>
    Protected Function CallingWindow() As WindowClass
        If Not IsNothing(game.EditObj.form3windowClass) Then Return game.EditObj.form3windowClass
        Return LowerWindow
    End Function

    ''' <summary>A figure as shown: v, or "?" when it is not known (fog of war).</summary>
    Protected Shared Function Fig(ByVal v As String, ByVal known As Boolean) As String
        If Not known Then Return "?"
        Return v
    End Function

    ''' <summary>A list row of w x (rowH - 2) at (x, y), lit when selected, with s at its left.</summary>
    Protected Sub DrawListRow(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal rowH As Integer, ByVal s As String, ByVal selected As Boolean, Optional ByVal textDy As Integer = 2)
        If selected Then DrawMod.DrawBlock(g, x, y, w, rowH - 2, 90, 80, 50, 255) Else DrawMod.DrawBlock(g, x, y, w, rowH - 2, 45, 45, 45, 255)
        DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont5, x + 4, y + textDy, Color.White)
    End Sub
End Class
