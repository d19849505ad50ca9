''' <summary>
''' An item type that locations can produce; Blocked = it cannot be produced.
''' </summary>
Public Class ItemTypeClass
    Public Name As String = ""
    Public Blocked As Boolean
End Class
