' Renders one action card as a new bitmap in one of three sizes. It stacks a colour-scheme frame,
' a card picture, a title, a cost label and body text. Before drawing, it expands placeholder tags
' in the card text from game, regime, unit and hex data. When RuleVar(701) is set, all of this is
' handed to DrawActionCardDC4interface. The caller receives the bitmap, and only the Graphics
' object made here is disposed.
Option Strict Off
Option Explicit On

Partial Public Class CustomBitmapClass

	''' <summary>
	''' size 1 gives a 190x266 card, 2 gives 105x147, and any other value gives 33x46. Only size 3
	''' gets the small-card overlays, so other values show just the frame and picture. Percent is
	''' drawn only on size 3.
	''' </summary>
	Function DrawActionCardBradatro2(ByVal regnr As Integer, ByVal nr As Integer, Optional ByVal roundnr As Integer = -1, Optional ByVal size As Integer = 1, Optional ByVal Shaded As Boolean = False, Optional ByVal Percent As Integer = 0) As System.Drawing.Bitmap

		Dim bm2 As Bitmap
		Dim text As String

		' This check runs before any bitmap is allocated, so the delegated path builds its own
		' image.
		If game.Data.RuleVar(701) > 0 Then
			Return DrawActionCardDC4interface(regnr, nr, roundnr, size, Shaded, Percent)
		End If

		If size = 1 Then
			bm2 = New Bitmap(190, 266, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
		ElseIf size = 2 Then
			bm2 = New Bitmap(105, 147, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
		Else
			bm2 = New Bitmap(33, 46, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
		End If
		' The canvas takes the DrawMod DPI so that MeasureString widths match the pixel positions
		' used below.
		bm2.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
		Dim g2 As Graphics = Graphics.FromImage(bm2)

		Dim state As Integer
		Dim txt As String
		Dim code As String
		Dim value As String
		Dim cellx As Integer
		Dim celly As Integer
		Dim posa, posb As Integer
		Dim RGBCol As Color = Color.White
		' Every branch sets white, so the title and the size-3 strip are white for any
		' ColorScheme.
		If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
			RGBCol = Color.White
		ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
			RGBCol = Color.White
		ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
			RGBCol = Color.White
		ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
			RGBCol = Color.White
		ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
			RGBCol = Color.White
		Else
			RGBCol = Color.White
		End If
		Dim resize As Integer
		Dim tempsize As SizeF
		Dim temptext As String
		Dim ttext As TextAreaClass
		Dim xsize As SizeF
		Dim xtext As TextAreaClass
		Dim pic2 As Bitmap

		' The frame is chosen by scheme and size (suffix A, B or C). Scheme 0 or below uses set 1,
		' 1 to 5 use sets 2 to 6, and anything above 5 reuses set 5, the same as scheme 4.
		If size = 1 Then
			If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
				pic2 = BitmapStore.GetBitmap(game.MARCCARD1A, 0)
				DrawMod.DrawSimple(g2, pic2, 0, 0)
			ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
				pic2 = BitmapStore.GetBitmap(game.MARCCARD2A, 0)
				DrawMod.DrawSimple(g2, pic2, 0, 0)
			ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
				pic2 = BitmapStore.GetBitmap(game.MARCCARD3A, 0)
				DrawMod.DrawSimple(g2, pic2, 0, 0)
			ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
				pic2 = BitmapStore.GetBitmap(game.MARCCARD4A, 0)
				DrawMod.DrawSimple(g2, pic2, 0, 0)
			ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
				pic2 = BitmapStore.GetBitmap(game.MARCCARD5A, 0)
				DrawMod.DrawSimple(g2, pic2, 0, 0)
			ElseIf game.Data.ActionCardObj(nr).ColorScheme = 5 Then
				pic2 = BitmapStore.GetBitmap(game.MARCCARD6A, 0)
				DrawMod.DrawSimple(g2, pic2, 0, 0)
			Else
				pic2 = BitmapStore.GetBitmap(game.MARCCARD5A, 0)
				DrawMod.DrawSimple(g2, pic2, 0, 0)
			End If
		ElseIf size = 2 Then
			If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
				pic2 = BitmapStore.GetBitmap(game.MARCCARD1B, 0)
				DrawMod.DrawSimple(g2, pic2, 0, 0)
			ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
				pic2 = BitmapStore.GetBitmap(game.MARCCARD2B, 0)
				DrawMod.DrawSimple(g2, pic2, 0, 0)
			ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
				pic2 = BitmapStore.GetBitmap(game.MARCCARD3B, 0)
				DrawMod.DrawSimple(g2, pic2, 0, 0)
			ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
				pic2 = BitmapStore.GetBitmap(game.MARCCARD4B, 0)
				DrawMod.DrawSimple(g2, pic2, 0, 0)
			ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
				pic2 = BitmapStore.GetBitmap(game.MARCCARD5B, 0)
				DrawMod.DrawSimple(g2, pic2, 0, 0)
			ElseIf game.Data.ActionCardObj(nr).ColorScheme = 5 Then
				pic2 = BitmapStore.GetBitmap(game.MARCCARD6B, 0)
				DrawMod.DrawSimple(g2, pic2, 0, 0)
			Else
				pic2 = BitmapStore.GetBitmap(game.MARCCARD5B, 0)
				DrawMod.DrawSimple(g2, pic2, 0, 0)
			End If
		Else
			If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
				pic2 = BitmapStore.GetBitmap(game.MARCCARD1C, 0)
				DrawMod.DrawSimple(g2, pic2, 0, 0)
			ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
				pic2 = BitmapStore.GetBitmap(game.MARCCARD2C, 0)
				DrawMod.DrawSimple(g2, pic2, 0, 0)
			ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
				pic2 = BitmapStore.GetBitmap(game.MARCCARD3C, 0)
				DrawMod.DrawSimple(g2, pic2, 0, 0)
			ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
				pic2 = BitmapStore.GetBitmap(game.MARCCARD4C, 0)
				DrawMod.DrawSimple(g2, pic2, 0, 0)
			ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
				pic2 = BitmapStore.GetBitmap(game.MARCCARD5C, 0)
				DrawMod.DrawSimple(g2, pic2, 0, 0)
			ElseIf game.Data.ActionCardObj(nr).ColorScheme = 5 Then
				pic2 = BitmapStore.GetBitmap(game.MARCCARD6C, 0)
				DrawMod.DrawSimple(g2, pic2, 0, 0)
			Else
				pic2 = BitmapStore.GetBitmap(game.MARCCARD5C, 0)
				DrawMod.DrawSimple(g2, pic2, 0, 0)
			End If
		End If

		' Without this, an index of -1 would fail on RegimeObj below, so regime 0's picture
		' preference is used instead.
		If regnr = -1 Then
			regnr = 0
		End If
		Dim drawn As Boolean = False
		' The first pass takes the normal event picture, but only after round 0 and only for
		' regimes that don't want alternates. The placement numbers are repeated in all three
		' passes, so a layout change must be made in each.
		If game.Data.ActionCardObj(nr).EventPicNr > -1 AndAlso game.Data.Round > 0 AndAlso game.Data.RegimeObj(regnr).UseAlternateActionCardPics = False Then
			drawn = True
			If size = 1 Then
				pic2 = BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0)
				DrawMod.DrawScaled(g2, pic2, 8, 37, 165, 76, False)
			ElseIf size = 2 Then
				pic2 = BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0)
				DrawMod.DrawScaled(g2, pic2, 4, 21, 92, 41, False)
			Else
				' At the smallest size, SmallGfx wins over the NATO symbol, which wins over the
				' event picture. This order is the same in every pass.
				If game.Data.ActionCardObj(nr).SmallGfx > -1 Then
					pic2 = BitmapStore.GetBitmap(game.Data.SmallPicNr(game.Data.ActionCardObj(nr).SmallGfx), 0)
					DrawMod.DrawScaled(g2, pic2, 1, 6, 29, 14, False)
				ElseIf game.Data.ActionCardObj(nr).Nato > -1 Then
					pic2 = BitmapStore.GetBitmap(game.NATO(game.Data.ActionCardObj(nr).Nato), 0)
					DrawMod.DrawScaled(g2, pic2, 1, 6, 29, 14, False)
				Else
					pic2 = BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0)
					DrawMod.DrawScaled(g2, pic2, 1, 6, 29, 14, False)
				End If
			End If
		End If
		' Alternate picture for regimes that use them, when a card has one. This pass sets
		' drawn.
		If game.Data.Round > 0 AndAlso (drawn = False And game.Data.ActionCardObj(nr).AlternateEventPicNr > -1 And game.Data.RegimeObj(regnr).UseAlternateActionCardPics = True) Then
			drawn = True
			If size = 1 Then
				pic2 = BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).AlternateEventPicNr), 0)
				DrawMod.DrawScaled(g2, pic2, 8, 37, 165, 76, False)
			ElseIf size = 2 Then
				pic2 = BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).AlternateEventPicNr), 0)
				DrawMod.DrawScaled(g2, pic2, 4, 21, 92, 41, False)
			Else
				If game.Data.ActionCardObj(nr).SmallGfx > -1 Then
					pic2 = BitmapStore.GetBitmap(game.Data.SmallPicNr(game.Data.ActionCardObj(nr).SmallGfx), 0)
					DrawMod.DrawScaled(g2, pic2, 1, 6, 29, 14, False)
				ElseIf game.Data.ActionCardObj(nr).Nato > -1 Then
					pic2 = BitmapStore.GetBitmap(game.NATO(game.Data.ActionCardObj(nr).Nato), 0)
					DrawMod.DrawScaled(g2, pic2, 1, 6, 29, 14, False)
				Else
					pic2 = BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).AlternateEventPicNr), 0)
					DrawMod.DrawScaled(g2, pic2, 1, 6, 29, 14, False)
				End If
			End If
		End If
		' This fallback covers round 0 and regimes that want alternates but whose card has none. A
		' card with no event picture and no usable alternate gets no picture at all.
		If drawn = False And game.Data.ActionCardObj(nr).EventPicNr > -1 Then
			drawn = True
			If size = 1 Then
				pic2 = BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0)
				DrawMod.DrawScaled(g2, pic2, 8, 37, 165, 76, False)
			ElseIf size = 2 Then
				pic2 = BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0)
				DrawMod.DrawScaled(g2, pic2, 4, 21, 92, 41, False)
			Else
				If game.Data.ActionCardObj(nr).SmallGfx > -1 Then
					pic2 = BitmapStore.GetBitmap(game.Data.SmallPicNr(game.Data.ActionCardObj(nr).SmallGfx), 0)
					DrawMod.DrawScaled(g2, pic2, 1, 6, 29, 14, False)
				ElseIf game.Data.ActionCardObj(nr).Nato > -1 Then
					pic2 = BitmapStore.GetBitmap(game.NATO(game.Data.ActionCardObj(nr).Nato), 0)
					DrawMod.DrawScaled(g2, pic2, 1, 6, 29, 14, False)
				Else
					pic2 = BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0)
					DrawMod.DrawScaled(g2, pic2, 1, 6, 29, 14, False)
				End If
			End If
		End If

		' Tags are expanded on a local copy, so the card's stored Text is never changed.
		text = game.Data.ActionCardObj(nr).Text

		' Each pass replaces at most the first occurrence of each tag type and loops while
		' anything changed. A tag whose closing marker is missing, or appears first, stops
		' matching and is left in the text.
		state = 1
		Do While state = 1
			state = 0
			posa = InStr(text, "[gamevar]")
			If posa > 0 Then
				posb = InStr(text, "[/gamevar]")
				If posb > posa And posb > 0 Then
					' InStr is 1-based. For "Score [gamevar]3[/gamevar] pts", posa = 7, the code
					' starts at 16, and posb = 17, so code = "3". The result is "Score " & value &
					' " pts".
					code = Mid(text, posa + Len("[gamevar]"), posb - (posa + Len("[gamevar]")))
					cellx = CInt(Val(code))
					' Str puts a leading space before non-negative numbers, and Trim removes it.
					' Val turns non-numeric codes into 0, so bad input reads slot 0.
					value = Trim(Str(game.Data.GameSlot(cellx)))
					txt = Left(text, posa - 1) & value & Mid(text, posb + Len("[/gamevar]"))
					text = txt
					state = 1
				End If
			End If
			posa = InStr(text, "[tempvar]")
			If posa > 0 Then
				posb = InStr(text, "[/tempvar]")
				If posb > posa And posb > 0 Then
					code = Mid(text, posa + Len("[tempvar]"), posb - (posa + Len("[tempvar]")))
					cellx = CInt(Val(code))
					value = Trim(Str(game.Data.TempVar(cellx)))
					txt = Left(text, posa - 1) & value & Mid(text, posb + Len("[/tempvar]"))
					text = txt
					state = 1
				End If
			End If
			posa = InStr(text, "[regimevar]")
			If posa > 0 Then
				posb = InStr(text, "[/regimevar]")
				If posb > posa And posb > 0 Then
					code = Mid(text, posa + Len("[regimevar]"), posb - (posa + Len("[regimevar]")))
					' The regimevar code must be "regime,slot", such as "2,5". Without a comma
					' nothing is replaced, and the tag stays visible.
					celly = InStr(code, ",")
					If celly > 0 Then
						value = Left(code, celly - 1)
						cellx = CInt(Val(value))
						value = Mid(code, celly + 1)
						celly = CInt(Val(value))
						value = Trim(Str(game.Data.RegimeObj(cellx).RegimeSlot(celly)))
						txt = Left(text, posa - 1) & value & Mid(text, posb + Len("[/regimevar]"))
						text = txt
						state = 1
					End If
				End If
			End If
		Loop

		' Name tags run only after every numeric tag is gone. So
		' "[regimename][gamevar]4[/gamevar][/regimename]" first becomes an index, then a name.
		state = 1
		Do While state = 1
			state = 0
			posa = InStr(text, "[regimename]")
			If posa > 0 Then
				posb = InStr(text, "[/regimename]")
				If posb > posa And posb > 0 Then
					code = Mid(text, posa + Len("[regimename]"), posb - (posa + Len("[regimename]")))
					cellx = CInt(Val(code))
					value = game.Data.RegimeObj(cellx).Name
					txt = Left(text, posa - 1) & value & Mid(text, posb + Len("[/regimename]"))
					text = txt
					state = 1
				End If
			End If
			posa = InStr(text, "[unitname]")
			If posa > 0 Then
				posb = InStr(text, "[/unitname]")
				If posb > posa And posb > 0 Then
					code = Mid(text, posa + Len("[unitname]"), posb - (posa + Len("[unitname]")))
					cellx = CInt(Val(code))
					value = game.Data.UnitObj(cellx).Name
					txt = Left(text, posa - 1) & value & Mid(text, posb + Len("[/unitname]"))
					text = txt
					state = 1
				End If
			End If
			posa = InStr(text, "[hexname]")
			If posa > 0 Then
				posb = InStr(text, "[/hexname]")
				If posb > posa And posb > 0 Then
					code = Mid(text, posa + Len("[hexname]"), posb - (posa + Len("[hexname]")))
					celly = InStr(code, ",")
					If celly > 0 Then
						value = Left(code, celly - 1)
						cellx = CInt(Val(value))
						value = Mid(code, celly + 1)
						celly = CInt(Val(value))
						' hexname takes an "x,y" pair, parsed the same way as regimevar, and asks
						' HandyFunctionsObj for the hex's name.
						value = game.HandyFunctionsObj.GetHexName(cellx, celly, 0, False)
						txt = Left(text, posa - 1) & value & Mid(text, posb + Len("[/hexname]"))
						text = txt
						state = 1
					End If
				End If
			End If
		Loop

		If size = 1 Then

			tempsize = New SizeF
			' The title is always uppercased. The width loop measures before it drops a character,
			' so tempsize ends up holding the width of the string one character longer than
			' temptext.
			temptext = UCase(game.Data.ActionCardObj(nr).Title)
			tempsize = g2.MeasureString(temptext, game.BradatroFont16)
			resize = 0
			Do While tempsize.Width > 160
				tempsize = g2.MeasureString(temptext, game.BradatroFont16)
				temptext = Left(temptext, Len(temptext) - 1)
				resize = 1
			Loop
			If resize = 1 Then
				temptext = temptext + "..."
			End If
			' The title is centred on x = 92. For a measured width of 100, x = 4 + 88 - 50 = 42.
			resize = CInt(4 + (88 - (tempsize.Width / 2)))
			DrawMod.DrawTextColouredBradatro(g2, temptext, game.BradatroFont16, resize, 13, RGBCol, False)

			' A cost of -1 shows "N/A" and 0 shows "FREE". A zero cost with a HisVarCostType of 0
			' or more shows HisVarCostQty instead.
			temptext = Trim(Str(game.Data.ActionCardObj(nr).PPCost))
			If game.Data.ActionCardObj(nr).PPCost = -1 Then
				temptext = "N/A"
			End If
			If game.Data.ActionCardObj(nr).PPCost = 0 Then
				temptext = "FREE"
                If game.Data.ActionCardObj(nr).HisVarCostType > -1 Then
                    temptext = game.Data.ActionCardObj(nr).HisVarCostQty.ToString()
                End If
			End If
			' Products below 6 use the plain text routine and the others use the Bradatro one.
			' Either way the cost is centred on x = 91.
			If game.Data.Product < 6 Then
				tempsize = g2.MeasureString(temptext, game.BradatroFont7)
				resize = CInt(72 + (19 - (tempsize.Width / 2)))
				DrawMod.DrawTextColoured(g2, temptext, game.BradatroFont7, resize, 109, Color.White)
			Else
				tempsize = g2.MeasureString(temptext, game.BradatroFont7)
				resize = CInt(72 + (19 - (tempsize.Width / 2)))
				DrawMod.DrawTextColouredBradatro(g2, temptext, game.BradatroFont7, resize, 109, Color.White, False)
			End If

			temptext = text
			' The body is wrapped by TextAreaClass into its own bitmap. It is drawn at (-5, 130),
			' the same offset passed to the constructor along with bm2.
			ttext = New TextAreaClass(game, 200, 8, game.BradatroFont8c, "", False, temptext, Color.Black, 0, 13, bm2, -5, 130, True, True, 0, True)
			pic2 = ttext.Paint()
			DrawMod.DrawSimple(g2, pic2, -5, 130)

		ElseIf size = 2 Then

			' Only the medium card uppercases its body text.
			text = UCase(text)

			xsize = New SizeF
			temptext = UCase(game.Data.ActionCardObj(nr).Title)
			resize = 0
			xsize = g2.MeasureString(temptext, game.BradatroFont16)
			' The fit test uses BradatroFont16 with a 122-pixel limit, but the title is drawn in
			' BradatroFont5, which is why it is measured again after "..." is added.
			Do While xsize.Width > 122
				xsize = g2.MeasureString(temptext, game.BradatroFont16)
				temptext = Left(temptext, Len(temptext) - 1)
				resize = 1
			Loop
			If resize = 1 Then
				temptext = temptext + "..."
			End If
			' The title is centred on x = 49 (3 + 46). The width comes from the font it is
			' actually drawn in, so the "..." is included.
			xsize = g2.MeasureString(temptext, game.BradatroFont5)
			resize = CInt(3 + (46 - (xsize.Width / 2)))
			DrawMod.DrawTextColouredBradatro(g2, temptext, game.BradatroFont5, resize, 6, RGBCol, False)
			temptext = Trim(Str(game.Data.ActionCardObj(nr).PPCost))
			If game.Data.ActionCardObj(nr).PPCost = -1 Then
				temptext = "N/A"
			End If
			If game.Data.ActionCardObj(nr).PPCost = 0 Then
				temptext = "FREE"
                If game.Data.ActionCardObj(nr).HisVarCostType > -1 Then
                    temptext = game.Data.ActionCardObj(nr).HisVarCostQty.ToString()
                End If
			End If
            ' The font is picked by product here and again for drawing, and the two checks must
            ' stay in step or the centring will be off.
            If game.Data.Product < 6 Then
                xsize = g2.MeasureString(temptext, game.BradatroFont10)
            Else
                xsize = g2.MeasureString(temptext, game.BradatroFont11b)
            End If
            ' The cost is centred on x = 50. For a width of 16, x = 39 + 11 - 8 = 42.
            resize = CInt(39 + (11 - (xsize.Width / 2)))
            If game.Data.Product < 6 Then
                DrawMod.DrawTextColoured(g2, temptext, game.BradatroFont10, resize, 59, Color.White)
            Else
                DrawMod.DrawTextColouredBradatro(g2, temptext, game.BradatroFont11b, resize, 59, Color.White, False)
            End If

			temptext = text
			' The medium body uses a narrower area and a smaller line spacing than size 1, at
			' offset (-13, 68).
			xtext = New TextAreaClass(game, 136, 6, game.BradatroFont11, "", False, temptext, Color.Black, 0, 10, bm2, -13, 68, True, True, 0, True)
			pic2 = xtext.Paint()
			DrawMod.DrawSimple(g2, pic2, -13, 68)

			' The dimming gradient comes after all content so it darkens the picture, title and
			' text. Size 1 never receives it.
			If Shaded = True Then
				DrawMod.DrawBlockGradient2(g2, 0, 0, 100, 145, Color.FromArgb(100, 0, 0, 0), Color.FromArgb(200, 0, 0, 0))
			End If

        ElseIf size = 3 Then
            ' The smallest card gets translucent dark bars plus a coloured bar in RGBCol instead
            ' of a title, cost and body.
            DrawMod.DrawBlock(g2, 3, 25, 25, 1, 0, 0, 0, 195)
            DrawMod.DrawBlock(g2, 3, 29, 18, 1, 0, 0, 0, 185)
            DrawMod.DrawBlock(g2, 3, 3, 16, 1, RGBCol.R, RGBCol.G, RGBCol.B, 200)
            ' The percentage, such as "75%", shows only for positive values. 0 or below leaves the
            ' card blank there.
            If Percent > 0 Then
                DrawMod.DrawTextColoured(g2, Trim(Str(Percent)) & "%", game.BradatroFont9, 3, 31, Color.Black)
            End If
            If Shaded = True Then
                DrawMod.DrawBlockGradient2(g2, 0, 0, 33, 46, Color.FromArgb(100, 0, 0, 0), Color.FromArgb(200, 0, 0, 0))
            End If
        End If

        ' Only the Graphics is released here, and bm2 stays usable. Disposing bm2 becomes the
        ' caller's job.
        If Not IsNothing(g2) Then
            g2.Dispose()
            g2 = Nothing
        End If

        Return bm2

    End Function

End Class
