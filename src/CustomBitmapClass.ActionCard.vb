' Renders action cards as bitmaps for a game object supplied at construction. The constructor
' keeps that game reference and builds scratch bitmaps, their Graphics objects and pixel-sized
' fonts once per instance. DrawActionCard reads one entry of game.Data.ActionCardObj and paints a
' background chosen by colour scheme, an optional picture, and, for the full-size card, the title,
' the cost and a body text whose bracketed tags are first replaced with live game values. The
' small variant stops after the background, picture and a few fixed rectangles.
Option Strict Off
Option Explicit On

Imports ArabicSupport
Imports System.Drawing
Imports System.Windows
Imports System
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Web


Partial Public Class CustomBitmapClass

    ''' <summary>
    ''' Stores the game reference that every later draw call reads. It creates premultiplied 32-bit
    ''' ARGB scratch bitmaps of 38x38, 76x76 and 64x48 at DrawMod's DPI. g2 and g3 wrap the first
    ''' and third of these, and no Graphics is created for the 76x76 one here. All five fonts come
    ''' from the second family of game.FontCol and are sized in pixels, so their height does not
    ''' change with DPI.
    ''' </summary>
    Public Sub New(ByVal tgame As GameClass)
        game = tgame

        tmpbmp2 = New Bitmap(38, 38, Imaging.PixelFormat.Format32bppPArgb)
        tmpbmp2.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        tmpbmp2b = New Bitmap(76, 76, Imaging.PixelFormat.Format32bppPArgb)
        tmpbmp2b.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        g2 = Graphics.FromImage(tmpbmp2)

        tmpbmp3 = New Bitmap(64, 48, Imaging.PixelFormat.Format32bppPArgb)
        tmpbmp3.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        g3 = Graphics.FromImage(tmpbmp3)

        If game.IsWin10 Then
            stdFont1 = New Font(game.FontCol.Families(1), 11.0!, FontStyle.Bold, GraphicsUnit.Pixel)
        Else
            stdFont1 = New Font(game.FontCol.Families(1), 11.0!, FontStyle.Bold, GraphicsUnit.Pixel)
        End If
        stdFont1b = New Font(game.FontCol.Families(1), 10.0!, FontStyle.Bold, GraphicsUnit.Pixel)
        stdFont2 = New Font(game.FontCol.Families(1), 9.0!, FontStyle.Regular, GraphicsUnit.Pixel)
        Stdfont3 = New Font(game.FontCol.Families(1), 16.0!, FontStyle.Bold, GraphicsUnit.Pixel)
        Stdfont4 = New Font(game.FontCol.Families(1), 14.0!, FontStyle.Bold, GraphicsUnit.Pixel)

    End Sub

    ''' <summary>
    ''' nr indexes game.Data.ActionCardObj. The result is a new bitmap, 300x450 or 40x60 when small
    ''' is True, and it belongs to the caller. Only the Graphics created here is disposed before
    ''' returning.
    ''' </summary>
    Public Function DrawActionCard(ByVal nr As Integer, Optional ByVal roundnr As Integer = -1, Optional ByVal small As Boolean = False) As Bitmap
        Dim bitm As Bitmap
        Dim g As Graphics
        If Not small Then
            bitm = New Bitmap(300, 450, Imaging.PixelFormat.Format32bppPArgb)
        Else
            bitm = New Bitmap(40, 60, Imaging.PixelFormat.Format32bppPArgb)
        End If
        bitm.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        g = Graphics.FromImage(bitm)
        Dim r As Bitmap

        ' Maps ColorScheme to a card background. Zero or any negative value gives CARD1, and 1
        ' through 4 give CARD2 through CARD5. Any value above 4 also falls back to CARD5, so a
        ' scheme of 7 draws the same background as 4.
        If Not small Then
            If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
                DrawMod.DrawSimple(g, game.CARD1, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
                DrawMod.DrawSimple(g, game.CARD2, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
                DrawMod.DrawSimple(g, game.CARD3, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
                DrawMod.DrawSimple(g, game.CARD4, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
                DrawMod.DrawSimple(g, game.CARD5, 0, 0)
            Else
                DrawMod.DrawSimple(g, game.CARD5, 0, 0)
            End If
        Else
            ' This is the same scheme mapping as the full card, with the background scaled down to
            ' fill the 40x60 thumbnail.
            If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
                DrawMod.DrawScaled(g, game.CARD1, 0, 0, 40, 60, False)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
                DrawMod.DrawScaled(g, game.CARD2, 0, 0, 40, 60, False)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
                DrawMod.DrawScaled(g, game.CARD3, 0, 0, 40, 60, False)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
                DrawMod.DrawScaled(g, game.CARD4, 0, 0, 40, 60, False)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
                DrawMod.DrawScaled(g, game.CARD5, 0, 0, 40, 60, False)
            Else
                DrawMod.DrawScaled(g, game.CARD5, 0, 0, 40, 60, False)
            End If
        End If


        Dim compPar As String
        Dim p1 As Integer
        Dim p2 As Integer
        Dim vari As String
        Dim vari2 As String


        ' A picture is drawn only when EventPicNr is zero or more, so any negative number means
        ' the card has no picture.
        If game.Data.ActionCardObj(nr).EventPicNr > -1 Then

            If Not small Then
                r = BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0)
                DrawMod.DrawScaled(g, r, 17, 66, 260, 194, False)
                ' The frame is drawn after the event picture and at the same origin, so it
                ' overlays the picture's edges. Swapping the two calls would hide the frame.
                r = BitmapStore.GetBitmap(game.ACTIONFRAME, 0)
                DrawMod.DrawSimple(g, r, 17, 66)
            Else
                ' On the thumbnail, a Nato value of zero or more swaps the event picture for the
                ' matching game.NATO image. This branch is still reached only when EventPicNr is
                ' zero or more.
                If game.Data.ActionCardObj(nr).Nato > -1 Then
                    r = BitmapStore.GetBitmap(game.NATO(game.Data.ActionCardObj(nr).Nato), 0)
                    DrawMod.DrawScaled(g, r, 3, 11, 34, 22, False)
                Else
                    r = BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0)
                    DrawMod.DrawScaled(g, r, 3, 11, 34, 22, False)
                End If

                ' Four rectangles at fixed positions are drawn below the thumbnail picture, the
                ' first in white and the rest in black. They appear only on cards that have a
                ' picture.
                DrawMod.DrawRectangle(g, 4, 4, 12, 1, 255, 255, 255, 255, 1)
                DrawMod.DrawRectangle(g, 4, 37, 29, 1, 0, 0, 0, 255, 1)
                DrawMod.DrawRectangle(g, 4, 41, 27, 1, 0, 0, 0, 255, 1)
                DrawMod.DrawRectangle(g, 4, 45, 14, 1, 0, 0, 0, 255, 1)
            End If
        End If

        If Not small Then
            Dim textSize As SizeF = New SizeF()
            ' Picks the largest title font whose measured width is under 200. VicFont1 is tried
            ' first, then VicFont2. VicFont3 is used without measuring, so a very long title can
            ' still run past that width.
            textSize = g.MeasureString(game.Data.ActionCardObj(nr).Title, game.VicFont1)
            If textSize.Width < 200 Then
                DrawMod.DrawTextVic2(g, game.Data.ActionCardObj(nr).Title, game.VicFont1, 21, 30, game.VicColor2, game.VicColor2Shade)
            Else
                textSize = g.MeasureString(game.Data.ActionCardObj(nr).Title, game.VicFont2)
                If textSize.Width < 200 Then
                    DrawMod.DrawTextVic2(g, game.Data.ActionCardObj(nr).Title, game.VicFont2, 21, 30, game.VicColor2, game.VicColor2Shade)
                Else
                    DrawMod.DrawTextVic2(g, game.Data.ActionCardObj(nr).Title, game.VicFont3, 21, 30, game.VicColor2, game.VicColor2Shade)
                End If

            End If
            ' Str puts a leading space before non-negative numbers, and Trim strips it, so a cost
            ' of 25 prints as "25". A cost of exactly -1 prints "N/A" instead.
            compPar = Trim(Str(game.Data.ActionCardObj(nr).PPCost))
            If game.Data.ActionCardObj(nr).PPCost = -1 Then
                compPar = "N/A"
            End If
            DrawMod.DrawTextVic2(g, compPar, game.VicFont1, 223, 30, game.VicColor2, game.VicColor2Shade)
            compPar = game.Data.ActionCardObj(nr).Text

            Dim found2 As String
            Dim doit2 As Integer
            found2 = compPar
            doit2 = 1
            ' The first pass handles tags that expand to numbers. Each pass replaces only the
            ' first occurrence of each tag type, and the loop repeats while any replacement
            ' happened. Example: in "Gold [gamevar]3[/gamevar]", p1 is 6 and p2 is 16, so vari is
            ' "3". With GameSlot(3) = 12 the text becomes "Gold 12". Val turns a non-numeric index
            ' into 0.
            While doit2 = 1
                doit2 = 0

                p1 = InStr(found2, "[gamevar]")
                If p1 > 0 Then
                    p2 = InStr(found2, "[/gamevar]")
                    ' InStr always finds the first closing tag. If that tag comes before the
                    ' opening tag, nothing is replaced and this tag type stops taking part in the
                    ' loop.
                    If p2 > p1 And p2 > 0 Then
                        vari = Mid(found2, p1 + Len("[gamevar]"), p2 - (p1 + Len("[gamevar]")))
                        Dim index2 As Integer = CInt(Val(vari))
                        vari2 = Trim(Str(game.Data.GameSlot(index2)))
                        compPar = Left(found2, p1 - 1) & vari2 & Mid(found2, p2 + Len("[/gamevar]"))
                        found2 = compPar
                        doit2 = 1
                    End If
                End If


                p1 = InStr(found2, "[tempvar]")
                If p1 > 0 Then
                    p2 = InStr(found2, "[/tempvar]")
                    If p2 > p1 And p2 > 0 Then
                        vari = Mid(found2, p1 + Len("[tempvar]"), p2 - (p1 + Len("[tempvar]")))
                        Dim index2 As Integer = CInt(Val(vari))
                        vari2 = Trim(Str(game.Data.TempVar(index2)))
                        compPar = Left(found2, p1 - 1) & vari2 & Mid(found2, p2 + Len("[/tempvar]"))
                        found2 = compPar
                        doit2 = 1
                    End If
                End If

                p1 = InStr(found2, "[regimevar]")
                If p1 > 0 Then
                    p2 = InStr(found2, "[/regimevar]")
                    If p2 > p1 And p2 > 0 Then
                        vari = Mid(found2, p1 + Len("[regimevar]"), p2 - (p1 + Len("[regimevar]")))
                        Dim compa As Integer
                        compa = InStr(vari, ",")
                        ' A regimevar tag needs "regime,slot" inside it. Without a comma the tag
                        ' is left in the text, and because InStr always finds that same first
                        ' occurrence, any later regimevar tags stay unexpanded too.
                        If compa > 0 Then
                            vari2 = Left(vari, compa - 1)
                            Dim index2 As Integer = CInt(Val(vari2))
                            vari2 = Mid(vari, compa + 1)
                            Dim index3 As Integer = CInt(Val(vari2))

                            vari2 = Trim(Str(game.Data.RegimeObj(index2).RegimeSlot(index3)))
                            compPar = Left(found2, p1 - 1) & vari2 & Mid(found2, p2 + Len("[/regimevar]"))
                            found2 = compPar
                            doit2 = 1
                        End If

                    End If
                End If


            End While
            ' Name tags are resolved only after all numeric tags are gone. As a result, a nested
            ' index such as "[unitname][gamevar]2[/gamevar][/unitname]" first becomes a plain
            ' number, and that number is then looked up as a unit name.
            doit2 = 1
            While doit2 = 1
                doit2 = 0

                p1 = InStr(found2, "[regimename]")
                If p1 > 0 Then
                    p2 = InStr(found2, "[/regimename]")
                    If p2 > p1 And p2 > 0 Then
                        vari = Mid(found2, p1 + Len("[regimename]"), p2 - (p1 + Len("[regimename]")))

                        Dim index2 As Integer = CInt(Val(vari))

                        vari2 = game.Data.RegimeObj(index2).Name

                        compPar = Left(found2, p1 - 1) & vari2 & Mid(found2, p2 + Len("[/regimename]"))
                        found2 = compPar
                        doit2 = 1
                    End If
                End If

                p1 = InStr(found2, "[unitname]")
                If p1 > 0 Then
                    p2 = InStr(found2, "[/unitname]")
                    If p2 > p1 And p2 > 0 Then
                        vari = Mid(found2, p1 + Len("[unitname]"), p2 - (p1 + Len("[unitname]")))
                        Dim index4 As Integer = CInt(Val(vari))
                        vari2 = game.Data.UnitObj(index4).Name
                        compPar = Left(found2, p1 - 1) & vari2 & Mid(found2, p2 + Len("[/unitname]"))
                        found2 = compPar
                        doit2 = 1
                    End If
                End If

                p1 = InStr(found2, "[hexname]")
                If p1 > 0 Then
                    p2 = InStr(found2, "[/hexname]")
                    If p2 > p1 And p2 > 0 Then
                        vari = Mid(found2, p1 + Len("[hexname]"), p2 - (p1 + Len("[hexname]")))
                        Dim compa As Integer
                        compa = InStr(vari, ",")
                        If compa > 0 Then
                            vari2 = Left(vari, compa - 1)
                            Dim index2 As Integer = CInt(Val(vari2))
                            vari2 = Mid(vari, compa + 1)
                            Dim index3 As Integer = CInt(Val(vari2))
                            ' The text between the hexname tags is split at the comma into two
                            ' indexes, which are passed to GetHexName as its first two arguments.
                            vari2 = game.HandyFunctionsObj.GetHexName(index2, index3, 0, False)
                            compPar = Left(found2, p1 - 1) & vari2 & Mid(found2, p2 + Len("[/hexname]"))
                            found2 = compPar
                            doit2 = 1
                        End If
                    End If
                End If

            End While


            ' found2 starts as the raw card text, so text with no tags passes through unchanged.
            compPar = found2

            Dim textA As TextAreaClass
            ' Texts of 200 characters or more switch to VicFont3 and pass 16 instead of 20 in the
            ' same argument position. All three shorter length ranges build the text area with
            ' identical arguments.
            If Len(compPar) < 75 Then
                textA = New TextAreaClass(game, 282, 10, game.VicFont2, "", False, compPar, System.Drawing.Color.Black, 0, 20, bitm, 15, 275, False, True, 0, False)
            ElseIf Len(compPar) < 125 Then
                textA = New TextAreaClass(game, 282, 10, game.VicFont2, "", False, compPar, System.Drawing.Color.Black, 0, 20, bitm, 15, 275, False, True, 0, False)
            ElseIf Len(compPar) < 200 Then
                textA = New TextAreaClass(game, 282, 10, game.VicFont2, "", False, compPar, System.Drawing.Color.Black, 0, 20, bitm, 15, 275, False, True, 0, False)
            Else
                textA = New TextAreaClass(game, 282, 10, game.VicFont3, "", False, compPar, System.Drawing.Color.Black, 0, 16, bitm, 15, 275, False, True, 0, False)
            End If

            ' The text area is built with the card bitmap and the offset (15, 275). Paint returns
            ' a bitmap that is then drawn onto the card at that same offset.
            r = textA.Paint()
            DrawMod.DrawSimple(g, r, 15, 275)
        End If

        ' Only the Graphics is released here. bitm stays alive because it is the return value.
        If Not IsNothing(g) Then
            g.Dispose()
            g = Nothing
        End If

        DrawActionCard = bitm

    End Function


End Class
