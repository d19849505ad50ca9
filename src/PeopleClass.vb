''' <summary>
''' A people (nationality of troops): name, colour tint (-1 = none) and national artwork.
''' </summary>
Public Class PeopleClass
    Public Name As String = ""
    Public Red As Integer = -1
    Public Green As Integer = -1
    Public Blue As Integer = -1
    Public RegCol As Integer = -1
    Public BaseMorale As Integer
    Public ExtraGraphicUse As Integer = -1
    Public NationalFileName As String = ""
    Public NationalSpriteID As Integer = -1
    Public SidewaysSpriteID As Integer = -1
    Public SidewaysSpriteID2 As Integer = -1
    Public SidewaysSpriteID3 As Integer = -1
    Public SidewaysSpriteID4 As Integer = -1
End Class
