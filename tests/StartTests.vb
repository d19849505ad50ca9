''' <summary>
''' Starts the sample game through TestGame, then checks that the unit counter is at least 7 and
''' that the four main play-screen windows are open.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub StartBuildsThePlayScreenWithTheSample()
        Dim game As GameClass = TestGame.Start()
        Assert.True(game.Data.UnitCounter >= 7)
        Assert.NotNull(TestGame.Win(Of ResourceWindowClass2)(game))
        Assert.NotNull(TestGame.Win(Of MapWindowClass2)(game))
        Assert.NotNull(TestGame.Win(Of RightSideBar)(game))
        Assert.NotNull(TestGame.Win(Of PlayExtraWindowClass2)(game))
    End Sub
End Class
