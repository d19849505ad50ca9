' Renders unit counter images for a faction and a strength value. DrawHistoryForce either hands
' off to DrawUnit_DC4 when rule 492 and the product level allow it, or paints onto the shared
' tmpbmp2 buffer through the shared g2 field. In that case it draws the counter background, then
' the unit-type symbol, then the strength figure. DrawBigCounter builds a fresh 80 by 80 image
' holding only the large counter background. Both methods build a faction's cached counter bitmap
' on first use before drawing it.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

Partial Public Class CustomBitmapClass

    ''' <summary>
    ''' A regnr of -1 means no faction and selects the default counter. A force of -9999 skips the
    ''' symbol and the number, leaving only the background, and an sftype of -1 skips the symbol.
    ''' Any other negative force draws the symbol but no number. The returned bitmap is the tmpbmp2
    ''' field itself, so the next call draws into the same object.
    ''' </summary>
    Function DrawHistoryForce(ByVal regnr As Integer, ByVal force As Integer, ByVal sftype As Integer, Optional ByVal overruleHis As Integer = -1) As Bitmap

        ' When this holds, DrawUnit_DC4 does the whole drawing with the current zoom, and nothing
        ' below runs.
        If game.Data.RuleVar(492) > 0 And game.Data.Product >= 6 Then
            If game.EditObj.Zoom = 1 Then
                Return DrawUnit_DC4(-1, game.EditObj.Zoom, False, Nothing, 0, 0, False, False, overruleHis, force, regnr, sftype, False)
            ElseIf game.EditObj.Zoom = 0 Then
                Return DrawUnit_DC4(-1, game.EditObj.Zoom, False, Nothing, 0, 0, False, False, overruleHis, force, regnr, sftype, False)
            Else
                Return DrawUnit_DC4(-1, game.EditObj.Zoom, False, Nothing, 0, 0, False, False, overruleHis, force, regnr, sftype, False)
            End If
        End If

        Dim col, x, y, z As Integer
        Dim high As Boolean
        Dim sz1, sz2, sz3 As SizeF
        sz1 = New SizeF(0, 0)
        Dim textX As Integer
        Dim red, green, blue As Single
        Dim okSFnow As Boolean

        Dim SymbCounter(0) As Integer
        If game.Data.SFTypeCounter < 101 Then
            ReDim SymbCounter(100)
        Else
            ReDim SymbCounter(game.Data.SFTypeCounter)
        End If

        g2 = Graphics.FromImage(tmpbmp2)

        If regnr = -1 Then
            DrawSimple(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), 0, 0)
        Else
            ' The faction's counter is built once on demand and reused on later calls.
            If IsNothing(game.Data.RegimeObj(regnr).TempCounter) Then game.Data.RegimeObj(regnr).DoTempCounter()
            If high = False Then
                DrawSimple(g2, game.Data.RegimeObj(regnr).TempCounter, 0, 0)
            Else
                DrawSimple(g2, game.Data.RegimeObj(regnr).TempCounterHigh, 0, 0)
            End If
        End If

        If force <> -9999 Then

            If sftype > -1 Then
                'Draw mxsf symbol
                z = game.Data.SFTypeObj(sftype).SymbolSpriteID

                If regnr > -1 Then
                    If game.Data.RegimeObj(regnr).ExtraGraphicUse > -1 Then
                        ' The loop runs through ExtraCounter inclusive; if several entries match
                        ' the faction's ExtraGraphicUse, the last one wins.
                        For x = 0 To game.Data.SFTypeObj(sftype).ExtraCounter
                            If game.Data.SFTypeObj(sftype).ExtraCode(x) = game.Data.RegimeObj(regnr).ExtraGraphicUse Then
                                z = game.Data.SFTypeObj(sftype).ExtraSymbolSpriteID(x)
                            End If
                        Next
                    End If
                End If

                If regnr > -1 Then
                    If game.Data.RegimeObj(regnr).Mirror = True Then
                        ' Scale followed by Translate (prepend order) maps x to 38 - x, so pixel 0
                        ' lands at 38 and pixel 38 at 0, flipping the symbol within the counter
                        ' width.
                        Dim mx As Matrix = New Matrix()
                        mx.Scale(-1, 1)
                        mx.Translate(-38, 0)
                        g2.Transform = mx
                    End If

                    If game.Data.SFTypeObj(sftype).SymbolOverrule = True Then
                        red = 1
                        green = 1
                        blue = 1
                    Else
                        ' Channels are scaled to fractions below 1 and passed to DrawMod.Draw
                        ' minus 1, so the overrule case passes zero for all three. For example, a
                        ' Red2 of 128 gives 0.5, which is passed as -0.5.
                        red = game.Data.RegimeObj(regnr).Red2 / 256
                        green = game.Data.RegimeObj(regnr).Green2 / 256
                        blue = game.Data.RegimeObj(regnr).Blue2 / 256
                    End If

                    DrawMod.Draw(g2, BitmapStore.GetBitmap(z, 0), -3, 0, red - 1, green - 1, blue - 1, 1)

                    ' Clears the mirror so the strength text below is drawn unflipped.
                    g2.ResetTransform()

                Else
                    DrawSimple(g2, BitmapStore.GetBitmap(z, 0), -3, 0)
                End If

            End If

            ' Without a faction (regnr -1) the strength is white, as in the branch below.
            If force > -1 Then
                If regnr > -1 Then
                    red = game.Data.RegimeObj(regnr).Red2
                    green = game.Data.RegimeObj(regnr).Green2
                    blue = game.Data.RegimeObj(regnr).Blue2
                Else
                    red = 255
                    green = 255
                    blue = 255
                End If

                x = 0
                y = 0
                z = 0

                ' A dark faction colour, with every channel under 128, gets a white outline;
                ' otherwise the outline is black, so the figure stays readable.
                If red < 128 And green < 128 And blue < 128 Then
                    x = 255
                    y = 255
                    z = 255
                End If

                ' Capped at four digits so the text fits on the counter.
                If force > 9999 Then force = 9999
                col = force
                Dim fnt As Font = New Font("Times New Roman", 11, FontStyle.Bold, GraphicsUnit.Pixel)
                sz1 = g2.MeasureString(Trim(Str(col)), fnt)
                ' Centres the text on x 18; a string 20 pixels wide starts at 8.
                textX = 18 - sz1.Width / 2


                ' Four copies offset by one pixel in the outline colour form a halo, and then the
                ' faction-coloured text is drawn on top at y 23.
                DrawTextColoured(g2, Trim(Str(col)), fnt, textX - 1, 23, Color.FromArgb(255, x, z, y))
                DrawTextColoured(g2, Trim(Str(col)), fnt, textX + 1, 23, Color.FromArgb(255, x, z, y))
                DrawTextColoured(g2, Trim(Str(col)), fnt, textX, 22, Color.FromArgb(255, x, z, y))
                DrawTextColoured(g2, Trim(Str(col)), fnt, textX, 24, Color.FromArgb(255, x, z, y))
                DrawTextColoured(g2, Trim(Str(col)), fnt, textX, 23, Color.FromArgb(255, red, green, blue))
                fnt.Dispose()
            End If


        Else
            If regnr > -1 Then

                red = game.Data.RegimeObj(regnr).Red2
                green = game.Data.RegimeObj(regnr).Green2
                blue = game.Data.RegimeObj(regnr).Blue2

                x = 0
                y = 0
                z = 0

                If red < 128 And green < 128 And blue < 128 Then
                    x = 255
                    y = 255
                    z = 255
                End If

            Else
                red = 255
                green = 255
                blue = 255
            End If
        End If

        g2.Dispose()

        Return tmpbmp2
    End Function

    Public Function DrawBigCounter(ByVal regnr As Integer) As Bitmap
        Dim sz1 As SizeF
        sz1 = New SizeF(0, 0)
        Dim col(0) As Integer

        ' A new bitmap is made on each call, so the caller owns it, unlike the shared buffer that
        ' DrawHistoryForce returns.
        Dim tmpbmp As Bitmap = New Bitmap(80, 80, PixelFormat.Format32bppPArgb)

        g2 = Graphics.FromImage(tmpbmp)
        ' Cleared to transparent so the counter's transparent areas stay see-through.
        g2.Clear(Color.Transparent)

        If regnr = -1 Then
            DrawSimple(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERBIG, 0), 0, 0)
        Else
            If IsNothing(game.Data.RegimeObj(regnr).TempCounterBig) Then
                game.Data.RegimeObj(regnr).DoTempCounterBig()
            End If
            DrawSimple(g2, game.Data.RegimeObj(regnr).TempCounterBig, 0, 0)
        End If


        g2.Dispose()

        Return tmpbmp
    End Function

End Class
