''' <summary>
''' Checks that SortListArray orders ListItem objects in an ArrayList by their fourth constructor
''' argument, ignoring case. Built with True it sorts ascending, and with False it sorts descending.
''' Ids reads the IDs back in list order so a whole ordering can be compared in one assertion.
''' </summary>
Public Class ListItemTests
    <Fact>
    Public Sub AscendingSortsBySortNameIgnoringCase()
        Dim items As New ArrayList From {
            New ListItem(1, "Zulu", "", "bravo"),
            New ListItem(2, "Alpha", "", "Charlie"),
            New ListItem(3, "Mike", "", "ALPHA")}
        items.Sort(New SortListArray(True))
        ' ALPHA, bravo, Charlie gives 3, 1, 2: upper-case ALPHA still comes first, so case plays
        ' no part in the order.
        Assert.Equal({3, 1, 2}, Ids(items))
    End Sub

    <Fact>
    Public Sub DescendingSortsBySortNameInReverse()
        Dim items As New ArrayList From {
            New ListItem(1, "alpha", "", "z"),
            New ListItem(2, "Charlie", "", "a"),
            New ListItem(3, "Bravo")}
        items.Sort(New SortListArray(False))
        ' Item 3, built without a fourth argument, is expected between "z" and "a" in the
        ' descending order.
        Assert.Equal({1, 3, 2}, Ids(items))
    End Sub

    Private Function Ids(ByVal items As ArrayList) As Integer()
        ' VB takes the upper bound, so Count - 1 gives exactly Count slots, and an empty list
        ' gives a zero-length array.
        Dim res(items.Count - 1) As Integer
        For i As Integer = 0 To items.Count - 1
            res(i) = CType(items(i), ListItem).ID
        Next
        Return res
    End Function
End Class
