' Renders an action card into a new bitmap and prepares per-texture byte caches for custom hex
' art. DrawActionCardDC4interface builds the card in layers: a background event picture, then a
' frame chosen by the card's colour scheme, then the title and cost, then body text whose inline
' tags have been replaced with live game values. The caller owns the returned bitmap.
' InitializeTextureRelatedStuff only acts when rule variable 998 equals 1. It creates shared
' scratch hex bitmaps once and builds a SimpleByteCache for each texture ID whose
' simpleByteCacheSet flag is still False, raising the flag so that later calls skip that ID.
Partial Public Class CustomBitmapClass



    ''' <summary>
    ''' nr indexes ActionCardObj. regnr picks the regime whose UseAlternateActionCardPics setting
    ''' decides between the card's two pictures.
    ''' </summary>
    Function DrawActionCardDC4interface(ByVal regnr As Integer, ByVal nr As Integer, Optional ByVal roundnr As Integer = -1, Optional ByVal size As Integer = 1, Optional ByVal Shaded As Boolean = False, Optional ByVal Percent As Integer = 0) As Bitmap
        Dim b As Bitmap
        ' Size 1 gives a 190 by 266 card and size 2 a 105 by 147 card. Any other value gives a 33
        ' by 46 bitmap, and none of the picture, frame or text branches below draw on it.
        If size = 1 Then
            b = New Bitmap(190, 266, Imaging.PixelFormat.Format32bppPArgb)
        ElseIf size = 2 Then
            b = New Bitmap(105, 147, Imaging.PixelFormat.Format32bppPArgb)
        Else
            b = New Bitmap(33, 46, Imaging.PixelFormat.Format32bppPArgb)
        End If
        b.SetResolution(DPIx, DPIy)
        Dim g As Graphics
        g = Graphics.FromImage(b)
        Dim CustomText As String
        Dim DoneFlag As Integer
        Dim NewText As String
        Dim TempText As String
        Dim PartText As String
        Dim VarNr, VarNr2, TempCol, TempRow As Integer
        Dim TempColor As Color

        If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
            TempColor = Color.White
        ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
            TempColor = Color.White
        ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
            TempColor = Color.White
        ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
            TempColor = Color.White
        ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
            TempColor = Color.White
        Else
            TempColor = Color.White
        End If
        ' Mapping -1 to 0 makes the RegimeObj lookups below read regime 0 instead of index -1.
        If regnr = -1 Then
            regnr = 0
        End If

        Dim TempBM As Bitmap

        Dim DidPic As Boolean
        DidPic = False
        ' First pass: the main event picture, used only after round 0 and only when the regime
        ' does not use alternate pictures. AndAlso skips the regime lookup when the card has no
        ' picture.
        If game.Data.ActionCardObj(nr).EventPicNr > -1 AndAlso game.Data.Round > 0 Then
            If game.Data.RegimeObj(regnr).UseAlternateActionCardPics = False Then
                DidPic = True
                'put big PIC in background
                If size = 1 Then
                    ' Size 1 draws the picture unscaled from the top-left corner, while size 2
                    ' scales it to the full 105 by 147 card.
                    TempBM = BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0)
                    DrawMod.DrawSimple(g, TempBM, 0, 0)
                ElseIf size = 2 Then
                    TempBM = BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0)
                    DrawMod.DrawScaled(g, TempBM, 0, 0, 105, 147, False)
                End If
            End If
        End If
        If game.Data.Round > 0 Then
            ' Second pass: the alternate picture, for regimes that use alternates. Because And
            ' does not short-circuit, RegimeObj(regnr) is read whenever Round is above 0, so regnr
            ' must then be a valid regime index.
            If DidPic = False And game.Data.ActionCardObj(nr).AlternateEventPicNr > -1 And game.Data.RegimeObj(regnr).UseAlternateActionCardPics Then
                DidPic = True
                'put big PIC in background
                If size = 1 Then
                    TempBM = BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).AlternateEventPicNr), 0)
                    DrawMod.DrawSimple(g, TempBM, 0, 0)
                ElseIf size = 2 Then
                    TempBM = BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).AlternateEventPicNr), 0)
                    DrawMod.DrawScaled(g, TempBM, 0, 0, 105, 147, False)
                End If
            End If
        End If
        ' Fallback: draws the main picture when neither pass drew, which covers round 0 or below
        ' and a regime that uses alternates on a card without one. Example: Round 3, alternates
        ' on, EventPicNr 5 and AlternateEventPicNr -1 skips both passes, and picture 5 is drawn
        ' here.
        If DidPic = False And game.Data.ActionCardObj(nr).EventPicNr > -1 Then
            DidPic = True
            'put big PIC in background
            If size = 1 Then
                TempBM = BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0)
                DrawMod.DrawSimple(g, TempBM, 0, 0)
            ElseIf size = 2 Then
                TempBM = BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0)
                DrawMod.DrawScaled(g, TempBM, 0, 0, 105, 147, False)
            End If
        End If

        ' The frame is drawn over the picture. Scheme 0 or below uses the first frame and schemes
        ' 1 to 5 the next five, while anything above 5 falls back to the same frame as scheme 4.
        If size = 1 Then
            If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
                TempBM = BitmapStore.GetBitmap(game.MARCCARD1A, 0)
                DrawMod.DrawSimple(g, TempBM, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
                TempBM = BitmapStore.GetBitmap(game.MARCCARD2A, 0)
                DrawMod.DrawSimple(g, TempBM, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
                TempBM = BitmapStore.GetBitmap(game.MARCCARD3A, 0)
                DrawMod.DrawSimple(g, TempBM, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
                TempBM = BitmapStore.GetBitmap(game.MARCCARD4A, 0)
                DrawMod.DrawSimple(g, TempBM, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
                TempBM = BitmapStore.GetBitmap(game.MARCCARD5A, 0)
                DrawMod.DrawSimple(g, TempBM, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 5 Then
                TempBM = BitmapStore.GetBitmap(game.MARCCARD6A, 0)
                DrawMod.DrawSimple(g, TempBM, 0, 0)
            Else
                TempBM = BitmapStore.GetBitmap(game.MARCCARD5A, 0)
                DrawMod.DrawSimple(g, TempBM, 0, 0)
            End If

        ElseIf size = 2 Then
            ' The B frames are drawn unscaled at the origin, unlike the size 2 picture, which is
            ' scaled.
            If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
                TempBM = BitmapStore.GetBitmap(game.MARCCARD1B, 0)
                DrawMod.DrawSimple(g, TempBM, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
                TempBM = BitmapStore.GetBitmap(game.MARCCARD2B, 0)
                DrawMod.DrawSimple(g, TempBM, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
                TempBM = BitmapStore.GetBitmap(game.MARCCARD3B, 0)
                DrawMod.DrawSimple(g, TempBM, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
                TempBM = BitmapStore.GetBitmap(game.MARCCARD4B, 0)
                DrawMod.DrawSimple(g, TempBM, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
                TempBM = BitmapStore.GetBitmap(game.MARCCARD5B, 0)
                DrawMod.DrawSimple(g, TempBM, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 5 Then
                TempBM = BitmapStore.GetBitmap(game.MARCCARD6B, 0)
                DrawMod.DrawSimple(g, TempBM, 0, 0)
            Else
                TempBM = BitmapStore.GetBitmap(game.MARCCARD5B, 0)
                DrawMod.DrawSimple(g, TempBM, 0, 0)
            End If

        End If

        ' Tags are expanded in a copy, so the card's stored Text keeps its tags.
        CustomText = game.Data.ActionCardObj(nr).Text

        ' Each pass replaces at most the first occurrence of each numeric tag and repeats while
        ' any replacement happened, so three gamevar tags need three passes. Both InStr calls
        ' search from the start. If the first closing tag comes before the first opening tag,
        ' nothing is replaced and the remaining tags stay as literal text.
        DoneFlag = 1
        Do While DoneFlag = 1
            DoneFlag = 0
            'scan for gamevar
            VarNr = InStr(CustomText, "[gamevar]")
            If VarNr > 0 Then
                VarNr2 = InStr(CustomText, "[/gamevar]")
                If VarNr2 > VarNr And VarNr2 > 0 Then
                    TempText = Mid(CustomText, VarNr + Len("[gamevar]"), VarNr2 - (VarNr + Len("[gamevar]")))
                    ' Val reads leading digits, so a non-numeric index yields 0. Example: 'Gold
                    ' [gamevar]12[/gamevar]' with GameSlot(12) = 350 becomes 'Gold 350'; Trim
                    ' drops the leading space that Str adds to non-negative numbers.
                    TempRow = Val(TempText)
                    TempText = Trim(Str(game.Data.GameSlot(TempRow)))
                    NewText = Left(CustomText, VarNr - 1) + TempText + Mid(CustomText, VarNr2 + Len("[/gamevar]"))
                    CustomText = NewText
                    DoneFlag = 1
                End If
            End If

            'scan for tempvar
            VarNr = InStr(CustomText, "[tempvar]")
            If VarNr > 0 Then
                VarNr2 = InStr(CustomText, "[/tempvar]")
                If VarNr2 > VarNr And VarNr2 > 0 Then
                    TempText = Mid(CustomText, VarNr + Len("[tempvar]"), VarNr2 - (VarNr + Len("[tempvar]")))
                    TempRow = Val(TempText)
                    TempText = Trim(Str(game.Data.TempVar(TempRow)))
                    NewText = Left(CustomText, VarNr - 1) + TempText + Mid(CustomText, VarNr2 + Len("[/tempvar]"))
                    CustomText = NewText
                    DoneFlag = 1
                End If
            End If

            'scan for regimevar
            VarNr = InStr(CustomText, "[regimevar]")
            If VarNr > 0 Then
                VarNr2 = InStr(CustomText, "[/regimevar]")
                If VarNr2 > VarNr And VarNr2 > 0 Then
                    TempText = Mid(CustomText, VarNr + Len("[regimevar]"), VarNr2 - (VarNr + Len("[regimevar]")))
                    Dim Pos2 As Integer
                    Pos2 = InStr(TempText, ",")
                    ' The index must be written as 'regime,slot', such as '2,7' for
                    ' RegimeObj(2).RegimeSlot(7). Without a comma the tag is left in place and
                    ' does not set DoneFlag.
                    If Pos2 > 0 Then
                        PartText = Left(TempText, Pos2 - 1)
                        TempRow = Val(PartText)
                        PartText = Mid(TempText, Pos2 + 1)
                        TempCol = Val(PartText)
                        PartText = Trim(Str(game.Data.RegimeObj(TempRow).RegimeSlot(TempCol)))
                        NewText = Left(CustomText, VarNr - 1) + PartText + Mid(CustomText, VarNr2 + Len("[/regimevar]"))
                        CustomText = NewText
                        DoneFlag = 1
                    End If
                End If
            End If
        Loop

        ' Name tags are expanded only after the numeric loop has finished. A name tag whose index
        ' is itself a tag, such as [regimename][gamevar]3[/gamevar][/regimename], therefore has
        ' its index turned into a number first.
        DoneFlag = 1
        Do While DoneFlag = 1
            DoneFlag = 0
            'scan for regimename
            VarNr = InStr(CustomText, "[regimename]")
            If VarNr > 0 Then
                VarNr2 = InStr(CustomText, "[/regimename]")
                If VarNr2 > VarNr And VarNr2 > 0 Then
                    TempText = Mid(CustomText, VarNr + Len("[regimename]"), VarNr2 - (VarNr + Len("[regimename]")))
                    TempRow = Val(TempText)
                    PartText = game.Data.RegimeObj(TempRow).Name
                    NewText = Left(CustomText, VarNr - 1) + PartText + Mid(CustomText, VarNr2 + Len("[/regimename]"))
                    CustomText = NewText
                    DoneFlag = 1
                End If
            End If
            'scan for unitname
            VarNr = InStr(CustomText, "[unitname]")
            If VarNr > 0 Then
                VarNr2 = InStr(CustomText, "[/unitname]")
                If VarNr2 > VarNr And VarNr2 > 0 Then
                    TempText = Mid(CustomText, VarNr + Len("[unitname]"), VarNr2 - (VarNr + Len("[unitname]")))
                    TempRow = Val(TempText)
                    PartText = game.Data.UnitObj(TempRow).Name
                    NewText = Left(CustomText, VarNr - 1) + PartText + Mid(CustomText, VarNr2 + Len("[/unitname]"))
                    CustomText = NewText
                    DoneFlag = 1
                End If
            End If
            'scan for hexname
            VarNr = InStr(CustomText, "[hexname]")
            If VarNr > 0 Then
                VarNr2 = InStr(CustomText, "[/hexname]")
                If VarNr2 > VarNr And VarNr2 > 0 Then
                    TempText = Mid(CustomText, VarNr + Len("[hexname]"), VarNr2 - (VarNr + Len("[hexname]")))
                    Dim Pos2 As Integer
                    Pos2 = InStr(TempText, ",")
                    ' Hex tags take 'x,y', which is passed to GetHexName with 0 and False. A tag
                    ' without a comma stays literal.
                    If Pos2 > 0 Then
                        PartText = Left(TempText, Pos2 - 1)
                        TempRow = Val(PartText)
                        PartText = Mid(TempText, Pos2 + 1)
                        TempCol = Val(PartText)
                        PartText = game.HandyFunctionsObj.GetHexName(TempRow, TempCol, 0, False)
                        NewText = Left(CustomText, VarNr - 1) + PartText + Mid(CustomText, VarNr2 + Len("[/hexname]"))
                        CustomText = NewText
                        DoneFlag = 1
                    End If
                End If
            End If

        Loop

        If size = 1 Then

            Dim SizeF As Drawing.SizeF
            SizeF = Nothing

            ' The title is upper-cased, then shortened one character at a time until it measures
            ' at most 160 pixels. The ellipsis is added after the last measurement, so the final
            ' string can be wider than 160.
            NewText = UCase(game.Data.ActionCardObj(nr).Title)
            SizeF = g.MeasureString(NewText, game.BradatroFont16)
            Dim Flag As Integer

            Flag = 0
            While (SizeF.Width > 160)
                NewText = Left(NewText, Len(NewText) - 1)
                SizeF = g.MeasureString(NewText, game.BradatroFont16)
                Flag = 1
            End While
            If Flag = 1 Then
                NewText = NewText + "..."
            End If
            ' Flag is reused as the x position: 109 minus half the width, rounded to Integer. A
            ' 100-pixel-wide title therefore starts at x 59, which centres it on x 109.
            Flag = 40 + (69 - (SizeF.Width / 2))
            DrawMod.DrawTextColouredBradatro(g, NewText, game.BradatroFont16, Flag, 5, TempColor, False)

            ' PPCost -1 shows N/A and 0 shows an asterisk. When HisVarCostType is above -1, a zero
            ' cost shows the HisVarCostQty amount instead.
            NewText = Trim(Str(game.Data.ActionCardObj(nr).PPCost))
            If game.Data.ActionCardObj(nr).PPCost = -1 Then
                NewText = "N/A"
            End If
            If game.Data.ActionCardObj(nr).PPCost = 0 Then
                NewText = "*"
                If game.Data.ActionCardObj(nr).HisVarCostType > -1 Then
                    NewText = game.Data.ActionCardObj(nr).HisVarCostQty.ToString
                End If
            End If
            SizeF = g.MeasureString(NewText, game.BradatroFont3)
            'centre the PP text - add 'offset' to get the correct horizontal coords
            Flag = 4 + (17 - (SizeF.Width / 2))
            DrawMod.DrawTextColouredBradatro(g, NewText, game.BradatroFont3, Flag, 4, Color.White, False)

            NewText = CustomText

            Dim TAObj As TextAreaClass
            ' This first text area only measures how tall the wrapped body text is; it is disposed
            ' without being painted.
            TAObj = New TextAreaClass(game,
                                       220,
                                       8,
                                       game.BradatroFont8c,
                                       "",
                                       False,
                                       NewText,
                                       Color.Black,
                                       0,
                                       13,
                                       b,
                                       -17,
                                       196,
                                       True,
                                       True,
                                       0,
                                       True)


            Dim HeightUsed As Integer
            HeightUsed = TAObj.HeightUsed()
            TAObj.Dispose()
            TAObj = Nothing
            ' The offset centres the text in a 56-pixel band starting at y 196. CInt rounds halves
            ' to even, so a height of 41 gives 7.5, which rounds to 8, and the text starts at y
            ' 204. Text taller than 56 gets a negative offset and starts above y 196.
            TAObj = New TextAreaClass(game,
                                   220,
                                   8,
                                   game.BradatroFont8c,
                                   "",
                                   False,
                                   NewText,
                                   Color.Black,
                                   0,
                                   13,
                                   b,
                                   -17,
                                   196 + CInt((56 - HeightUsed) / 2),
                                   True,
                                   True,
                                   0,
                                   True)

            TempBM = TAObj.Paint
            DrawMod.DrawSimple(g, TempBM, -17, 196 + CInt((56 - HeightUsed) / 2))
            TAObj.Dispose()
            TAObj = Nothing
            ' The painted bitmap and the text area are both disposed once their output has been
            ' copied onto b.
            TempBM.Dispose()
            TempBM = Nothing

        ElseIf size = 2 Then

            Dim SizeF As Drawing.SizeF
            SizeF = Nothing

            NewText = UCase(game.Data.ActionCardObj(nr).Title)
            Dim Flag As Integer
            Flag = 0
            SizeF = g.MeasureString(NewText, game.BradatroFont16)
            ' The fit test uses BradatroFont16 against 122 pixels, while the title is measured for
            ' centring and drawn with BradatroFont5.
            While (SizeF.Width > 122)
                ' The width is measured before a character is removed, so the loop ends one
                ' character shorter than the longest prefix that fitted. The first round also
                ' measures the untrimmed title a second time.
                SizeF = g.MeasureString(NewText, game.BradatroFont16)
                NewText = Left(NewText, Len(NewText) - 1)
                Flag = 1
            End While
            If Flag = 1 Then
                NewText = NewText + "..."
            End If

            SizeF = g.MeasureString(NewText, game.BradatroFont5)
            'centre the title
            Flag = 24 + (37 - (SizeF.Width / 2))
            DrawMod.DrawTextColouredBradatro(g, NewText, game.BradatroFont5, Flag, 3, TempColor, True)

            NewText = Trim(Str(game.Data.ActionCardObj(nr).PPCost))
            If game.Data.ActionCardObj(nr).PPCost = -1 Then
                NewText = "N/A"
            End If
            If game.Data.ActionCardObj(nr).PPCost = 0 Then
                ' At size 2 a zero cost reads FREE rather than the asterisk used at size 1.
                NewText = "FREE"
                If game.Data.ActionCardObj(nr).HisVarCostType > -1 Then
                    NewText = game.Data.ActionCardObj(nr).HisVarCostQty.ToString
                End If
            End If

            SizeF = g.MeasureString(NewText, game.BradatroFont7)
            'centre the PP text - add 'offset' to get the correct horizontal coords
            Flag = 3 + (10 - (SizeF.Width / 2))
            DrawMod.DrawTextColouredBradatro(g, NewText, game.BradatroFont7, Flag, 2, Color.White, False)

            NewText = CustomText


            Dim TAobj As TextAreaClass
            TAobj = New TextAreaClass(game,
                                       155,
                                       9,
                                       game.BradatroFont13,
                                       "",
                                       False,
                                       NewText,
                                       Color.Black,
                                       0,
                                       9,
                                       b,
                                       -22,
                                       99,
                                       True,
                                       True,
                                       0,
                                       True)

            Dim Heightused As Integer
            Heightused = TAobj.HeightUsed()

            ' The body text is shrunk until its height is at most 35. Each round keeps 80 percent
            ' of the current length, counting the earlier ellipsis, and adds a new one. Example:
            ' 200 characters become 163, then CInt(130.4) = 130 plus three gives 133.
            Do While Heightused > 35

                'reduce Text size
                TAobj.Dispose()
                TAobj = Nothing
                NewText = Left(NewText, CInt(0.8 * NewText.Length)) + "..."
                TAobj = New TextAreaClass(game,
                                       155,
                                       9,
                                       game.BradatroFont13,
                                       "",
                                       False,
                                       NewText,
                                       Color.Black,
                                       0,
                                       9,
                                       b,
                                       -22,
                                       99,
                                       True,
                                       True,
                                       0,
                                       True)
                Heightused = TAobj.HeightUsed()
            Loop

            TAobj.Dispose()
            TAobj = Nothing
            ' The final text is centred in a 45-pixel band from y 99. After the loop the height is
            ' at most 35, so the offset is at least 5.
            TAobj = New TextAreaClass(game,
                                       155,
                                       9,
                                       game.BradatroFont13,
                                       "",
                                       False,
                                       NewText,
                                       Color.Black,
                                       0,
                                       9,
                                       b,
                                       -22,
                                       99 + CInt((45 - Heightused) / 2),
                                       True,
                                       True,
                                       0,
                                       True)
            TempBM = TAobj.Paint
            DrawMod.DrawSimple(g, TempBM, -22, 99 + CInt((45 - Heightused) / 2))
            TAobj.Dispose()
            TAobj = Nothing
            TempBM.Dispose()
            TempBM = Nothing

            If Shaded Then 'put shadings on top putting it further into the background

                ' This gradient is drawn last, so it darkens the picture, frame and text alike,
                ' from alpha 100 black to alpha 200 black over a 100 by 145 area.
                DrawMod.DrawBlockGradient2(g, 0, 0, 100, 145, Color.FromArgb(100, 0, 0, 0), Color.FromArgb(200, 0, 0, 0))

            End If

        ElseIf size = 3 Then



        End If

        ' Only the Graphics is released here; b is returned, and its disposal is left to the
        ' caller.
        If IsNothing(g) = False Then
            g.Dispose()
            g = Nothing
        End If

        Return b

    End Function

    ''' <summary>
    ''' Both blocks test the same rule variable, so the wait cursor set in the first block is reset
    ''' to the default at the end of the second.
    ''' </summary>
    Public Sub InitializeTextureRelatedStuff()

        'Create Bitmaps for shifting, and Read in Pre-Hex textures, and Hex border textures
        If game.Data.RuleVar(998) = 1 Then
            ' The cursor changes sit in empty Catch blocks, so any failure to reach the form is
            ' swallowed and cache building goes on.
            Try
                DrawMod.TGame.FormRef.Cursor = System.Windows.Forms.Cursors.WaitCursor
            Catch
            End Try

            ' Only tempHexSmall is checked, so all three scratch bitmaps are created together on
            ' the first call and reused on later calls. Each size doubles both sides of the one
            ' before.
            If IsNothing(game.CustomBitmapObj.tempHexSmall) = True Then
                game.CustomBitmapObj.tempHexSmall = New Bitmap(32, 24, Imaging.PixelFormat.Format32bppPArgb)
                game.CustomBitmapObj.tempHexSmall.SetResolution(DPIx, DPIy)
                game.CustomBitmapObj.tempHexMed = New Bitmap(64, 48, Imaging.PixelFormat.Format32bppPArgb)
                game.CustomBitmapObj.tempHexMed.SetResolution(DPIx, DPIy)
                game.CustomBitmapObj.tempHexBig = New Bitmap(128, 96, Imaging.PixelFormat.Format32bppPArgb)
                game.CustomBitmapObj.tempHexBig.SetResolution(DPIx, DPIy)
            End If

        End If

        If game.Data.RuleVar(998) = 1 Then 'Custom Hex Artwork allowance

            Dim i As Integer
            Dim HexArtID As Integer
            Dim HexBorderID As Integer
            Dim TempBM1, TempBM2, TempBM3 As Bitmap


            ' The loop runs to LandscapeTypeCounter inclusive, so that counter is the highest
            ' valid index, not a count.
            For i = 0 To game.Data.LandscapeTypeCounter
                If game.Data.LandscapeTypeObj(i).UsePreHexTexture = True Or game.Data.LandscapeTypeObj(i).UsePreHexBorderTexture = True Then

                    HexArtID = game.Data.LandscapeTypeObj(i).PreHexTextureID
                    HexBorderID = game.Data.LandscapeTypeObj(i).SheetSpriteID

                    ' The flag is raised even when UsePreHexTexture is False and no cache was
                    ' built. Any later landscape sharing this ID is then skipped.
                    If BitmapStore.simpleByteCacheSet(HexArtID) = False Then

                        If game.Data.LandscapeTypeObj(i).UsePreHexTexture Then
                            BitmapStore.simpleByteCacheObj(HexArtID) = New SimpleByteCache

                            ' Variants 0, 1 and -1 of the texture are fetched and passed to the
                            ' cache in that order, together with the ID.
                            TempBM1 = BitmapStore.GetBitmap(HexArtID, 0)
                            TempBM2 = BitmapStore.GetBitmap(HexArtID, 1)
                            TempBM3 = BitmapStore.GetBitmap(HexArtID, -1)

                            BitmapStore.simpleByteCacheObj(HexArtID).SetMultiRGBCache(TempBM1, TempBM2, TempBM3, HexArtID)

                        End If

                        BitmapStore.simpleByteCacheSet(HexArtID) = True
                    End If

                    If BitmapStore.simpleByteCacheSet(HexBorderID) = False Then

                        ' A border cache also needs UseSheet to be True and is built from the
                        ' sheet sprite rather than the pre-hex texture.
                        If game.Data.LandscapeTypeObj(i).UseSheet = True And game.Data.LandscapeTypeObj(i).UsePreHexBorderTexture Then
                            BitmapStore.simpleByteCacheObj(HexBorderID) = New SimpleByteCache

                            ' The local variables are filled in reverse order, but the call below
                            ' still receives variants 0, 1 and -1 in that order.
                            TempBM3 = BitmapStore.GetBitmap(game.Data.LandscapeTypeObj(i).SheetSpriteID, 0)
                            TempBM2 = BitmapStore.GetBitmap(game.Data.LandscapeTypeObj(i).SheetSpriteID, 1)
                            TempBM1 = BitmapStore.GetBitmap(game.Data.LandscapeTypeObj(i).SheetSpriteID, -1)

                            BitmapStore.simpleByteCacheObj(HexBorderID).SetSingleFredAlphaCache(TempBM3, TempBM2, TempBM1, game.Data.LandscapeTypeObj(i).SheetSpriteID)
                        End If
                        BitmapStore.simpleByteCacheSet(HexBorderID) = True
                    End If

                End If
            Next i


            ' The white hex gets a single alpha cache without an ID. It is built only while its
            ' flag is False, like the texture caches.
            If BitmapStore.simpleByteCacheSet(game.WHITEHEX) = False Then
                BitmapStore.simpleByteCacheObj(game.WHITEHEX) = New SimpleByteCache

                TempBM3 = BitmapStore.GetBitmap(game.WHITEHEX, 0)
                TempBM2 = BitmapStore.GetBitmap(game.WHITEHEX, 1)
                TempBM1 = BitmapStore.GetBitmap(game.WHITEHEX, -1)

                BitmapStore.simpleByteCacheObj(game.WHITEHEX).SetSingleAlphaCache(TempBM3, TempBM2, TempBM1)

                BitmapStore.simpleByteCacheSet(game.WHITEHEX) = True
            End If

            Try
                DrawMod.TGame.FormRef.Cursor = System.Windows.Forms.Cursors.Default
            Catch
            End Try
        End If

    End Sub

End Class
