''' <summary>
''' A unit's items: id = item type, weight = quantity, in a SimpleList.
''' </summary>
Public Class ItemList
    Public list As SimpleList

    Public Sub New()
        list = New SimpleList
    End Sub
End Class
