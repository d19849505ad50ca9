''' <summary>
''' A string list: a table of strings with an id. Length is the last row index (-1 = empty) and
''' Width the last column index.
''' </summary>
Public Class StringListClass
    Public ID As Integer
    Public Name As String = ""
    Public Length As Integer = -1
    Public Width As Integer
    Public Data(,) As String

    Public Sub New()
        ReDim Data(0, 0)
    End Sub

    Public Sub New(ByVal id As Integer, ByVal name As String, ByVal width As Integer)
        Me.ID = id
        Me.Name = name
        Me.Width = width
        ReDim Data(0, width)
    End Sub

    ''' <summary>Adds an empty row (all columns "") and returns its index (the new Length).</summary>
    Public Function AddRow() As Integer
        Length += 1
        Dim nd(Length, Width) As String
        For r As Integer = 0 To Length
            For c As Integer = 0 To Width
                If r < Length AndAlso r <= Data.GetUpperBound(0) AndAlso c <= Data.GetUpperBound(1) Then nd(r, c) = Data(r, c) Else nd(r, c) = ""
            Next
        Next
        Data = nd
        Return Length
    End Function

    ''' <summary>Column retCol of the first row whose column col equals value; "" when none.</summary>
    Public Function GetData(ByVal col As Integer, ByVal value As Object, ByVal retCol As Integer) As String
        Dim v As String = Convert.ToString(value)
        For r As Integer = 0 To Length
            If Data(r, col) = v Then Return Data(r, retCol)
        Next
        Return ""
    End Function

    ''' <summary>Column retCol of the first row whose column col1 equals value1 and col2 equals value2; "" when none.</summary>
    Public Function GetData2(ByVal col1 As Integer, ByVal value1 As Object, ByVal col2 As Integer, ByVal value2 As Object, ByVal retCol As Integer) As String
        Dim v1 As String = Convert.ToString(value1)
        Dim v2 As String = Convert.ToString(value2)
        For r As Integer = 0 To Length
            If Data(r, col1) = v1 AndAlso Data(r, col2) = v2 Then Return Data(r, retCol)
        Next
        Return ""
    End Function
End Class
