''' <summary>
''' Popup 8: the battle of game.TempCombat in detail, as plain tables: every unit in the battle
''' (side, status, AP spent) and, per side and SF type, the troops at the start and how many were
''' killed, retreated and are left. OK goes back to the battle window (popup 7), whose own OK
''' applies the result.
''' </summary>
Public Class PopupBattleDetailWindowClass
    Inherits PopupWindowClass

    Const W As Integer = 600
    Const H As Integer = 520

    Dim okId As Integer

    Public Sub New(ByRef tGame As GameClass, ByRef tLowerWindow As WindowClass, ByRef tLowerRect As Rectangle)
        MyBase.New(tGame, W, H, tLowerWindow, tLowerRect)
        dostuff()
    End Sub

    ''' <summary>
    ''' Per side (0 defender, 1 attacker) and SF type: Data1 = side, Id = SF type, Weight = start
    ''' count, Data2 = killed, Data3 = retreated, Data4 = left standing.
    ''' </summary>
    Public Function GetTroopTable() As SimpleList
        ' Builds one row per side and SF type from game.TempCombat's IList and returns an empty
        ' list when there is no battle; FindNr finds the row for this SF type and side, and on -1
        ' a row with zero counts is added and nr takes sl.Counter, the index the code uses as the
        ' new row.
        Dim sl As New SimpleList
        Dim c As CombatClass = game.TempCombat
        If IsNothing(c) Then Return sl
        ' The loop is inclusive of ICounter, so an ICounter of -1 runs no passes and leaves the
        ' list empty.
        For i As Integer = 0 To c.ICounter
            Dim side As Integer = c.IList(i).IAttacker
            Dim t As Integer = c.IList(i).ISFType
            Dim nr As Integer = sl.FindNr(t, side)
            If nr = -1 Then
                sl.Add(t, 0, side, 0, 0, 0, 0, False)
                nr = sl.Counter
            End If
            sl.Weight(nr) += 1
            ' Each entry adds one to exactly one of Data2, Data3 and Data4, so Weight always
            ' equals their sum; killed or capitulated wins over retreat. For example, three
            ' entries (killed, retreating, neither) give Weight 3 and 1, 1, 1.
            If c.IList(i).IKilled > 0 Or c.IList(i).ICapitulate Then
                sl.Data2(nr) += 1
            ElseIf c.IList(i).IRetreated <> 0 Or c.IList(i).IRetreat > 0 Then
                sl.Data3(nr) += 1
            Else
                sl.Data4(nr) += 1
            End If
        Next
        Return sl
    End Function

    ' The status word of UList entry i.
    Private Function UnitStatus(ByVal c As CombatClass, ByVal i As Integer) As String
        ' Checks run in this order, so a dead unit that also broke or retreated still shows
        ' "destroyed", and a broken unit shows "broken" even while retreating.
        If c.UList(i).UDead > 0 Then Return "destroyed"
        If c.UList(i).UBreaks Then Return "broken"
        If c.UList(i).URetreated > 0 Then Return "retreated"
        If c.UList(i).URetreat > 0 Then Return "retreating"
        Return "in combat"
    End Function

    Public Overrides Sub dostuff()
        ClearPopup()
        Dim c As CombatClass = game.TempCombat
        Using g As Graphics = Graphics.FromImage(OwnBitmap)
            DrawFrame(g, "BATTLE DETAIL")
            If IsNothing(c) Then
                DrawMod.DrawTextColouredBradatro(g, "No battle.", game.BradatroFont5, 20, 50, Color.LightGray)
            Else
                Dim outcome As String = "Battle goes on"
                ' Any BattleEnded value other than 1, 2 or 3 leaves the text "Battle goes on".
                If c.BattleEnded = 1 Then outcome = "Attacker won"
                If c.BattleEnded = 2 Then outcome = "Defender held"
                If c.BattleEnded = 3 Then outcome = "Standoff"
                DrawMod.DrawTextColouredBradatroCenter(g, "Hex " & c.TargetX.ToString & "," & c.TargetY.ToString & " - round " & c.CombatRound.ToString & " - " & outcome, game.BradatroFont5, W \ 2, 38, Color.LightGray)
                Dim y As Integer = 62
                DrawMod.DrawTextColouredBradatro(g, "UNIT", game.BradatroFont8b, 20, y, Color.White)
                DrawMod.DrawTextColouredBradatro(g, "SIDE", game.BradatroFont8b, 300, y, Color.White)
                DrawMod.DrawTextColouredBradatro(g, "STATUS", game.BradatroFont8b, 390, y, Color.White)
                DrawMod.DrawTextColouredBradatro(g, "AP USED", game.BradatroFont8b, 510, y, Color.White)
                y += 20
                Dim shown As Integer = 0
                For i As Integer = 0 To c.UCounter
                    ' At most eight unit rows are drawn, and the rest are summed up in one line.
                    ' With UCounter 11, the ninth pass has i = 8, so 11 - 8 + 1 gives "... and 4
                    ' more units" for indices 8 to 11.
                    If shown >= 8 Then
                        DrawMod.DrawTextColouredBradatro(g, "... and " & (c.UCounter - i + 1).ToString & " more units", game.BradatroFont5, 20, y, Color.LightGray)
                        y += 18
                        Exit For
                    End If
                    Dim unr As Integer = c.UList(i).UNr
                    Dim name As String = "?"
                    ' A unit number outside 0..UnitCounter keeps the name "?" instead of indexing
                    ' UnitObj.
                    If unr > -1 And unr <= game.Data.UnitCounter Then name = game.Data.UnitObj(unr).Name
                    DrawMod.DrawTextColouredBradatro(g, Left(name, 36), game.BradatroFont5, 20, y, Color.LightGray)
                    If c.UList(i).Uattacker = 1 Then
                        DrawMod.DrawTextColouredBradatro(g, "Attacker", game.BradatroFont5, 300, y, Color.LightGray)
                    Else
                        DrawMod.DrawTextColouredBradatro(g, "Defender", game.BradatroFont5, 300, y, Color.LightGray)
                    End If
                    DrawMod.DrawTextColouredBradatro(g, UnitStatus(c, i), game.BradatroFont5, 390, y, Color.LightGray)
                    DrawMod.DrawTextColouredBradatro(g, c.UList(i).UApSpend.ToString, game.BradatroFont5, 510, y, Color.LightGray)
                    y += 18
                    shown += 1
                Next
                y += 12
                DrawMod.DrawTextColouredBradatro(g, "TROOPS", game.BradatroFont8b, 20, y, Color.White)
                DrawMod.DrawTextColouredBradatro(g, "START", game.BradatroFont8b, 300, y, Color.White)
                DrawMod.DrawTextColouredBradatro(g, "KILLED", game.BradatroFont8b, 370, y, Color.White)
                DrawMod.DrawTextColouredBradatro(g, "RETREAT", game.BradatroFont8b, 445, y, Color.White)
                DrawMod.DrawTextColouredBradatro(g, "LEFT", game.BradatroFont8b, 530, y, Color.White)
                y += 20
                Dim sl As SimpleList = GetTroopTable()
                ' Attackers (side 1) are listed before defenders, each side's SF types in list
                ' order.
                For side As Integer = 1 To 0 Step -1
                    For j As Integer = 0 To sl.Counter
                        If sl.Data1(j) = side Then
                            ' Rows stop once y passes H - 75 (445). Exit For leaves only the inner
                            ' loop, so the defender pass still runs, but it stops at its first row
                            ' because y is already past the limit.
                            If y > H - 75 Then Exit For
                            Dim col As Color
                            Dim prefix As String
                            If side = 1 Then
                                col = Color.FromArgb(255, 230, 190, 170)
                                prefix = "A: "
                            Else
                                col = Color.FromArgb(255, 170, 200, 230)
                                prefix = "D: "
                            End If
                            ' sl.Id holds the SF type that GetTroopTable stored, so it indexes
                            ' SFTypeObj directly; the name is cut to 30 characters to keep it left
                            ' of the START column at x 300.
                            DrawMod.DrawTextColouredBradatro(g, prefix & Left(game.Data.SFTypeObj(sl.Id(j)).Name, 30), game.BradatroFont5, 20, y, col)
                            DrawMod.DrawTextColouredBradatro(g, sl.Weight(j).ToString, game.BradatroFont5, 300, y, col)
                            DrawMod.DrawTextColouredBradatro(g, sl.Data2(j).ToString, game.BradatroFont5, 370, y, col)
                            DrawMod.DrawTextColouredBradatro(g, sl.Data3(j).ToString, game.BradatroFont5, 445, y, col)
                            DrawMod.DrawTextColouredBradatro(g, sl.Data4(j).ToString, game.BradatroFont5, 530, y, col)
                            y += 18
                        End If
                    Next
                Next
            End If
        End Using
        ' The background copy is taken after all text is drawn and before the OK button is added.
        BackBitmap = CType(OwnBitmap.Clone(), Bitmap)
        ' W \ 2 - 60 centres the 120-wide button: 600 \ 2 - 60 = 240, so it spans 240 to 360.
        okId = AddTextButton("OK", 120, "Back to the battle", W \ 2 - 60)
    End Sub

    Protected Overrides Function PartClicked(ByVal id As Integer, ByVal x As Integer, ByVal y As Integer, ByVal b As Integer, ByVal ret As WindowReturnClass) As WindowReturnClass
        If id = okId Then
            ' The DETAIL button replaced the battle window (5,14); reopen it the same way, so that
            ' its OK still applies the result.
            game.EditObj.PopupValue = 7
            ret.AddCommand(5, 14)
            ' The command and the PopupValue of 7 are set only when OK is the part clicked; any
            ' other id returns ret unchanged.
            ret.SetFlag(True)
        End If
        Return ret
    End Function
End Class
