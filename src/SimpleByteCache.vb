Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

''' <summary>
''' The pixels of one sprite at its three sizes, kept as byte arrays for fast hex drawing. Level
''' 0 = variant 0 (64 x 48 hexes), 1 = variant 1 (128 x 96), 2 = variant -1 (32 x 24). A multi-RGB
''' cache keeps Red/Green/Blue/Alpha, an alpha cache only Alpha; each array is row by row,
''' CacheWidth * CacheHeight bytes.
''' </summary>
Public Class SimpleByteCache
    Public SpriteID As Integer = -1
    Public CacheWidth(2) As Integer
    Public CacheHeight(2) As Integer
    Public Red(2)() As Byte
    Public Green(2)() As Byte
    Public Blue(2)() As Byte
    Public Alpha(2)() As Byte

    ''' <summary>Colour and alpha of a pre-hex texture (bitmaps of variants 0, 1, -1).</summary>
    Public Sub SetMultiRGBCache(ByVal bm0 As Bitmap, ByVal bm1 As Bitmap, ByVal bmMin1 As Bitmap, ByVal tSpriteID As Integer)
        SpriteID = tSpriteID
        Dim bms() As Bitmap = {bm0, bm1, bmMin1}
        For level As Integer = 0 To 2
            Dim argb() As Byte = ReadPixels(bms(level), level)
            Dim n As Integer = CacheWidth(level) * CacheHeight(level)
            ReDim Red(level)(n - 1), Green(level)(n - 1), Blue(level)(n - 1), Alpha(level)(n - 1)
            For p As Integer = 0 To n - 1
                Blue(level)(p) = argb(p * 4)
                Green(level)(p) = argb(p * 4 + 1)
                Red(level)(p) = argb(p * 4 + 2)
                Alpha(level)(p) = argb(p * 4 + 3)
            Next
        Next
    End Sub

    ''' <summary>Alpha of a landscape border sheet (variants 0, 1, -1).</summary>
    Public Sub SetSingleFredAlphaCache(ByVal bm0 As Bitmap, ByVal bm1 As Bitmap, ByVal bmMin1 As Bitmap, ByVal tSpriteID As Integer)
        SpriteID = tSpriteID
        SetSingleAlphaCache(bm0, bm1, bmMin1)
    End Sub

    ''' <summary>Alpha of a mask sprite such as the white hex (variants 0, 1, -1).</summary>
    Public Sub SetSingleAlphaCache(ByVal bm0 As Bitmap, ByVal bm1 As Bitmap, ByVal bmMin1 As Bitmap)
        Dim bms() As Bitmap = {bm0, bm1, bmMin1}
        For level As Integer = 0 To 2
            Dim argb() As Byte = ReadPixels(bms(level), level)
            Dim n As Integer = CacheWidth(level) * CacheHeight(level)
            ReDim Alpha(level)(n - 1)
            For p As Integer = 0 To n - 1
                Alpha(level)(p) = argb(p * 4 + 3)
            Next
        Next
    End Sub

    ''' <summary>The bitmap's pixels as BGRA bytes without row padding; sets the level's size.</summary>
    Private Function ReadPixels(ByVal bm As Bitmap, ByVal level As Integer) As Byte()
        CacheWidth(level) = bm.Width
        CacheHeight(level) = bm.Height
        Dim data As BitmapData = bm.LockBits(New Rectangle(0, 0, bm.Width, bm.Height), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
        Dim result(bm.Width * bm.Height * 4 - 1) As Byte
        For row As Integer = 0 To bm.Height - 1
            Marshal.Copy(IntPtr.Add(data.Scan0, row * data.Stride), result, row * bm.Width * 4, bm.Width * 4)
        Next
        bm.UnlockBits(data)
        Return result
    End Function
End Class
