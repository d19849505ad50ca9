''' <summary>
''' A subformation: a quantity of one SF type (troops or equipment) of one people, held by a unit.
''' </summary>
Public Class SFClass
    Public Type As Integer
    Public Qty As Integer
    Public People As Integer
    Public MoveType As Integer
    Public Xp As Integer
    Public Rdn As Integer
    Public OffMod As Integer
    Public DefMod As Integer
    Public EP As Integer
    Public Ap As Integer
    Public Mor As Integer
    Public CurrentEntrench As Integer
    Public Vigor As Integer
End Class
