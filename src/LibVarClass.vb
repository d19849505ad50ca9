''' <summary>
''' A library variable: a named value of a scenario library, found with Data.FindLibVar(name, lib).
''' </summary>
Public Class LibVarClass
    Public Name As String = ""
    Public LibName As String = ""
    Public value As Integer
End Class
