''' <summary>
''' The Cards view (TabCardsWindowClass2) and the card popups driven through their own handlers, their
''' commands carried out by the screen: a card that targets a hex (popup 1, chosen on the map), one
''' that targets a unit (popup 3), one played directly, the greyed PLAY with short PP, closing the
''' view, and a unit's hand card from the right side bar (popup 2). Sample hand of regime 0: cards
''' 0 Air Strike (hex, 20 PP), 1 Rally (unit, 10), 2 Propaganda (direct, 5, +5 PP), 4 General
''' Offensive (80 PP); I Corps HQ's historical holds 3 Dig In and 1 Rally.
''' </summary>
Public Class CardsTests

    ' Starts the game and opens the Cards view with F6.
    Private Function OpenView(ByRef game As GameClass) As TabCardsWindowClass2
        game = TestGame.Start()
        game.FormRef.Screeny.HandleKeyPress(117)
        Dim tab As TabCardsWindowClass2 = TestGame.Win(Of TabCardsWindowClass2)(game)
        Assert.NotNull(tab)
        Return tab
    End Function

    ' The first text button of win with this text, -1 when there is none.
    Private Function Button(ByVal win As WindowClass, ByVal text As String) As Integer
        For i As Integer = 0 To win.SubPartCounter
            If TypeOf win.SubPartList(i) Is TextButtonPartClass AndAlso CType(win.SubPartList(i), TextButtonPartClass).Text = text Then Return i
        Next
        Return -1
    End Function

    Private Sub ClickButton(ByVal game As GameClass, ByVal win As WindowClass, ByVal text As String)
        Dim i As Integer = Button(win, text)
        Assert.True(i > -1, "no button " & text)
        TestGame.ClickSubPart(game, win, i)
    End Sub

    ' Opens the close-up of card id cardId in the view (choosing its category first) and clicks PLAY CARD.
    Private Sub PlayFromView(ByVal game As GameClass, ByVal tab As TabCardsWindowClass2, ByVal cardId As Integer)
        Dim slot As Integer = Array.IndexOf(game.Data.RegimeObj(0).ActionCard, cardId)
        TestGame.ClickArea(game, tab, 1000 + game.Data.ActionCardObj(cardId).Category)
        TestGame.ClickArea(game, tab, 100 + slot)
        ClickButton(game, tab, "PLAY CARD")
    End Sub

    ' Clicks hex (x, y) of the map window with button b.
    Private Sub ClickHex(ByVal game As GameClass, ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1)
        Dim map As MapWindowClass2 = TestGame.Win(Of MapWindowClass2)(game)
        Dim f As Single = CustomBitmapClass.HexScale(game.EditObj.Zoom)
        Dim px As Integer = CInt(((x - game.CornerX) * 96 + 64) * f)
        Dim py As Integer = CInt(((y - game.CornerY) * 96 + (x Mod 2) * 48 + 48) * f)
        TestGame.Click(game, map, px, py, b)
    End Sub

    ' The text the open message popup shows.
    Private Function MessageShown(ByVal game As GameClass) As String
        Dim p As PopupMessageWindowClass = TestGame.Win(Of PopupMessageWindowClass)(game)
        Assert.NotNull(p)
        Dim title As String = "", text As String = ""
        p.GetContent(title, text)
        Return text
    End Function

    <Fact>
    Public Sub HexCardIsPlayedOnAMarkedHexChosenOnTheMap()
        Dim game As GameClass = Nothing
        Dim tab As TabCardsWindowClass2 = OpenView(game)
        PlayFromView(game, tab, 0)
        ' The view shuts and the map takes the choice.
        Assert.Null(TestGame.Win(Of TabCardsWindowClass2)(game))
        Assert.True(game.EditObj.MapPopupMode)
        Assert.Equal(1, game.EditObj.PopupValue)

        ' An own hex is not marked: nothing happens.
        ClickHex(game, 3, 4)
        Assert.True(game.EditObj.MapPopupMode)
        Assert.Equal(50, game.Data.RegimeObj(0).ResPts)

        ClickHex(game, 8, 4)
        Assert.False(game.EditObj.MapPopupMode)
        Assert.Equal(30, game.Data.RegimeObj(0).ResPts)
        Assert.Equal({1, 2, 4}, Upto(game.Data.RegimeObj(0).ActionCard, game.Data.RegimeObj(0).ActionCardCounter))
        Assert.Equal(0, game.Data.MapObj(0).HexObj(9, 4).AreaCode(0))
        Assert.Equal("Air strike on 8,4.", MessageShown(game))
    End Sub

    <Fact>
    Public Sub UnitCardIsPlayedOnAMarkedUnit()
        Dim game As GameClass = Nothing
        Dim tab As TabCardsWindowClass2 = OpenView(game)
        PlayFromView(game, tab, 1)
        Assert.Null(TestGame.Win(Of TabCardsWindowClass2)(game))
        Assert.Equal(3, game.EditObj.PopupValue)
        Assert.True(game.Data.UnitObj(1).TempUnitSelectable)

        ' An enemy unit is not marked.
        ClickHex(game, 8, 4)
        Assert.True(game.EditObj.MapPopupMode)

        ClickHex(game, 5, 3)
        Assert.False(game.EditObj.MapPopupMode)
        Assert.Equal(40, game.Data.RegimeObj(0).ResPts)
        Assert.Equal(2, game.Data.RegimeObj(0).ActionCardCounter)
        Assert.False(game.Data.UnitObj(1).TempUnitSelectable)
        Assert.Equal("1st Rifle Division rallies.", MessageShown(game))
    End Sub

    <Fact>
    Public Sub DirectCardIsPlayedAtOnceAndTheViewDropsItAfterItsMessage()
        Dim game As GameClass = Nothing
        Dim tab As TabCardsWindowClass2 = OpenView(game)
        PlayFromView(game, tab, 2)
        ' 5 PP paid, 5 PP from the event.
        Assert.Equal(50, game.Data.RegimeObj(0).ResPts)
        Assert.Equal({0, 1, 4}, Upto(game.Data.RegimeObj(0).ActionCard, 2))
        Assert.Equal("Propaganda raises support at home.", MessageShown(game))

        ClickButton(game, TestGame.Win(Of PopupMessageWindowClass)(game), "OK")
        Assert.Null(TestGame.Win(Of PopupMessageWindowClass)(game))
        Assert.Same(tab, TestGame.Win(Of TabCardsWindowClass2)(game))
        ' No close-up and no PLAY button is left for the played card.
        Assert.Equal(-1, Button(tab, "PLAY CARD"))
    End Sub

    <Fact>
    Public Sub PlayIsGreyedWhenPPIsShortAndTheViewCloses()
        Dim game As GameClass = Nothing
        Dim tab As TabCardsWindowClass2 = OpenView(game)
        ' A click on a card, through the screen, stays in the view: the map below selects no hex.
        Dim scr As ScreenClass = game.FormRef.Screeny
        Dim at As Point = scr.WindowRect(Array.IndexOf(scr.WindowList, tab)).Location
        Dim sx As Integer = game.SelectX, sy As Integer = game.SelectY
        For m As Integer = 0 To tab.MouseCounter
            If tab.MouseData(m) = 100 + 3 Then scr.HandleMouseClick(at.X + tab.MouseRect(m).X + 5, at.Y + tab.MouseRect(m).Y + 5, 1)
        Next
        Assert.Equal(New Point(sx, sy), New Point(game.SelectX, game.SelectY))
        ClickButton(game, tab, "PLAY CARD")
        Dim i As Integer = Button(tab, "PLAY CARD")
        Assert.True(CType(tab.SubPartList(i), TextButtonPartClass).Inactive)
        Assert.Equal(50, game.Data.RegimeObj(0).ResPts)
        Assert.Equal(3, game.Data.RegimeObj(0).ActionCardCounter)
        Assert.Equal(-1, game.Data.RegimeObj(0).MessCounter)

        TestGame.ClickArea(game, tab, 999)
        Assert.Equal(0, game.EditObj.SetViewMode2)
        Assert.Null(TestGame.Win(Of TabCardsWindowClass2)(game))
    End Sub

    <Fact>
    Public Sub HandCardFromTheRightSideBarIsPlayed()
        Dim game As GameClass = TestGame.Start()
        ' A second click on the selected HQ shows its officer and hand cards (mode 1).
        ClickHex(game, 3, 4)
        ClickHex(game, 3, 4)
        Assert.Equal(1, game.EditObj.rightSideBarMode)
        TestGame.ClickArea(game, TestGame.Win(Of RightSideBar)(game), 5000)
        Dim p As PopupHandCardWindowClass = TestGame.Win(Of PopupHandCardWindowClass)(game)
        Assert.Equal(3, game.EditObj.HandCard)

        ClickButton(game, p, "PLAY")
        Assert.Equal({1}, Upto(game.Data.HistoricalUnitObj(0).HandCard, game.Data.HistoricalUnitObj(0).HandCardCounter))
        Assert.Equal("The troops dig in.", MessageShown(game))
    End Sub

    <Fact>
    Public Sub RightClickOnTheMapCancelsTheChoiceAndKeepsTheCard()
        Dim game As GameClass = Nothing
        Dim tab As TabCardsWindowClass2 = OpenView(game)
        PlayFromView(game, tab, 0)
        ClickHex(game, 8, 4, 2)
        Assert.False(game.EditObj.MapPopupMode)
        Assert.Equal(50, game.Data.RegimeObj(0).ResPts)
        Assert.Equal(3, game.Data.RegimeObj(0).ActionCardCounter)

        ' A unit's hand card goes back to its hand.
        ClickHex(game, 3, 4)
        ClickHex(game, 3, 4)
        TestGame.ClickArea(game, TestGame.Win(Of RightSideBar)(game), 5001)
        ClickButton(game, TestGame.Win(Of PopupHandCardWindowClass)(game), "PLAY")
        Assert.Equal(3, game.EditObj.PopupValue)
        Assert.Equal(0, game.Data.HistoricalUnitObj(0).HandCardCounter)
        ClickHex(game, 5, 3, 2)
        Assert.False(game.EditObj.MapPopupMode)
        Assert.Equal(50, game.Data.RegimeObj(0).ResPts)
        Assert.Equal({3, 1}, Upto(game.Data.HistoricalUnitObj(0).HandCard, game.Data.HistoricalUnitObj(0).HandCardCounter))
    End Sub

    ''' <summary>The entries 0 to counter of list.</summary>
    Private Function Upto(ByVal list As Integer(), ByVal counter As Integer) As Integer()
        Dim res(counter) As Integer
        For i As Integer = 0 To counter
            res(i) = list(i)
        Next
        Return res
    End Function
End Class
