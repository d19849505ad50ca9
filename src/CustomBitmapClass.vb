' Holds shared drawing state (graphics targets, scratch bitmaps, fonts and hex templates) and, in
' this part, shades the edges of a land hex wherever it borders a sea hex. The neighbouring sea
' hex's height level picks each edge's colour and opacity from a ten-entry table, which a string
' list can override. Each edge is drawn as one cell of the height-map shadow sheet, sized to the
' zoom level.
Partial Public Class CustomBitmapClass

    Dim game As GameClass
    Dim g2 As Graphics
    Dim g3 As Graphics

    Dim tmpbmp2 As Bitmap
    Dim tmpbmp2b As Bitmap
    Dim tmpbmp3 As Bitmap

    Public stdFont1 As Font
    Public stdFont2 As Font
    Public Stdfont3 As Font
    Public Stdfont4 As Font
    Public stdFont1b As Font

    Public tempHex As Bitmap
    Public tempHexSmall As Bitmap
    Public tempHexMed As Bitmap
    Public tempHexBig As Bitmap

    ''' <summary>
    ''' Draws height map shading on the edges of a hex that border sea hexes
    ''' </summary>
    Sub DrawHeightMapLate(ByRef useg As Graphics, ByVal cx As Integer, ByVal cy As Integer, ByVal cmap As Integer, ByVal tx As Integer, ByVal ty As Integer, ByVal Zoom As Integer)

        'if height map not allowed then exit
        If game.AllowHeightMap = False Then Exit Sub

        Dim hFactor As Integer
        Dim tno1, tno2 As Integer
        Dim c0, c As Integer
        Dim blackedout As Boolean = False

        'don't show height map if the land is sea (or is blacked out)
        If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(cx, cy).LandscapeType).IsSea = True Then blackedout = True
        ' A sea hex or a blacked-out landscape type ends the method before any colour work is
        ' done.
        If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(cx, cy).LandscapeType).BlackedOut = True Then blackedout = True
        'skip height map if black-out mode is on
        If blackedout = True Then Exit Sub

        'get RGB colours
        Dim tS0r(9) As Single
        Dim tS0g(9) As Single
        Dim tS0b(9) As Single

        Dim tS0a(9) As Integer

        hFactor = 0

        ' Default opacities fall by 10 per step, from 90 at index 0 to 0 at index 9. The RGB
        ' arrays stay at 0, so without a string list the shading is black.
        tS0a(0) = 90
        tS0a(1) = 80
        tS0a(2) = 70
        tS0a(3) = 60
        tS0a(4) = 50
        tS0a(5) = 40
        tS0a(6) = 30
        tS0a(7) = 20
        tS0a(8) = 10
        tS0a(9) = 0

        tno1 = 0
        tno2 = 9

        Dim d As Integer = -1
        ' A positive rule variable 416 names a string list whose rows give red, green and blue
        ' (0–255, scaled to 0–1) and alpha for each table entry.
        If game.Data.RuleVar(416) > 0 Then
            d = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(416)))
        End If

        If d > -1 Then

            Dim loopcnt As Integer = 0
            Dim maxpnt As Integer = game.Data.StringListObj(d).Length

            For c0 = loopcnt To maxpnt
                c = c0
                ' Rows fill the table in reverse, so row 0 sets index 9 and row 9 sets index 0.
                c = 9 - c0

                tS0r(c) = Val(game.Data.StringListObj(d).Data(c0, 0)) / 255
                tS0g(c) = Val(game.Data.StringListObj(d).Data(c0, 1)) / 255
                tS0b(c) = Val(game.Data.StringListObj(d).Data(c0, 2)) / 255
                tS0a(c) = Val(game.Data.StringListObj(d).Data(c0, 3))

            Next c0

        End If

        Dim sx As Integer
        Dim sy As Integer

        ' Zoom 0 gives 64x48 cells, -1 gives 32x24, and any other value gives 128x96.
        If Zoom = 0 Then
            sx = 64
            sy = 48
        ElseIf Zoom = -1 Then
            sx = 32
            sy = 24
        Else
            sx = 128
            sy = 96
        End If

        Dim c_theta As Integer
        Dim c1, c2 As Integer
        For c_theta = 1 To 6
            Dim u5 As Coordinate = game.HandyFunctionsObj.HexNeighbour(cx, cy, board_direction.C, c_theta)
            'only draw border round sea hexes
            If u5.onmap = True Then
                If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(u5.x, u5.y).LandscapeType).IsSea = True Then
                    ' Height level 0 reads index 9 (default alpha 0), and height 9 reads index 0
                    ' (default alpha 90).
                    Dim u4 As Integer = 9 - game.Data.MapObj(0).HexObj(u5.x, u5.y).HeightLevel
                    If tS0a(u4) > 0 Then
                        c1 = c_theta - 1
                        c2 = 11
                        ' The sheet column is the direction minus one, on row 11. For example,
                        ' direction 3 at zoom 0 reads from x=128, y=528. Alpha is divided by 255
                        ' to give an opacity between 0 and 1.
                        DrawMod.DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_SHADOW1, Zoom), New Rectangle((c1) * sx, (c2) * sy, sx, sy), New Rectangle(tx, ty, sx, sy), tS0r(u4), tS0g(u4), tS0b(u4), tS0a(u4) / 255, Nothing)
                    End If
                End If
            End If
        Next c_theta

    End Sub

End Class
