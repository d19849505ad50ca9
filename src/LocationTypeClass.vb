''' <summary>
''' A location type: name, artwork, structural points and its supply base values.
''' </summary>
Public Class LocationTypeClass
    Public Name As String = ""
    Public SmallGraphic As Integer = -1
    Public PictureLT As Integer = -1
    Public PictureSprite As Integer = -1
    Public StructuralPts As Integer
    Public OnDestructLT As Integer = -1
    Public Invincible As Boolean
    Public AutoRecoverPts As Integer
    Public Logistical As Integer
    Public ProdPts As Integer
    Public isSupplyBase As Boolean
    Public isSupplySource As Boolean
    Public maxSupply As Integer
    Public maxFuel As Integer
    Public supplyRange As Integer
    Public maxEvacuate As Integer
    Public maxDestroy As Integer
End Class
