Imports Newtonsoft.Json

''' <summary>
''' A regime (a side): name, colours, people, political points, relations, messages, its action
''' card hand, and the counter backgrounds tinted with its colours (cached, not saved).
''' </summary>
Public Class RegimeClass
    Public Name As String = ""
    Public id As Integer
    Public AI As Boolean
    Public ResPts As Integer
    Public People As Integer = -1
    Public Red As Integer
    Public Green As Integer
    Public Blue As Integer
    Public Red2 As Integer
    Public Green2 As Integer
    Public Blue2 As Integer
    Public Red3 As Integer
    Public Green3 As Integer
    Public Blue3 As Integer
    Public Red4 As Integer
    Public Green4 As Integer
    Public Blue4 As Integer
    Public Mirror As Boolean
    Public HQSpriteNr As Integer = -1
    Public HQSpriteOverrule As Boolean
    Public NationalIconSprite As Integer = -1
    Public RoundelIconSprite As Integer = -1
    Public ExtraGraphicUse As Integer = -1
    Public UseAlternateActionCardPics As Boolean
    Public RegimeRel() As Integer = New Integer() {}
    Public RegimeSlot(499) As Integer
    Public MessCounter As Integer = -1
    Public MessString() As String = New String() {}
    Public MesHideFromTab() As Boolean = New Boolean() {}
    Public ActionCardCounter As Integer = -1
    Public ActionCard() As Integer = New Integer() {}
    Public KillCounter As Integer = -1
    Public KillQty() As Integer = New Integer() {}
    <JsonIgnore> Public TempCounter As Bitmap
    <JsonIgnore> Public TempCounterHigh As Bitmap
    <JsonIgnore> Public TempCounterBig As Bitmap
    <JsonIgnore> Public TempCounterBigHigh As Bitmap
    <JsonIgnore> Public TempCountersmall As Bitmap
    <JsonIgnore> Public TempCountersmallHigh As Bitmap

    ''' <summary>Builds TempCounter and TempCounterHigh (38 x 38) from the regime colour.</summary>
    Public Sub DoTempCounter()
        TempCounter = MakeCounter(38, False)
        TempCounterHigh = MakeCounter(38, True)
    End Sub

    ''' <summary>Builds TempCounterBig and TempCounterBigHigh (76 x 76) from the regime colour.</summary>
    Public Sub DoTempCounterBig()
        TempCounterBig = MakeCounter(76, False)
        TempCounterBigHigh = MakeCounter(76, True)
    End Sub

    ''' <summary>Builds TempCountersmall and TempCountersmallHigh (17 x 17) from the regime colour.</summary>
    Public Sub DoTempCounterSmall()
        TempCountersmall = MakeCounter(17, False)
        TempCountersmallHigh = MakeCounter(17, True)
    End Sub

    ' A square in the regime colour with a border in its second colour; the highlighted one is
    ' lightened halfway to white.
    Private Function MakeCounter(ByVal size As Integer, ByVal high As Boolean) As Bitmap
        Dim r As Integer = Clamp(Red)
        Dim gr As Integer = Clamp(Green)
        Dim b As Integer = Clamp(Blue)
        If high Then
            r = (r + 255) \ 2
            gr = (gr + 255) \ 2
            b = (b + 255) \ 2
        End If
        Dim bmp As New Bitmap(size, size)
        Using g As Graphics = Graphics.FromImage(bmp)
            Using br As New SolidBrush(Color.FromArgb(255, r, gr, b))
                g.FillRectangle(br, 0, 0, size, size)
            End Using
            Using p As New Pen(Color.FromArgb(255, Clamp(Red2), Clamp(Green2), Clamp(Blue2)))
                g.DrawRectangle(p, 0, 0, size - 1, size - 1)
            End Using
        End Using
        Return bmp
    End Function

    Private Function Clamp(ByVal v As Integer) As Integer
        Return Math.Max(0, Math.Min(255, v))
    End Function
End Class
