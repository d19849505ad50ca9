Public Class ListItemTests
    <Fact>
    Public Sub AscendingSortsBySortNameIgnoringCase()
        Dim items As New ArrayList From {
            New ListItem(1, "Zulu", "", "bravo"),
            New ListItem(2, "Alpha", "", "Charlie"),
            New ListItem(3, "Mike", "", "ALPHA")}
        items.Sort(New SortListArray(True))
        Assert.Equal({3, 1, 2}, items.Cast(Of ListItem).Select(Function(i) i.ID).ToArray())
    End Sub

    <Fact>
    Public Sub DescendingSortsByDisplayName()
        Dim items As New ArrayList From {
            New ListItem(1, "alpha", "", "z"),
            New ListItem(2, "Charlie", "", "a"),
            New ListItem(3, "Bravo")}
        items.Sort(New SortListArray(False))
        Assert.Equal({2, 3, 1}, items.Cast(Of ListItem).Select(Function(i) i.ID).ToArray())
    End Sub
End Class
