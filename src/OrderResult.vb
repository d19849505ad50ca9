''' <summary>
''' The outcome of an order check or an order: OK, and a number the order hands back.
''' </summary>
Public Class OrderResult
    Public OK As Boolean
    Public Data As Integer
End Class
