''' <summary>
''' Popup 4: the officer of EditObj.UnitSelected (the unit's historical, or its HQ's when the unit
''' has none): commander name and portrait, the command he holds, his biography, and the staff
''' figures of the unit (staff points, staff needed, coverage, officer staff size and combat
''' modifier, staff XP combat modifier). The staff figures of a foreign unit under fog of war are
''' shown as "?". OK closes it.
''' </summary>
Public Class PopupOfficerWindowClass
    Inherits PopupWindowClass

    Const W As Integer = 540
    Const H As Integer = 400

    Public Sub New(ByRef tGame As GameClass, ByRef tLowerWindow As WindowClass, ByRef tLowerRect As Rectangle)
        MyBase.New(tGame, W, H, tLowerWindow, tLowerRect)
        dostuff()
    End Sub

    ''' <summary>The unit whose officer is shown: the selected unit, or its HQ when it has no historical.</summary>
    Public Function OfficerUnit() As Integer
        Dim unr As Integer = SelectedUnit()
        If unr = -1 Then Return -1
        If game.Data.UnitObj(unr).Historical = -1 And game.Data.UnitObj(unr).HQ > -1 Then unr = game.Data.UnitObj(unr).HQ
        Return unr
    End Function

    Public Overrides Sub dostuff()
        ClearPopup()
        Dim unr As Integer = OfficerUnit()
        Using g As Graphics = Graphics.FromImage(OwnBitmap)
            DrawFrame(g, "")
            Dim hist As Integer = -1
            If unr > -1 Then hist = game.Data.UnitObj(unr).Historical
            If hist < 0 Or hist > game.Data.HistoricalUnitCounter Then
                DrawMod.DrawTextColouredBradatroCenter(g, "OFFICER", game.BradatroFont3, W \ 2, 12, Color.White)
                DrawMod.DrawTextColouredBradatro(g, "No officer available.", game.BradatroFont5, 20, 60, Color.LightGray)
            Else
                Dim hu As HistoricalUnitClass = game.Data.HistoricalUnitObj(hist)
                Dim cname As String = hu.CommanderName
                If IsNothing(cname) OrElse cname = "" Then cname = "Unknown commander"
                DrawMod.DrawTextColouredBradatroCenter(g, UCase(cname), game.BradatroFont3, W \ 2, 12, Color.White)
                DrawMod.DrawTextColouredBradatroCenter(g, "Commander of " & game.Data.UnitObj(unr).Name, game.BradatroFont5, W \ 2, 38, Color.LightGray)
                DrawMod.DrawBlock(g, 20, 66, 117, 128, 0, 0, 0, 255)
                DrawMod.DrawOfficer(g, hist, 20, 66, 117, 128)
                DrawMod.DrawRectangle(g, 20, 66, 117, 128, 120, 120, 100, 255, 1)

                Dim known As Boolean = True
                If game.Data.FOWOn And game.Data.Round > 0 And game.Data.UnitObj(unr).Regime <> game.Data.Turn Then known = False
                Dim staff As Integer = game.HandyFunctionsObj.GetStaffPoints(unr)
                Dim need As Integer = game.HandyFunctionsObj.GetStaffNeeded(unr)
                Dim offStfRatio As String
                If staff > 0 Then
                    offStfRatio = Format(hu.StaffSize / staff, "0.00")
                Else
                    offStfRatio = "-"
                End If
                ' Staff needed 0 counts as 1 in the ratio, as the right side bar takes it.
                Dim stfTrpRatio As String = Format(staff / Math.Max(1, need), "0.00")
                Dim rows(,) As String = {
                    {"Staff points", Fig(staff.ToString, known)},
                    {"Staff needed", Fig(need.ToString, known)},
                    {"Staff coverage", Fig(game.HandyFunctionsObj.GetStaffPercent(unr, False, 0, 0).ToString & "%", known)},
                    {"Officer staff size", Fig(hu.StaffSize.ToString, known)},
                    {"Officer combat mod", Fig(hu.CombatMod.ToString, known)},
                    {"Staff XP combat mod", Fig(Format(game.HandyFunctionsObj.GetStaffCombatMod(unr), "0.00"), known)},
                    {"Off:Stf ratio", Fig(offStfRatio, known)},
                    {"Stf:Trp ratio", Fig(stfTrpRatio, known)}}
                For r As Integer = 0 To rows.GetUpperBound(0)
                    DrawMod.DrawTextColouredBradatro(g, rows(r, 0), game.BradatroFont5, 160, 66 + r * 22, Color.LightGray)
                    DrawMod.DrawTextColouredBradatro(g, rows(r, 1), game.BradatroFont8b, 330, 66 + r * 22, Color.White)
                Next
                If Not IsNothing(hu.Descript) AndAlso hu.Descript <> "" Then
                    DrawMod.DrawTextColouredConsoleMultiline(g, hu.Descript, game.BradatroFont5, 20, 250, Color.LightGray, W - 40, H - 305)
                End If
            End If
        End Using
        BackBitmap = CType(OwnBitmap.Clone(), Bitmap)
        closeId = AddTextButton("OK", 120, "Close", W \ 2 - 60)
    End Sub
End Class
