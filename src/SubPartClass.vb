Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

''' <summary>
''' Base of every sub-part: a small control that a WindowClass places at SubPartX/Y, paints with
''' Paint() and passes clicks, mouse moves and tooltip questions to (coordinates relative to the part).
''' </summary>
Public Class SubPartClass
    Public Descript As String = ""
    Public Width As Integer
    Public Height As Integer
    ' The part of the parent's bitmap that lies under this part, copied when the part is made,
    ' so each Paint starts from a clean background.
    Public BackBitmap As Bitmap
    ' True while the mouse is over the part (buttons draw a hover look).
    Public Hover As Boolean

    ' The caption font of a button part (see SetFont).
    Protected ButFont As Font
    Private OwnButFont As Boolean

    ''' <summary>The part's picture: its background with PaintOn's drawing over it.</summary>
    Public Overridable Function Paint() As Bitmap
        Dim bmp As Bitmap = NewCanvas()
        Using g As Graphics = Graphics.FromImage(bmp)
            PaintOn(g)
        End Using
        Return bmp
    End Function

    ''' <summary>Draws the part over its background (Paint calls it); by default nothing.</summary>
    Protected Overridable Sub PaintOn(ByVal g As Graphics)
    End Sub

    Public Overridable Function PaintOverlay() As Bitmap
        Return Nothing
    End Function

    Public Overridable Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        Return -1
    End Function

    Public Overridable Function MouseMove(ByVal x As Integer, ByVal y As Integer) As Boolean
        Dim inside As Boolean = x >= 0 And y >= 0 And x < Width And y < Height
        If inside <> Hover Then
            Hover = inside
            Return True
        End If
        Return False
    End Function

    Public Overridable Sub HandleMouseUp(ByVal x As Integer, ByVal y As Integer)
    End Sub

    ''' <summary>Lets the part set Descript for the point (x, y) before the window shows it as tip.</summary>
    Public Overridable Sub DescriptInfo(ByVal x As Integer, ByVal y As Integer)
    End Sub

    ''' <summary>Lets the part set game.EditObj.TipButton/TipTitle/TipText itself; by default it does not.</summary>
    Public Overridable Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)
    End Sub

    Public Overridable Sub Dispose()
        If OwnButFont Then ButFont.Dispose()
        If Not IsNothing(BackBitmap) Then
            BackBitmap.Dispose()
            BackBitmap = Nothing
        End If
    End Sub

    ''' <summary>Sets Descript and the size, and takes the background at (x, y) of parentBitmap (when there is one).</summary>
    Protected Sub Place(ByVal tdescript As String, ByVal w As Integer, ByVal h As Integer, ByVal parentBitmap As Bitmap, ByVal x As Integer, ByVal y As Integer)
        Descript = tdescript
        Width = w
        Height = h
        TakeBackground(parentBitmap, x, y)
    End Sub

    ''' <summary>ButFont = tfont, or when that is Nothing a DefaultFont(size, bold) that Dispose disposes.</summary>
    Protected Sub SetFont(ByVal tfont As Font, ByVal size As Integer, Optional ByVal bold As Boolean = True)
        OwnButFont = IsNothing(tfont)
        If OwnButFont Then
            ButFont = DefaultFont(size, bold)
        Else
            ButFont = tfont
        End If
    End Sub

    ''' <summary>Copies the w x h area at (x, y) of the parent's bitmap as this part's background.</summary>
    Protected Sub TakeBackground(ByVal source As Bitmap, ByVal x As Integer, ByVal y As Integer)
        If IsNothing(source) Or Width < 1 Or Height < 1 Then Exit Sub
        BackBitmap = New Bitmap(Width, Height, PixelFormat.Format32bppPArgb)
        Using g As Graphics = Graphics.FromImage(BackBitmap)
            g.CompositingMode = CompositingMode.SourceCopy
            SyncLock source
                ' Drawn whole at (-x, -y) in pixels, so offsets outside the source just leave transparency.
                g.DrawImage(source, New Rectangle(-x, -y, source.Width, source.Height))
            End SyncLock
        End Using
    End Sub

    ''' <summary>A new Width x Height bitmap holding the background (transparent when there is none).</summary>
    Protected Function NewCanvas() As Bitmap
        Dim bmp As New Bitmap(Math.Max(1, Width), Math.Max(1, Height), PixelFormat.Format32bppPArgb)
        If Not IsNothing(BackBitmap) Then
            Using g As Graphics = Graphics.FromImage(bmp)
                g.CompositingMode = CompositingMode.SourceCopy
                g.DrawImage(BackBitmap, New Rectangle(0, 0, BackBitmap.Width, BackBitmap.Height))
            End Using
        End If
        Return bmp
    End Function

    ''' <summary>A pixel-sized sans serif font, for parts that get no font from their caller.</summary>
    Public Shared Function DefaultFont(ByVal size As Integer, Optional ByVal bold As Boolean = False) As Font
        If size < 6 Then size = 11
        Dim style As FontStyle
        If bold Then
            style = FontStyle.Bold
        Else
            style = FontStyle.Regular
        End If
        Return New Font(FontFamily.GenericSansSerif, size, style, GraphicsUnit.Pixel)
    End Function

    ''' <summary>Breaks text into lines no wider than maxWidth (line breaks in the text are kept).</summary>
    Public Shared Function WrapText(ByVal g As Graphics, ByVal text As String, ByVal font As Font, ByVal maxWidth As Integer) As String()
        Dim resultCounter As Integer = -1
        Dim result() As String
        If IsNothing(text) Then text = ""
        Dim paragraphs() As String = text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(vbLf(0))
        For Each para As String In paragraphs
            Dim words() As String = para.Split(" "c)
            Dim line As String = ""
            Dim first As Boolean = True
            For Each word As String In words
                ' Runs of spaces (table columns) are kept: empty words still add their space.
                Dim tryLine As String
                If first Then
                    tryLine = word
                Else
                    tryLine = line & " " & word
                End If
                If Not first And line.Trim() <> "" And g.MeasureString(tryLine, font).Width > maxWidth Then
                    resultCounter += 1
                    ReDim Preserve result(resultCounter)
                    result(resultCounter) = line
                    line = word
                Else
                    line = tryLine
                End If
                first = False
            Next
            resultCounter += 1
            ReDim Preserve result(resultCounter)
            result(resultCounter) = line
        Next
        Return result
    End Function

    ''' <summary>Text drawn centred in a rectangle.</summary>
    Protected Shared Sub DrawCentred(ByVal g As Graphics, ByVal text As String, ByVal font As Font, ByVal col As Color, ByVal r As RectangleF)
        Using sf As New StringFormat()
            sf.Alignment = StringAlignment.Center
            sf.LineAlignment = StringAlignment.Center
            Using br As New SolidBrush(col)
                g.DrawString(text, font, br, r, sf)
            End Using
        End Using
    End Sub
End Class
