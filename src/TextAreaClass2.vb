''' <summary>
''' The windows' text box: a TextAreaClass with light text, placed as a sub-part over the
''' parent's bitmap (lines x rowHeight high).
''' </summary>
Public Class TextAreaClass2
    Inherits TextAreaClass

    ' Arguments 10 to 22 are the same flags and zeros at every caller and change nothing here.
    Public Sub New(ByVal tgame As GameClass, ByVal twidth As Integer, ByVal tlines As Integer, ByVal tfont As Font,
                   ByVal ttext As String, ByVal trowHeight As Integer, ByVal backBitmap As Bitmap,
                   ByVal x As Integer, ByVal y As Integer, Optional ByVal unused1 As Boolean = False,
                   Optional ByVal unused2 As Boolean = False, Optional ByVal ttopLine As Integer = 0,
                   Optional ByVal unused3 As Boolean = False, Optional ByVal unused4 As Integer = 0,
                   Optional ByVal unused5 As Integer = 0, Optional ByVal unused6 As Integer = 0,
                   Optional ByVal unused7 As Integer = 0, Optional ByVal unused8 As Boolean = True,
                   Optional ByVal unused9 As Boolean = False, Optional ByVal unused10 As Boolean = False,
                   Optional ByVal unused11 As Boolean = True, Optional ByVal unused12 As Boolean = False)
        MyBase.New()
        Setup(tgame, twidth, tlines, tfont, ttext, Color.White, ttopLine, trowHeight, backBitmap, x, y, False)
    End Sub
End Class
