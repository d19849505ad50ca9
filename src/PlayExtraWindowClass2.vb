' Builds a full-width, 150-pixel-high bottom bar for the play screen and redraws it around the
' selected unit. The constructor takes any pending view modes from EditObj and clears them, so
' each applies once. If no unit is selected it picks one from the selected hex, then calls
' dostuff. DoRefresh settles which unit is selected, clears card and detail choices when that unit
' has changed, and redraws through dostuff. The two UDS methods share one pattern: point
' AreaX/AreaY at the selected hex, fire a rule-variable event for the unit, restore the area, and
' show the text the event left in UDSbottomText.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Web.HttpUtility

Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass

    ''' <summary>
    ''' View mode taken from EditObj.SetViewMode at construction; it is 0 when none was pending.
    ''' </summary>
    Dim CurrentView As Integer
    Dim currentView4 As Integer
    Dim w As Integer
    Dim h As Integer
    Dim lastunit As Integer
    Dim playcardid As Integer
    Dim playcard2id As Integer
    Dim fakeid As Integer
    Dim detailnr As Integer
    Dim detailnr2 As Integer
    Dim detailnr3 As Integer
    Dim detailnr2Top As Integer
    Dim rlistobj As ListClass
    Dim rlist2obj As ListClass
    Dim rlist3obj As ListClass
    Dim rlist4obj As ListClass
    Dim rlist5obj As ListClass
    Dim rlist6obj As ListClass
    Dim rlistid As Integer
    Dim rlist2id As Integer
    Dim rlist3id As Integer
    Dim rlist4id As Integer
    Dim rlist5id As Integer
    Dim rlist6id As Integer
    Dim tSelectX As Integer
    Dim tSelectY As Integer
    Dim tSelectMap As Integer
    Dim tCornerX As Integer
    Dim tCornerY As Integer
    Dim sfid1 As Integer
    Dim sfid2 As Integer
    Dim sfid3 As Integer
    Dim sfid1b As Integer
    Dim sfid2b As Integer
    Dim sfid3b As Integer
    Dim viewingtrooptab As Boolean
    Dim extraTabId As Integer
    Dim smallTabId As Integer
    Dim leftTab1 As Integer
    Dim leftTab2 As Integer
    Dim leftTab3 As Integer
    Dim midTab1 As Integer
    Dim midTab2 As Integer
    Dim midTab3 As Integer
    Dim midTab4 As Integer
    Dim midTab5 As Integer
    Dim midTab6 As Integer

    Dim SOretr(9) As Integer
    Dim SOsup(9) As Integer
    Dim SOrepl(9) As Integer
    Dim SOintercept(9) As Integer
    Dim SOmode(9) As Integer

    ''' <summary>
    ''' Handles of sub parts added to this window. dostuff removes each nonzero one and resets it to
    ''' 0 before redrawing, so no part from an earlier draw is left behind.
    ''' </summary>
    Dim stand1 As Integer
    Dim stand1b As Integer
    Dim stand2 As Integer
    Dim stand3 As Integer
    Dim stand4 As Integer
    Dim pageNr As Integer = 1

    Public Sub New(ByRef tGame As GameClass, Optional screenbitmap As Bitmap = Nothing, Optional ByVal sx As Integer = -1, Optional ByVal sy As Integer = -1)
        MyBase.New(tGame, tGame.ScreenWidth, 150, -1, tGame.MARCBOTBAR, False, 0, True, "", True, Nothing, -1, -1, False)
        w = tGame.ScreenWidth
        h = 150

        BlockBlit = True
        CurrentView = 0
        currentView4 = 0

        If (game.EditObj.SetViewMode > 0) Then
            CurrentView = game.EditObj.SetViewMode
            game.EditObj.SetViewMode = 0
        End If
        If (game.EditObj.SetViewMode4 > 0) Then
            currentView4 = game.EditObj.SetViewMode4
            game.EditObj.SetViewMode4 = 0
        End If

        ' Only runs when a hex is selected and no unit is. It takes the entry at index UnitCounter
        ' of that hex's UnitList, the last listed unit, as the selection.
        If (game.SelectX > -1 And game.SelectY > -1 And game.EditObj.UnitSelected = -1) Then
            If (game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter > -1) Then
                game.EditObj.UnitSelected = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitList(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter)
            End If
        End If
        detailnr = -1
        detailnr2 = -1
        detailnr3 = -1
        detailnr2Top = 0
        cardsel = -1
        cardhover = -1
        ' SetViewMode4 is cleared again here, so it is zero on leaving the constructor whether or
        ' not the block above ran.
        game.EditObj.SetViewMode4 = 0

        viewingtrooptab = False
        dostuff()
    End Sub

    Public Overrides Sub DoRefresh()

        ' A unit with X = -1 is not on a map hex, so the selection is replaced by its OnBoard
        ' value. Only one step is taken; if that unit also has X = -1, it stays selected.
        If (game.EditObj.UnitSelected > -1) Then
            If (game.Data.UnitObj(game.EditObj.UnitSelected).X = -1) Then game.EditObj.UnitSelected = game.Data.UnitObj(game.EditObj.UnitSelected).OnBoard
        End If
        ' A different selected unit resets the card and detail choices to -1 before redrawing.
        ' detailnr2Top is left as it is.
        If (lastunit <> game.EditObj.UnitSelected) Then

            cardsel = -1
            detailnr = -1
            detailnr2 = -1
            detailnr3 = -1
            cardhover = -1

        End If
        dostuff()
    End Sub

    Public Sub dostuff()
        Dim g As Graphics
        Dim i, ty As Integer

        If (stand1 > 0) Then
            RemoveSubPart(stand1)
            stand1 = 0
        End If
        If (stand1b > 0) Then
            RemoveSubPart(stand1b)
            stand1b = 0
        End If
        If (stand2 > 0) Then
            RemoveSubPart(stand2)
            stand2 = 0
        End If
        If (stand3 > 0) Then
            RemoveSubPart(stand3)
            stand3 = 0
        End If
        If (stand4 > 0) Then
            RemoveSubPart(stand4)
            stand4 = 0
        End If


        If (sfid1 > 0) Then
            RemoveSubPart(sfid1)
            sfid1 = 0
        End If
        If (sfid2 > 0) Then
            RemoveSubPart(sfid2)
            sfid2 = 0
        End If
        If (sfid3 > 0) Then
            RemoveSubPart(sfid3)
            sfid3 = 0
        End If
        If (sfid1b > 0) Then
            RemoveSubPart(sfid1b)
            sfid1b = 0
        End If
        If (sfid2b > 0) Then
            RemoveSubPart(sfid2b)
            sfid2b = 0
        End If
        If (sfid3b > 0) Then
            RemoveSubPart(sfid3b)
            sfid3b = 0
        End If


        ' The background is rebuilt and mouse areas are cleared on each call, so everything below
        ' is drawn from scratch.
        NewBackGroundAndClearAll(w, h, game.MARCBOTBAR)
        ClearMouse()
        g = Graphics.FromImage(OwnBitmap)
        i = 0
        ty = 0

        ' Tiles the horizontal bar graphic in 256-pixel steps from x = 0. At a width of 1920 that
        ' is 8 tiles, the last drawn at x = 1792.
        While i < (game.ScreenWidth)
            Dim tbmp As Bitmap

            tbmp = BitmapStore.GetBitmap(game.DC4_SMALLBARHORIZ, 0)
            DrawMod.DrawSimple(g, tbmp, i, ty)
            i += 256
        End While
        ' Unit info and the troop tab are drawn only when HideUnit is nonzero and a unit is
        ' selected. Otherwise only the tiled bar remains.
        If (game.EditObj.HideUnit <> 0) Then
            If (game.EditObj.UnitSelected > -1) Then
                DrawUnitInfo1280(g, game.EditObj.UnitSelected)
            End If

            If (game.EditObj.UnitSelected > -1) Then
                TroopTab1280(g)
            End If

        End If

        g.Dispose()
    End Sub

    Public Sub SmallRightUds(ByVal g As Graphics)
        Dim trigger As Integer
        Dim ax, ay, midx As Integer

        ' Right edge of a centred 1024-wide block. At w = 1920, (1920 - 1024) / 2 = 448, plus 1024
        ' gives 1472, so the part is placed at x = 1344.
        midx = CInt((w - 1024) / 2)
        midx += 1024

        trigger = CInt(Val(game.Data.RuleVar(450)))
        ax = game.EditObj.AreaX
        ay = game.EditObj.AreaY
        ' The event reads the area coordinates, so they point at the selected hex only for the
        ' call. They are put back right after, leaving EditObj's area as it was.
        game.EditObj.AreaX = game.SelectX
        game.EditObj.AreaY = game.SelectY
        game.EventRelatedObj.DoCheckSpecificEvent(trigger, 0, 0, game.EditObj.UnitSelected, 0, 0, 0, 0, 0, False)
        game.EditObj.AreaX = ax
        game.EditObj.AreaY = ay
        ' The 154 by 210 part is built from the UDSbottomText produced by the event above.
        smallTabId = AddSubPart(New UDSPartClass(game, 154, 210, game.EditObj.UDSbottomText, OwnBitmap, midx - 128, 7, True, False, False, False, False, False), midx - 128, 7, 154, 210, 1)
    End Sub

    Public Sub UnitUDSBottomTab(ByVal g As Graphics)
        Dim trigger As Integer, ax, ay, midx As Integer
        Dim smalltrigger As Integer
        ' Here midx is the left edge of the centred 1024 block. The 1280-wide part starts 128
        ' pixels to its left; at w = 1920 that is x = 320, ending at 1600.
        midx = CInt((w - 1024) / 2)
        trigger = CInt(Val(game.Data.RuleVar(410)))
        ax = game.EditObj.AreaX
        ay = game.EditObj.AreaY
        game.EditObj.AreaX = game.SelectX
        game.EditObj.AreaY = game.SelectY
        game.EventRelatedObj.DoCheckSpecificEvent(trigger, 0, 0, game.EditObj.UnitSelected, 0, 0, 0, 0, 0, False)
        game.EditObj.AreaX = ax
        game.EditObj.AreaY = ay


        TroopTab(g, -26, 4)

        extraTabId = AddSubPart(New UDSPartClass(game, 1280, 210, game.EditObj.UDSbottomText, OwnBitmap, midx - 128, 7, True, False, False, False, False, False), midx - 128, 7, 1280, 210, 1)

        smalltrigger = -1
        ' The narrow tab is added only when the screen is at least 1920 wide and rule variable 450
        ' is positive. At w = 1920 it sits at 448 + 16 + 1280 - 128 = 1616, which is 16 pixels
        ' past the wide part's end.
        If (game.Data.RuleVar(450) > 0 And game.ScreenWidth >= 1920) Then
            smalltrigger = CInt(Val(game.Data.RuleVar(450)))
        End If
        If (smalltrigger > 0) Then
            ax = game.EditObj.AreaX
            ay = game.EditObj.AreaY
            game.EditObj.AreaX = game.SelectX
            game.EditObj.AreaY = game.SelectY
            ' This second event runs after the wide part was created, and the narrow part is built
            ' from the UDSbottomText it leaves.
            game.EventRelatedObj.DoCheckSpecificEvent(smalltrigger, 0, 0, game.EditObj.UnitSelected, 0, 0, 0, 0, 0, False)
            game.EditObj.AreaX = ax
            game.EditObj.AreaY = ay
            smallTabId = AddSubPart(New UDSPartClass(game, 154, 210, game.EditObj.UDSbottomText, OwnBitmap, midx + 16 + 1280 - 128, 7, True, False, False, False, False, False), midx + 16 + 1280 - 128, 7, 154, 210, 1)
        End If
    End Sub


End Class
