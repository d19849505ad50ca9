''' <summary>
''' A word-wrapped text box: the text broken into lines of at most the box width, drawn one line
''' per row (row height given) over the caller's background, showing `lines` rows from TopLine.
''' HeightUsed is the height all wrapped lines need.
''' </summary>
Public Class TextAreaClass
    Inherits SubPartClass

    Public game As GameClass
    Public Text As String
    Public TextColor As Color
    Public Lines As Integer
    Public RowHeight As Integer
    Public TopLine As Integer
    ' True: each line is centred in the box (the action cards); False: left aligned.
    Public Centre As Boolean
    Protected TextFont As Font
    Private WrappedLines() As String
    Private OwnFont As Boolean
    Private Const Margin As Integer = 8

    ' The title (always ""), and arguments 6, 14, 15 and 16 (False, True/False, True, 0) change
    ' nothing here.
    Public Sub New(ByVal tgame As GameClass, ByVal twidth As Integer, ByVal tlines As Integer, ByVal tfont As Font,
                   ByVal unusedTitle As String, ByVal unused1 As Boolean, ByVal ttext As String, ByVal tcolor As Color,
                   ByVal ttopLine As Integer, ByVal trowHeight As Integer, ByVal backBitmap As Bitmap,
                   ByVal x As Integer, ByVal y As Integer, ByVal unused2 As Boolean, ByVal unused3 As Boolean,
                   ByVal unused4 As Integer, ByVal tcentre As Boolean)
        Setup(tgame, twidth, tlines, tfont, ttext, tcolor, ttopLine, trowHeight, backBitmap, x, y, tcentre)
    End Sub

    Protected Sub New()
    End Sub

    Protected Sub Setup(ByVal tgame As GameClass, ByVal twidth As Integer, ByVal tlines As Integer, ByVal tfont As Font,
                        ByVal ttext As String, ByVal tcolor As Color, ByVal ttopLine As Integer, ByVal trowHeight As Integer,
                        ByVal backBitmap As Bitmap, ByVal x As Integer, ByVal y As Integer, ByVal tcentre As Boolean)
        game = tgame
        Width = Math.Max(1, twidth)
        Lines = Math.Max(1, tlines)
        TextFont = tfont
        If IsNothing(TextFont) Then
            TextFont = DefaultFont(Math.Max(8, trowHeight - 2))
            OwnFont = True
        End If
        If IsNothing(ttext) Then
            Text = ""
        Else
            Text = ttext
        End If
        TextColor = tcolor
        TopLine = Math.Max(0, ttopLine)
        RowHeight = Math.Max(1, trowHeight)
        Height = Lines * RowHeight
        Centre = tcentre
        If Text = "" Then
            WrappedLines = New String() {}
        Else
            Using tmp As New Bitmap(1, 1), g As Graphics = Graphics.FromImage(tmp)
                WrappedLines = WrapText(g, Text, TextFont, Width - 2 * Margin)
            End Using
        End If
        TakeBackground(backBitmap, x, y)
    End Sub

    ''' <summary>The height in pixels all wrapped lines take (0 for no text).</summary>
    Public Function HeightUsed() As Integer
        Return (WrappedLines.Length) * RowHeight
    End Function

    Public Overrides Function Paint() As Bitmap
        Dim bmp As Bitmap = NewCanvas()
        Using g As Graphics = Graphics.FromImage(bmp), br As New SolidBrush(TextColor)
            g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
            For r As Integer = 0 To Lines - 1
                Dim i As Integer = TopLine + r
                If i > WrappedLines.Length - 1 Then Exit For
                Dim tx As Single = Margin
                If Centre Then tx = (Width - g.MeasureString(WrappedLines(i), TextFont).Width) / 2
                g.DrawString(WrappedLines(i), TextFont, br, tx, r * RowHeight)
            Next
        End Using
        Return bmp
    End Function

    Public Overrides Sub Dispose()
        If OwnFont Then TextFont.Dispose()
        MyBase.Dispose()
    End Sub
End Class
