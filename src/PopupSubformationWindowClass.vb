''' <summary>
''' Popup 6: the figures of one subformation, SFList(EditObj.SFSelected) of EditObj.UnitSelected:
''' its type, people, quantity, experience, readiness, morale, AP, entrenchment, EP and the type's
''' figures. For a unit the side on turn does not fully see (recon below 3) the numbers show "?".
''' </summary>
Public Class PopupSubformationWindowClass
    Inherits PopupWindowClass

    ''' <summary>
    ''' The label and value columns are placed by fixed x positions inside this 520-wide frame.
    ''' </summary>
    Const W As Integer = 520
    Const H As Integer = 380

    Public Sub New(ByRef tGame As GameClass, ByRef tLowerWindow As WindowClass, ByRef tLowerRect As Rectangle)
        MyBase.New(tGame, W, H, tLowerWindow, tLowerRect)
        dostuff()
    End Sub

    ''' <summary>The SFObj index shown, -1 when the selection holds none.</summary>
    Public Function SelectedSF() As Integer
        Dim unr As Integer = SelectedUnit()
        If unr = -1 Then Return -1
        Dim slot As Integer = game.EditObj.SFSelected
        ' SFCount is taken as the last valid slot index, so only slots 0 to SFCount are accepted.
        If slot < 0 Or slot > game.Data.UnitObj(unr).SFCount Then Return -1
        Return game.Data.UnitObj(unr).SFList(slot)
    End Function

    Public Overrides Sub dostuff()
        ClearPopup()
        Dim sf As Integer = SelectedSF()
        Using g As Graphics = Graphics.FromImage(OwnBitmap)
            DrawFrame(g, "")
            If sf = -1 Then
                DrawMod.DrawTextColouredBradatroCenter(g, "SUBFORMATION", game.BradatroFont3, W \ 2, 12, Color.White)
                DrawMod.DrawTextColouredBradatro(g, "No subformation selected.", game.BradatroFont5, 20, 60, Color.LightGray)
            Else
                ' The unit is read from EditObj.UnitSelected here, but SelectedSF has already
                ' found it through SelectedUnit.
                Dim unr As Integer = game.EditObj.UnitSelected
                Dim s As SFClass = game.Data.SFObj(sf)
                Dim t As SFTypeClass = game.Data.SFTypeObj(s.Type)
                Dim full As Boolean = True
                ' The figures are shown in full without fog of war, in round 0, or for the side's
                ' own or allied units. Otherwise the x part of recon minus hide must reach 3; for
                ' example, 2 hides the numbers.
                If game.Data.FOWOn And game.Data.Round > 0 And Not game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(unr).Regime, game.Data.Turn, False) Then
                    full = game.HandyFunctionsObj.GetReconMinusHide(unr, game.Data.Turn, False).x >= 3
                End If
                DrawMod.DrawTextColouredBradatroCenter(g, UCase(t.Name), game.BradatroFont3, W \ 2, 12, Color.White)
                Dim people As String = ""
                ' A People index outside 0 to PeopleCounter leaves the name empty, so the second
                ' line shows only the unit's name.
                If s.People > -1 And s.People <= game.Data.PeopleCounter Then people = game.Data.PeopleObj(s.People).Name
                If people <> "" Then
                    DrawMod.DrawTextColouredBradatroCenter(g, game.Data.UnitObj(unr).Name & " - " & people, game.BradatroFont5, W \ 2, 38, Color.LightGray)
                Else
                    DrawMod.DrawTextColouredBradatroCenter(g, game.Data.UnitObj(unr).Name, game.BradatroFont5, W \ 2, 38, Color.LightGray)
                End If
                ' The picture and its border are drawn only when the type has a sprite.
                If t.PicSpriteID > -1 Then
                    DrawMod.DrawScaled(g, BitmapStore.GetBitmap(t.PicSpriteID, 0), 20, 70, 140, 100, True)
                    DrawMod.DrawRectangle(g, 20, 70, 140, 100, 120, 120, 100, 255, 1)
                End If
                Dim moveName As String = ""
                ' Only move types 0 to 99 get a name from TempString, and any other value leaves
                ' the row blank.
                If t.MoveType >= 0 And t.MoveType <= 99 Then moveName = game.Data.TempString(t.MoveType)
                Dim modText As String
                ' The offence and defence modifiers are shown or hidden together as one value.
                If full Then
                    modText = s.OffMod.ToString & "% / " & s.DefMod.ToString & "%"
                Else
                    modText = "?"
                End If
                ' Only these state figures go through Fig with the full flag. The type figures in
                ' rows2 are always shown in plain numbers.
                Dim rows(,) As String = {
                    {"Quantity", Fig(s.Qty, full)}, {"Experience", Fig(s.Xp, full)}, {"Readiness", Fig(s.Rdn, full)},
                    {"Morale", Fig(s.Mor, full)}, {"Action points", Fig(s.Ap, full)}, {"Entrenchment", Fig(s.CurrentEntrench, full)},
                    {"Vigor", Fig(s.Vigor, full)}, {"Engineer pts", Fig(s.EP, full)}, {"Off./Def. mod", modText}}
                Dim rows2(,) As String = {
                    {"Move type", moveName}, {"Power pts", t.PowerPts.ToString}, {"Weight", t.Weight.ToString},
                    {"Carry cap.", t.CarryCap.ToString}, {"Stack pts", t.StackPts.ToString}, {"Recon pts", t.ReconPts.ToString},
                    {"ZOC pts", t.ZOCPts.ToString}, {"Supply use", t.SupplyUse.ToString}, {"Fuel / move", t.FuelForMove.ToString}}
                ' Rows are 24 pixels apart starting at y 70, so the ninth row is at 70 + 8 × 24 =
                ' 262, with labels at x 180 and values at x 280.
                For r As Integer = 0 To rows.GetUpperBound(0)
                    DrawMod.DrawTextColouredBradatro(g, rows(r, 0), game.BradatroFont5, 180, 70 + r * 24, Color.LightGray)
                    DrawMod.DrawTextColouredBradatro(g, rows(r, 1), game.BradatroFont8b, 280, 70 + r * 24, Color.White)
                Next
                ' The type figures use a second column pair, with labels at 355 and values at 430,
                ' on the same row heights.
                For r As Integer = 0 To rows2.GetUpperBound(0)
                    DrawMod.DrawTextColouredBradatro(g, rows2(r, 0), game.BradatroFont5, 355, 70 + r * 24, Color.LightGray)
                    DrawMod.DrawTextColouredBradatro(g, rows2(r, 1), game.BradatroFont8b, 430, 70 + r * 24, Color.White)
                Next
            End If
        End Using
        ' The snapshot is taken after all drawing and before the OK button is added.
        BackBitmap = CType(OwnBitmap.Clone(), Bitmap)
        closeId = AddTextButton("OK", 120, "Close", W \ 2 - 60)
    End Sub
End Class
