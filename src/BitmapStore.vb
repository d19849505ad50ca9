Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

''' <summary>
''' The sprites by id. The program ships no art files, so each sprite is a placeholder bitmap of
''' the size its callers expect: AddSprite registers an id with its size at variant 0 (variant 1 is
''' twice as large, variant -1 half, as the hex zoom levels 128 x 96 / 64 x 48 / 32 x 24) and a
''' style (a light-grey box with a thin border, transparent, a white hex mask, or white counter frames). Ids nobody
''' registered (the scenario's symbols and pictures) get a blank 38 x 38 (counter-sized) one. The bitmaps are made once and
''' cached. simpleByteCacheSet/simpleByteCacheObj hold the pixel caches CustomBitmapClass builds.
''' </summary>
Public Module BitmapStore
    Public Const StyleBox As Integer = 0
    Public Const StyleTransparent As Integer = 1
    Public Const StyleWhiteHex As Integer = 2
    Public Const StyleFrame As Integer = 3

    Public simpleByteCacheSet(9999) As Boolean
    Public simpleByteCacheObj(9999) As SimpleByteCache

    Private SpriteCounter As Integer = 0
    Private SpriteWidth(0) As Integer
    Private SpriteHeight(0) As Integer
    Private SpriteStyle(0) As Integer
    ' The bitmaps made so far, at index id * 3 + variant + 1; CacheCounter is the last index.
    Private CacheCounter As Integer = -1
    Private Cache(0) As Bitmap
    Private CacheLock As New Object

    ''' <summary>Registers a placeholder sprite; returns its id (1, 2, ...).</summary>
    Public Function AddSprite(ByVal w As Integer, ByVal h As Integer, Optional ByVal style As Integer = StyleBox) As Integer
        SpriteCounter += 1
        ReDim Preserve SpriteWidth(SpriteCounter)
        ReDim Preserve SpriteHeight(SpriteCounter)
        ReDim Preserve SpriteStyle(SpriteCounter)
        SpriteWidth(SpriteCounter) = w
        SpriteHeight(SpriteCounter) = h
        SpriteStyle(SpriteCounter) = style
        Return SpriteCounter
    End Function

    Public Function GetBitmap(ByVal id As Integer, Optional ByVal tvariant As Integer = 0) As Bitmap
        If tvariant > 1 Then tvariant = 1
        If tvariant < -1 Then tvariant = -1
        ' A negative id is unregistered like id 0: the same blank.
        If id < 0 Then id = 0
        Dim key As Integer = id * 3 + tvariant + 1
        Dim bmp As Bitmap
        SyncLock CacheLock
            If key > CacheCounter Then
                CacheCounter = key
                ReDim Preserve Cache(CacheCounter)
            End If
            bmp = Cache(key)
            If bmp Is Nothing Then
                Dim size As Size = SpriteSize(id, tvariant)
                Dim style As Integer = StyleTransparent
                If id > 0 And id <= SpriteCounter Then style = SpriteStyle(id)
                bmp = MakePlaceholder(size.Width, size.Height, style)
                Cache(key) = bmp
            End If
        End SyncLock
        Return bmp
    End Function

    Public Function GetWidth(ByVal id As Integer, Optional ByVal tvariant As Integer = 0) As Integer
        Return GetBitmap(id, tvariant).Width
    End Function

    Public Function Getheight(ByVal id As Integer, Optional ByVal tvariant As Integer = 0) As Integer
        Return GetBitmap(id, tvariant).Height
    End Function

    Private Function SpriteSize(ByVal id As Integer, ByVal tvariant As Integer) As Size
        Dim w As Integer = 38
        Dim h As Integer = 38
        If id > 0 And id <= SpriteCounter Then
            w = SpriteWidth(id)
            h = SpriteHeight(id)
        End If
        If tvariant = 1 Then
            w *= 2
            h *= 2
        ElseIf tvariant = -1 Then
            w = Math.Max(1, w \ 2)
            h = Math.Max(1, h \ 2)
        End If
        Return New Size(w, h)
    End Function

    Private Function MakePlaceholder(ByVal w As Integer, ByVal h As Integer, ByVal style As Integer) As Bitmap
        Dim bmp As New Bitmap(w, h, PixelFormat.Format32bppPArgb)
        bmp.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.Transparent)
            If style = StyleBox Then
                g.FillRectangle(New SolidBrush(Color.FromArgb(255, 211, 211, 211)), 0, 0, w, h)
                g.DrawRectangle(New Pen(Color.FromArgb(255, 128, 128, 128)), 0, 0, w - 1, h - 1)
            ElseIf style = StyleWhiteHex Then
                ' A flat-topped hex filling the cell: the slanted sides take a quarter of the width.
                Dim q As Single = w / 4.0F
                Dim pts() As PointF = {New PointF(q, 0), New PointF(w - q, 0), New PointF(w, h / 2.0F), New PointF(w - q, h), New PointF(q, h), New PointF(0, h / 2.0F)}
                g.FillPolygon(Brushes.White, pts)
            ElseIf style = StyleFrame Then
                ' A counter sheet: two square white frames of the sheet's half height at its left,
                ' for the tint of a unit's HQ colour; the rest transparent.
                Dim c As Integer = h \ 2
                Dim t As Integer = Math.Max(2, c \ 12)
                Using p As New Pen(Color.White, t)
                    g.DrawRectangle(p, t \ 2, t \ 2, c - t, c - t)
                    g.DrawRectangle(p, c + t \ 2, t \ 2, c - t, c - t)
                End Using
            End If
        End Using
        Return bmp
    End Function
End Module
