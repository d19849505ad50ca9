''' <summary>
''' The panel that shows the text scenario events write into EditObj.UDSbottomText. It reads the
''' same [element] markup as DynamicArea; Click returns the [event] id of the element clicked
''' (-1 for none), which the window runs as a scenario event.
''' </summary>
Public Class UDSPartClass
    Inherits DynamicArea

    ' The six flags (True, then False five times) are the same at every caller and change nothing.
    Public Sub New(ByVal tgame As GameClass, ByVal twidth As Integer, ByVal theight As Integer, ByVal tudsText As String,
                   ByVal parentBitmap As Bitmap, ByVal x As Integer, ByVal y As Integer,
                   Optional ByVal unused1 As Boolean = True, Optional ByVal unused2 As Boolean = False,
                   Optional ByVal unused3 As Boolean = False, Optional ByVal unused4 As Boolean = False,
                   Optional ByVal unused5 As Boolean = False, Optional ByVal unused6 As Boolean = False)
        MyBase.New(tgame, twidth, theight, tudsText, parentBitmap, x, y)
    End Sub
End Class
