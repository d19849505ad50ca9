''' <summary>
''' The height-map reading of one hex, as DrawHeightMap uses it: the hex's own level (cHeight),
''' its six neighbours and the heights seen towards them, the raised rivers on its sides, and the
''' contour lines (up to 3) that run through the hex.
''' Levels: a land hex has its HeightLevel (0-9). A sea hex stores its depth in HeightLevel, so its
''' level is 9 - HeightLevel (deep sea is low, shallow sea high); the sea colour lists are read
''' the same way (row n = depth n). Seen from a land hex a sea neighbour counts as level 0, seen
''' from a sea hex a land neighbour counts as level 9, and an off-map side counts as the hex's own
''' level (no contour towards the map edge). A raised river on a side (GetRiverHeight >= 1) is a
''' valley: that side is seen at most cHeight - river height (riverHeightApplied = 1 when this
''' lowered it). The contours are the levels from the lowest side seen up to cHeight - 1, at most
''' 3: lineHeightLevel(1) the lowest (outermost), lineHeightLevel(maxLines) = cHeight - 1; slots
''' past maxLines hold -999.
''' </summary>
Public Class HexHeightMapData
    Public cHeight As Integer
    Public seaHex As Boolean
    Public onmap As Boolean
    Public maxLines As Integer
    Public lineHeightLevel(3) As Integer
    Public neighbourCoord(6) As Coordinate
    Public neighbourHeight(6) As Integer
    Public HexRiverHeight(6) As Integer
    Public riverHeightApplied(6) As Integer

    Public Sub New(ByRef game As GameClass, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal forInteriorSea As Boolean)
        Dim q, s, lowest, rh As Integer

        For s = 1 To 3
            lineHeightLevel(s) = -999
        Next
        maxLines = 0
        cHeight = 0
        seaHex = False
        onmap = False
        If map < 0 Or map > game.Data.MapCounter Then Exit Sub
        If x < 0 Or y < 0 Or x > game.Data.MapObj(map).MapWidth Or y > game.Data.MapObj(map).MapHeight Then Exit Sub
        onmap = True

        seaHex = IsSeaFor(game, x, y, map, forInteriorSea)
        cHeight = LevelOf(game, x, y, map, forInteriorSea)

        For q = 1 To 6
            neighbourCoord(q) = game.HandyFunctionsObj.HexNeighbour(x, y, map, q)
            If neighbourCoord(q).onmap Then
                If seaHex Then
                    If IsSeaFor(game, neighbourCoord(q).x, neighbourCoord(q).y, neighbourCoord(q).map, forInteriorSea) Then
                        neighbourHeight(q) = LevelOf(game, neighbourCoord(q).x, neighbourCoord(q).y, neighbourCoord(q).map, forInteriorSea)
                    Else
                        neighbourHeight(q) = 9
                    End If
                Else
                    If IsSeaFor(game, neighbourCoord(q).x, neighbourCoord(q).y, neighbourCoord(q).map, forInteriorSea) Then
                        neighbourHeight(q) = 0
                    Else
                        neighbourHeight(q) = LevelOf(game, neighbourCoord(q).x, neighbourCoord(q).y, neighbourCoord(q).map, forInteriorSea)
                    End If
                End If
            Else
                neighbourHeight(q) = cHeight
            End If

            ' Raised rivers on the side q (stored in RiverType(q - 1)); only land hexes have them.
            If Not seaHex Then
                rh = game.Data.MapObj(map).HexObj(x, y).RiverType(q - 1)
                If rh > -1 Then
                    HexRiverHeight(q) = game.Data.RiverTypeObj(rh).GetRiverHeight(game, x, y, q - 1)
                    If HexRiverHeight(q) < 1 Then HexRiverHeight(q) = 0
                End If
                If HexRiverHeight(q) > 0 And cHeight > 0 Then
                    rh = Math.Max(0, cHeight - HexRiverHeight(q))
                    If rh < neighbourHeight(q) Then
                        neighbourHeight(q) = rh
                        riverHeightApplied(q) = 1
                    End If
                End If
            End If
        Next

        lowest = cHeight
        For q = 1 To 6
            If neighbourHeight(q) < lowest Then lowest = neighbourHeight(q)
        Next
        maxLines = Math.Min(3, cHeight - lowest)
        For s = 1 To maxLines
            lineHeightLevel(s) = cHeight - maxLines + s - 1
        Next
    End Sub

    ''' <summary>Sea for the height map: IsSea, unless an interior sea while drawing interior seas.</summary>
    Private Shared Function IsSeaFor(ByRef game As GameClass, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal forInteriorSea As Boolean) As Boolean
        Dim lt As Integer = game.Data.MapObj(map).HexObj(x, y).LandscapeType
        If Not game.Data.LandscapeTypeObj(lt).IsSea Then Return False
        If forInteriorSea And game.Data.LandscapeTypeObj(lt).Interior Then Return False
        Return True
    End Function

    ''' <summary>The level 0-9 of a hex: HeightLevel for land, 9 - HeightLevel (depth) for sea.</summary>
    Private Shared Function LevelOf(ByRef game As GameClass, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal forInteriorSea As Boolean) As Integer
        Dim hl As Integer = Math.Max(0, Math.Min(9, game.Data.MapObj(map).HexObj(x, y).HeightLevel))
        If IsSeaFor(game, x, y, map, forInteriorSea) Then Return 9 - hl
        Return hl
    End Function
End Class
