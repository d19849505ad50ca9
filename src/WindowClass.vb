Imports System.Drawing.Imaging

''' <summary>
''' Base of every window of the screen: its bitmap (OwnBitmap, with BackBitmap the bare background),
''' the sub-parts placed on it (buttons, lists ...), the mouse areas with their click codes and
''' tooltips, and the event handlers the screen calls. Paint gives the screen the finished picture.
''' </summary>
Public Class WindowClass
    Public game As GameClass
    Public formref As Form1
    Public OwnBitmap As Bitmap
    Public BackBitmap As Bitmap
    Public BlockBlit As Boolean
    Public NewGfx As Boolean
    Public LowerWindow As WindowClass
    Public LowerRect As Rectangle
    ''' <summary>Wanted screen position (-1 = the screen places the window, popups centred).</summary>
    Public ScreenX As Integer = -1
    Public ScreenY As Integer = -1

    ' Sub-parts; SubPartCounter is the last index. SubPartFlag(i) = True asks for a repaint of
    ' part i; SubPartOverlay(i) > 0 marks a clickable part (as the windows use it).
    Public SubPartCounter As Integer = -1
    Public SubPartList() As SubPartClass
    Public SubPartID() As Integer
    Public SubPartX() As Integer
    Public SubPartY() As Integer
    Public SubPartW() As Integer
    Public SubPartH() As Integer
    Public SubPartFlag() As Boolean
    Public SubPartOverlay() As Integer
    Private SubPartBitmap() As Bitmap
    Private SubPartHover() As Boolean
    Private LastSubPartID As Integer = 0

    ' Mouse areas; MouseCounter is the last index. MouseData is the area's click code (-1 or 0 =
    ' tooltip only).
    Public MouseCounter As Integer = -1
    Public MouseRect() As Rectangle
    Public MouseTitle() As String
    Public MouseText() As String
    Public MouseData() As Integer
    Public MouseData2() As Integer
    ''' <summary>Set by the screen: True while the mouse is over this window.</summary>
    Public MouseInThisWindow As Boolean

    ' Answer of a popup opened with EditObj.form3windowClass = this window.
    Public form3_returnInstruction As Boolean
    Public form3_data1 As Integer
    Public form3_orderResult As OrderResult

    ''' <summary>
    ''' A window of w x h for the game. backSprite > -1 (a BitmapStore id) or backImage is drawn
    ''' stretched as the background; screenX/screenY > -1 fix the screen position. The other
    ''' arguments (style, movable, border, opaque, title, titleBar, modal) are the callers' window
    ''' style; the plain screen draws no title bars or borders for them.
    ''' </summary>
    Public Sub New(ByVal tGame As GameClass, ByVal w As Integer, ByVal h As Integer, Optional ByVal style As Integer = 8, Optional ByVal backSprite As Integer = -1, Optional ByVal movable As Boolean = False, Optional ByVal border As Integer = 0, Optional ByVal opaque As Boolean = True, Optional ByVal title As String = "", Optional ByVal titleBar As Boolean = True, Optional ByVal backImage As Bitmap = Nothing, Optional ByVal screenX As Integer = -1, Optional ByVal screenY As Integer = -1, Optional ByVal modal As Boolean = False)
        game = tGame
        formref = tGame.FormRef
        Me.ScreenX = screenX
        Me.ScreenY = screenY
        ClearSubParts()
        ClearMouse()
        NewBackGroundAndClearAll(w, h, backSprite)
        If Not IsNothing(backImage) Then
            Using g As Graphics = Graphics.FromImage(OwnBitmap)
                g.DrawImage(backImage, New Rectangle(0, 0, w, h))
            End Using
            BackBitmap = CType(OwnBitmap.Clone(), Bitmap)
        End If
    End Sub

    ''' <summary>
    ''' A fresh w x h OwnBitmap (transparent, or the sprite backSprite stretched over it), BackBitmap
    ''' a copy of it, and all sub-parts removed.
    ''' </summary>
    Public Sub NewBackGroundAndClearAll(ByVal w As Integer, ByVal h As Integer, Optional ByVal backSprite As Integer = -1)
        For i As Integer = 0 To SubPartCounter
            SubPartList(i).Dispose()
        Next
        ClearSubParts()
        OwnBitmap = New Bitmap(Math.Max(1, w), Math.Max(1, h), PixelFormat.Format32bppPArgb)
        OwnBitmap.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        If backSprite > -1 Then
            Using g As Graphics = Graphics.FromImage(OwnBitmap)
                Dim bmp As Bitmap = BitmapStore.GetBitmap(backSprite, 0)
                g.DrawImage(bmp, New Rectangle(0, 0, w, h), 0, 0, bmp.Width, bmp.Height, GraphicsUnit.Pixel)
            End Using
        End If
        BackBitmap = CType(OwnBitmap.Clone(), Bitmap)
    End Sub

    Private Sub ClearSubParts()
        SubPartCounter = -1
        ReDim SubPartList(0), SubPartID(0), SubPartX(0), SubPartY(0), SubPartW(0), SubPartH(0)
        ReDim SubPartFlag(0), SubPartOverlay(0), SubPartBitmap(0), SubPartHover(0)
    End Sub

    ''' <summary>Places a sub-part at x, y (w x h); returns its id, unique in this window and never 0.</summary>
    Public Function AddSubPart(ByVal part As SubPartClass, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal overlay As Integer) As Integer
        SubPartCounter += 1
        ReDim Preserve SubPartList(SubPartCounter), SubPartID(SubPartCounter), SubPartX(SubPartCounter), SubPartY(SubPartCounter)
        ReDim Preserve SubPartW(SubPartCounter), SubPartH(SubPartCounter), SubPartFlag(SubPartCounter), SubPartOverlay(SubPartCounter)
        ReDim Preserve SubPartBitmap(SubPartCounter), SubPartHover(SubPartCounter)
        LastSubPartID += 1
        SubPartList(SubPartCounter) = part
        SubPartID(SubPartCounter) = LastSubPartID
        SubPartX(SubPartCounter) = x
        SubPartY(SubPartCounter) = y
        SubPartW(SubPartCounter) = w
        SubPartH(SubPartCounter) = h
        SubPartFlag(SubPartCounter) = True
        SubPartOverlay(SubPartCounter) = overlay
        SubPartBitmap(SubPartCounter) = Nothing
        SubPartHover(SubPartCounter) = False
        Return LastSubPartID
    End Function

    Public Sub RemoveSubPart(ByVal id As Integer)
        Dim nr As Integer = SubpartNr(id)
        If nr = -1 Then Exit Sub
        SubPartList(nr).Dispose()
        For i As Integer = nr To SubPartCounter - 1
            SubPartList(i) = SubPartList(i + 1)
            SubPartID(i) = SubPartID(i + 1)
            SubPartX(i) = SubPartX(i + 1)
            SubPartY(i) = SubPartY(i + 1)
            SubPartW(i) = SubPartW(i + 1)
            SubPartH(i) = SubPartH(i + 1)
            SubPartFlag(i) = SubPartFlag(i + 1)
            SubPartOverlay(i) = SubPartOverlay(i + 1)
            SubPartBitmap(i) = SubPartBitmap(i + 1)
            SubPartHover(i) = SubPartHover(i + 1)
        Next
        SubPartCounter -= 1
    End Sub

    ''' <summary>Index of the sub-part with this id, -1 when there is none.</summary>
    Public Function SubpartNr(ByVal id As Integer) As Integer
        For i As Integer = 0 To SubPartCounter
            If SubPartID(i) = id Then Return i
        Next
        Return -1
    End Function

    Public Sub AddMouse(ByVal rect As Rectangle, ByVal title As String, ByVal text As String, Optional ByVal data As Integer = -1, Optional ByVal data2 As Integer = -1)
        MouseCounter += 1
        ReDim Preserve MouseRect(MouseCounter), MouseTitle(MouseCounter), MouseText(MouseCounter), MouseData(MouseCounter), MouseData2(MouseCounter)
        MouseRect(MouseCounter) = rect
        MouseTitle(MouseCounter) = title
        MouseText(MouseCounter) = text
        MouseData(MouseCounter) = data
        MouseData2(MouseCounter) = data2
    End Sub

    Public Sub ClearMouse()
        MouseCounter = -1
        ReDim MouseRect(0), MouseTitle(0), MouseText(0), MouseData(0), MouseData2(0)
    End Sub

    ''' <summary>
    ''' The window's picture for the screen: OwnBitmap with every sub-part's Paint() (repainted when
    ''' its SubPartFlag is set) and PaintOverlay() drawn at SubPartX/Y.
    ''' </summary>
    Public Function Paint() As Bitmap
        Dim result As New Bitmap(OwnBitmap.Width, OwnBitmap.Height, PixelFormat.Format32bppPArgb)
        result.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        Using g As Graphics = Graphics.FromImage(result)
            DrawMod.DrawSimple(g, OwnBitmap, 0, 0)
            For i As Integer = 0 To SubPartCounter
                If SubPartFlag(i) Or IsNothing(SubPartBitmap(i)) Then
                    SubPartBitmap(i) = SubPartList(i).Paint()
                    SubPartFlag(i) = False
                End If
                DrawMod.DrawSimple(g, SubPartBitmap(i), SubPartX(i), SubPartY(i))
                DrawMod.DrawSimple(g, SubPartList(i).PaintOverlay(), SubPartX(i), SubPartY(i))
            Next
        End Using
        Return result
    End Function

    Private Function InSubPart(ByVal i As Integer, ByVal x As Integer, ByVal y As Integer) As Boolean
        Return x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i)
    End Function

    Public Overridable Sub DoRefresh()
    End Sub

    Public Overridable Function handleTimer() As WindowReturnClass
        Return New WindowReturnClass
    End Function

    ''' <summary>Passes the click to the first sub-part under it; the part is repainted.</summary>
    Public Overridable Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim ret As New WindowReturnClass
        For i As Integer = 0 To SubPartCounter
            If InSubPart(i, x, y) Then
                SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                SubPartFlag(i) = True
                ret.SetFlag(True)
                Return ret
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Passes the move to the sub-parts under the mouse (and once to a part the mouse just left);
    ''' a part answering True is repainted and the flag set.
    ''' </summary>
    Public Overridable Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As WindowReturnClass
        Dim ret As New WindowReturnClass
        For i As Integer = 0 To SubPartCounter
            Dim inside As Boolean = InSubPart(i, x, y)
            If inside Or SubPartHover(i) Then
                SubPartHover(i) = inside
                If SubPartList(i).MouseMove(x - SubPartX(i), y - SubPartY(i)) Then
                    SubPartFlag(i) = True
                    ret.SetFlag(True)
                End If
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Tooltip for the point: a sub-part's Descript, else the title and text of the mouse area under
    ''' it, put in game.EditObj.TipTitle/TipText (TipButton for a clickable area).
    ''' </summary>
    Public Overridable Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)
        For i As Integer = 0 To SubPartCounter
            If InSubPart(i, x, y) AndAlso SubPartList(i).Descript > "" Then
                game.EditObj.TipButton = True
                game.EditObj.TipTitle = ""
                game.EditObj.TipText = SubPartList(i).Descript
                Exit Sub
            End If
        Next
        For i As Integer = 0 To MouseCounter
            If x > MouseRect(i).X And x < MouseRect(i).X + MouseRect(i).Width And y > MouseRect(i).Y And y < MouseRect(i).Y + MouseRect(i).Height Then
                If MouseData(i) > 0 Then game.EditObj.TipButton = True
                game.EditObj.TipTitle = MouseTitle(i)
                game.EditObj.TipText = MouseText(i)
                Exit Sub
            End If
        Next
    End Sub

    Public Overridable Function HandleKeyPress(ByVal nr As Integer, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass
        Return New WindowReturnClass
    End Function

    Public Overridable Function HandleKeyup(ByVal nr As Integer) As WindowReturnClass
        Return New WindowReturnClass
    End Function
End Class
