''' <summary>
''' DrawHex: one map hex (flat-topped, 128 x 96 at zoom 1, 64 x 48 at 0, 32 x 24 at -1) with its
''' landscape colour, height map, rivers, roads, bridges, location, raster, and (DrawHexTop) the
''' location name, selection frame and units.
''' </summary>
Partial Public Class CustomBitmapClass

    ''' <summary>
    ''' Draws hex (cx, cy) of map cmap. With toG it draws onto toG with the hex's top-left corner at
    ''' (tx, ty) and returns Nothing; without toG it draws into toBmp (or a new bitmap of the hex
    ''' size) at 0,0 and returns that bitmap (the caller owns a new one).
    ''' Ground layer: landscape colour, height map (when game.AllowHeightMap and not HideHeightMap),
    ''' with ShowInfra rivers, roads and bridges, the location mark, a black veil of VeilAlpha
    ''' (0-255, 0 = none) and the raster (EditObj.HexRasterOn or ForceRaster).
    ''' Top layer (DrawHexTop, left out with SkipTop): ShowName the location's name, Highlight a
    ''' selection frame, the top unit of the stack unless EditObj.HideUnit = 0, and with
    ''' ShowStackCount the number of units when more than one stands there.
    ''' </summary>
    Public Function DrawHex(ByVal cx As Integer, ByVal cy As Integer, ByVal cmap As Integer, ByVal ShowName As Boolean, ByVal ShowStackCount As Boolean, ByVal Highlight As Boolean, ByVal toG As Graphics, ByVal tx As Integer, ByVal ty As Integer, ByVal VeilAlpha As Integer, ByVal Zoom As Integer, ByVal HideHeightMap As Boolean, ByVal ShowInfra As Boolean, Optional ByVal ForceRaster As Boolean = False, Optional ByVal toBmp As Bitmap = Nothing, Optional ByVal SkipTop As Boolean = False) As Bitmap
        Dim g As Graphics
        Dim result As Bitmap = Nothing
        Dim f As Single = HexScale(Zoom)
        Dim hw As Integer = CInt(128 * f)
        Dim hh As Integer = CInt(96 * f)
        Dim i As Integer
        Dim pts() As Point

        If IsNothing(toG) Then
            If IsNothing(toBmp) Then
                result = New Bitmap(hw, hh, Imaging.PixelFormat.Format32bppPArgb)
                result.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
            Else
                result = toBmp
            End If
            g = Graphics.FromImage(result)
            g.Clear(Color.Transparent)
            tx = 0
            ty = 0
        Else
            g = toG
        End If

        pts = HexCorners(tx, ty, Zoom)
        With game.Data.MapObj(cmap).HexObj(cx, cy)
            ' Landscape: a plain fill in the landscape type's colour.
            Using br As New SolidBrush(LandscapeColour(.LandscapeType))
                g.FillPolygon(br, pts)
            End Using

            If game.AllowHeightMap And Not HideHeightMap Then
                DrawHeightMap(g, cx, cy, cmap, tx, ty, Zoom, False)
                DrawHeightMapLate(g, cx, cy, cmap, tx, ty, Zoom)
            End If

            If ShowInfra Then
                ' Rivers along the hex sides, side i + 1 = direction (1 up ... 6 left-up).
                For i = 0 To 5
                    If .RiverType(i) > -1 Then
                        Using p As New Pen(Color.FromArgb(255, 40, 90, 200), Math.Max(2.0!, 6 * f))
                            g.DrawLine(p, pts(i), pts((i + 1) Mod 6))
                        End Using
                    End If
                Next
                ' Roads from the centre to the middle of each side that has one.
                Dim centre As New Point(tx + hw \ 2, ty + hh \ 2)
                For i = 0 To 5
                    If .RoadType(i) > -1 Then
                        Using p As New Pen(Color.FromArgb(255, 110, 80, 50), Math.Max(1.0!, 4 * f))
                            g.DrawLine(p, centre, SideMiddle(pts, i))
                        End Using
                    End If
                Next
                ' Bridges: a short bar across the side, from halfway to the centre outwards.
                For i = 0 To 5
                    If .Bridge(i) Then
                        Dim m As Point = SideMiddle(pts, i)
                        Dim c As New Point((m.X + centre.X) \ 2, (m.Y + centre.Y) \ 2)
                        Using p As New Pen(Color.FromArgb(255, 60, 40, 20), Math.Max(2.0!, 8 * f))
                            g.DrawLine(p, c, New Point(m.X + (m.X - c.X) \ 2, m.Y + (m.Y - c.Y) \ 2))
                        End Using
                    End If
                Next
            End If

            ' Location: a plain square in the owner's colour (grey without owner).
            If .Location > -1 Then
                Dim ms As Integer = Math.Max(4, CInt(20 * f))
                Dim mc As Color = Color.LightGray
                If .Regime > -1 Then mc = Color.FromArgb(255, game.Data.RegimeObj(.Regime).Red, game.Data.RegimeObj(.Regime).Green, game.Data.RegimeObj(.Regime).Blue)
                Using br As New SolidBrush(mc)
                    g.FillRectangle(br, tx + (hw - ms) \ 2, ty + CInt(4 * f), ms, ms)
                End Using
                g.DrawRectangle(Pens.Black, tx + (hw - ms) \ 2, ty + CInt(4 * f), ms, ms)
            End If
        End With

        If VeilAlpha > 0 Then
            Using br As New SolidBrush(Color.FromArgb(Math.Min(255, VeilAlpha), 0, 0, 0))
                g.FillPolygon(br, pts)
            End Using
        End If
        If game.EditObj.HexRasterOn Or ForceRaster Then
            Using p As New Pen(Color.FromArgb(90, 0, 0, 0), 1)
                g.DrawPolygon(p, pts)
            End Using
        End If

        If Not SkipTop Then DrawHexTop(cx, cy, cmap, g, tx, ty, Zoom, ShowName, ShowStackCount, Highlight)

        If IsNothing(toG) Then g.Dispose()
        Return result
    End Function

    ''' <summary>
    ''' The top layer of hex (cx, cy) at (tx, ty) on g, which may reach over the neighbours (a map
    ''' draws it after all ground layers): the location name (ShowName, zoom 0 and 1), the
    ''' selection frame (Highlight), the top unit of the stack (TopVisibleUnit) through the
    ''' counter routine of the zoom (DrawUnitBig 76 px at 1, DrawUnit 38 px at 0, DrawUnitSmall
    ''' 17 px at -1; they hand over to DrawUnit_DC4 themselves), highlighted when it is
    ''' EditObj.UnitSelected, unless EditObj.HideUnit = 0, and the stack size (ShowStackCount).
    ''' </summary>
    Public Sub DrawHexTop(ByVal cx As Integer, ByVal cy As Integer, ByVal cmap As Integer, ByVal g As Graphics, ByVal tx As Integer, ByVal ty As Integer, ByVal Zoom As Integer, ByVal ShowName As Boolean, ByVal ShowStackCount As Boolean, ByVal Highlight As Boolean)
        Dim f As Single = HexScale(Zoom)
        Dim hw As Integer = CInt(128 * f)
        Dim hh As Integer = CInt(96 * f)
        Dim nr As Integer
        Dim ts As String
        Dim sz As SizeF

        With game.Data.MapObj(cmap).HexObj(cx, cy)
            If ShowName And Zoom >= 0 And .Location > -1 Then
                ts = game.Data.LocObj(.Location).Name
                If ts = "" Then ts = game.Data.LocTypeObj(game.Data.LocObj(.Location).Type).Name
                sz = g.MeasureString(ts, game.MarcFont16)
                Using br As New SolidBrush(Color.FromArgb(160, 0, 0, 0))
                    g.FillRectangle(br, tx + (hw - sz.Width) / 2, ty + hh - sz.Height - 1, sz.Width, sz.Height)
                End Using
                g.DrawString(ts, game.MarcFont16, Brushes.White, tx + (hw - sz.Width) / 2, ty + hh - sz.Height - 1)
            End If

            If Highlight Then
                Using p As New Pen(Color.FromArgb(255, 255, 230, 0), Math.Max(1.0!, 3 * f))
                    g.DrawPolygon(p, HexCorners(tx, ty, Zoom, Math.Max(1, CInt(2 * f))))
                End Using
            End If

            nr = TopVisibleUnit(cx, cy, cmap)
            If nr > -1 And game.EditObj.HideUnit <> 0 Then
                Dim hl As Boolean = (nr = game.EditObj.UnitSelected)
                If Zoom >= 1 Then
                    DrawUnitBig(nr, hl, g, tx + (hw - 76) \ 2, ty + (hh - 76) \ 2)
                ElseIf Zoom = 0 Then
                    DrawUnit(nr, hl, g, tx + (hw - 38) \ 2, ty + (hh - 38) \ 2)
                Else
                    DrawUnitSmall(nr, hl, g, tx + (hw - 17) \ 2, ty + (hh - 17) \ 2)
                End If
                If ShowStackCount And .UnitCounter > 0 And Zoom >= 0 Then
                    ts = (.UnitCounter + 1).ToString
                    sz = g.MeasureString(ts, game.VicFont6)
                    Dim sx As Single = tx + hw - CInt(30 * f) - sz.Width
                    Using br As New SolidBrush(Color.FromArgb(200, 0, 0, 0))
                        g.FillRectangle(br, sx, ty + CInt(4 * f), sz.Width, sz.Height)
                    End Using
                    g.DrawString(ts, game.VicFont6, Brushes.White, sx, ty + CInt(4 * f))
                End If
            End If
        End With
    End Sub

    ''' <summary>Size factor of a zoom level: 1 at zoom 1, 0.5 at 0, 0.25 at -1.</summary>
    Public Shared Function HexScale(ByVal Zoom As Integer) As Single
        If Zoom >= 1 Then Return 1.0!
        If Zoom = 0 Then Return 0.5!
        Return 0.25!
    End Function

    ''' <summary>
    ''' The six corners of a hex whose box starts at (tx, ty), inset by inset pixels. Corner i and
    ''' i + 1 bound the side of direction i + 1 (0-1 up, 1-2 right-up, ... 5-0 left-up).
    ''' </summary>
    Public Shared Function HexCorners(ByVal tx As Integer, ByVal ty As Integer, ByVal Zoom As Integer, Optional ByVal inset As Integer = 0) As Point()
        Dim f As Single = HexScale(Zoom)
        Dim r As Integer = tx + CInt(128 * f) - 1
        Dim b As Integer = ty + CInt(96 * f) - 1
        Dim q As Integer = CInt(32 * f)
        Dim m As Integer = ty + CInt(48 * f)
        Return New Point() {New Point(tx + q, ty + inset), New Point(r - q, ty + inset), New Point(r - inset, m), New Point(r - q, b - inset), New Point(tx + q, b - inset), New Point(tx + inset, m)}
    End Function

    Private Shared Function SideMiddle(ByVal pts() As Point, ByVal side As Integer) As Point
        Return New Point((pts(side).X + pts((side + 1) Mod 6).X) \ 2, (pts(side).Y + pts((side + 1) Mod 6).Y) \ 2)
    End Function

    ''' <summary>
    ''' A plain colour for a landscape type (no art here): blue for sea (lighter for an interior
    ''' sea), dark grey when blacked out, otherwise a green/brown shade picked by the type index.
    ''' </summary>
    Public Function LandscapeColour(ByVal lt As Integer) As Color
        If lt < 0 Or lt > game.Data.LandscapeTypeCounter Then Return Color.DimGray
        With game.Data.LandscapeTypeObj(lt)
            If .BlackedOut Then Return Color.FromArgb(255, 40, 40, 40)
            If .IsSea Then
                If .Interior Then Return Color.FromArgb(255, 70, 120, 180)
                Return Color.FromArgb(255, 40, 80, 150)
            End If
        End With
        Dim land() As Color = {Color.FromArgb(255, 130, 170, 90), Color.FromArgb(255, 60, 120, 60), Color.FromArgb(255, 150, 130, 90), Color.FromArgb(255, 170, 160, 110), Color.FromArgb(255, 110, 140, 100), Color.FromArgb(255, 140, 110, 80), Color.FromArgb(255, 190, 180, 140), Color.FromArgb(255, 90, 110, 70)}
        Return land(lt Mod land.Length)
    End Function

    ''' <summary>
    ''' The top unit of hex (cx, cy): the first of UnitList(0), UnitList(1), ... that the regime on
    ''' turn can see (under fog of war an enemy unit at recon level 0 stays hidden), -1 for none.
    ''' </summary>
    Public Function TopVisibleUnit(ByVal cx As Integer, ByVal cy As Integer, ByVal cmap As Integer) As Integer
        With game.Data.MapObj(cmap).HexObj(cx, cy)
            For i As Integer = 0 To .UnitCounter
                If Not game.Data.FOWOn Or game.Data.Turn < 0 Then Return .UnitList(i)
                If game.HandyFunctionsObj.CanWeSeeUnit(.UnitList(i), game.Data.Turn) > 0 Then Return .UnitList(i)
            Next
        End With
        Return -1
    End Function
End Class
