''' <summary>
''' The font families the counters and bars draw with (GameClass.FontCol): installed families taken
''' by name, as libgdiplus draws text in a PrivateFontCollection's fonts as empty boxes. A name that
''' is not installed gives the generic sans serif.
''' </summary>
Public Class FontCollectionClass
    Public Families() As FontFamily

    Public Sub New(ByVal ParamArray names() As String)
        ReDim Families(names.GetUpperBound(0))
        For i As Integer = 0 To names.GetUpperBound(0)
            Try
                Families(i) = New FontFamily(names(i))
            Catch
                Families(i) = FontFamily.GenericSansSerif
            End Try
        Next
    End Sub
End Class
