''' <summary>
''' A hex position (x, y on map) with a flag telling whether it lies on the map; routines that
''' return a pair of numbers use x and y for them.
''' </summary>
Public Structure Coordinate
    Public x As Integer
    Public y As Integer
    Public map As Integer
    Public onmap As Boolean
End Structure
