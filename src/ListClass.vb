''' <summary>
''' The rows of a list shown by ListSubPartClass: a name, a value (the id handed back on a click),
''' up to four text columns, a colour code, an icon and an extra code per row.
''' </summary>
Public Class ListClass
    Public ListCounter As Integer = -1
    Public ListName() As String
    Public ListValue() As Integer
    Public ListData() As String
    Public ListData2() As String
    Public ListData3() As String
    Public ListData4() As String
    Public ListColor() As Integer
    Public ListBitmap() As Bitmap
    Public ListExtra() As Integer

    Public Sub New()
        ReDim ListName(0)
        ReDim ListValue(0)
        ReDim ListData(0)
        ReDim ListData2(0)
        ReDim ListData3(0)
        ReDim ListData4(0)
        ReDim ListColor(0)
        ReDim ListBitmap(0)
        ReDim ListExtra(0)
    End Sub

    Public Sub add(ByVal tname As String, ByVal tvalue As Integer, Optional ByVal tdata As String = "", Optional ByVal tdata2 As String = "", Optional ByVal tdata3 As String = "", Optional ByVal tdata4 As String = "", Optional ByVal tcolor As Integer = -1, Optional ByVal tbitmap As Bitmap = Nothing, Optional ByVal textra As Integer = -1)
        ListCounter += 1
        ReDim Preserve ListName(ListCounter)
        ReDim Preserve ListValue(ListCounter)
        ReDim Preserve ListData(ListCounter)
        ReDim Preserve ListData2(ListCounter)
        ReDim Preserve ListData3(ListCounter)
        ReDim Preserve ListData4(ListCounter)
        ReDim Preserve ListColor(ListCounter)
        ReDim Preserve ListBitmap(ListCounter)
        ReDim Preserve ListExtra(ListCounter)
        ListName(ListCounter) = tname
        ListValue(ListCounter) = tvalue
        ListData(ListCounter) = tdata
        ListData2(ListCounter) = tdata2
        ListData3(ListCounter) = tdata3
        ListData4(ListCounter) = tdata4
        ListColor(ListCounter) = tcolor
        ListBitmap(ListCounter) = tbitmap
        ListExtra(ListCounter) = textra
    End Sub
End Class
