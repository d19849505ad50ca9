''' <summary>
''' Builds, redraws and drives the result window for the combat held in game.TempCombat. The
''' constructor records the window height and the display mode, then calls dostuff. Each dostuff
''' call removes the previous buttons and text parts, repaints the bitmap with either per-unit
''' graphical rows or a fixed-width text table, and adds the buttons that fit the battle state.
''' Clicks and ESC/SPACE keys route to those buttons: NEXT ROUND runs one TempCombat.DoRound and
''' redraws, while AUTOPLAY sets playBattle so handleTimer keeps stepping rounds. OK calls
''' EndTheBattle, which ends the combat and may go on to play a pending action card. Starting
''' averages are captured in round 0 and stored in game.EditObj so that later redraws can read them
''' back.
''' </summary>
Public Class CombatResultWindowClass2
    Inherits WindowClass

    ''' <summary>
    ''' These fields hold ids returned by AddSubPart for the buttons and the summary text area. A
    ''' value of 0 means the part does not exist, which is why dostuff removes a part only when its
    ''' id is positive and then resets the id to 0.
    ''' </summary>
    Dim okid, tbacknr, typeid, oktextid, detailid, noteid, note2id, cloudid, Pic1Id, TAid As Integer
    ''' <summary>
    ''' 0 selects the graphical per-unit rows and any other value selects the textual table. The
    ''' field is seeded from EditObj.CombatTextual and flipped by the typeid button.
    ''' </summary>
    Dim showdetail As Integer
    ''' <summary>
    ''' Time of the last automatic or manual round step. handleTimer compares it with Now so that
    ''' autoplay advances at most one round every 250 ms.
    ''' </summary>
    Dim lasttime As Date
    Dim FromMessage As Integer
    ''' <summary>
    ''' HandleKeyup sets this to False before it simulates a click. While it is False, ESC/SPACE on
    ''' an ended battle also clears the order state and queues command (3, 11).
    ''' </summary>
    Dim ForwardKey As Boolean
    Dim LastDrawAfterEnd As Boolean
    ''' <summary>
    ''' Window height from the constructor. The frame is drawn with it, the bottom button row sits
    ''' at Hn - 40 and the separator line sits at Hn - 50.
    ''' </summary>
    Dim Hn As Integer
    ''' <summary>
    ''' Id of the DynamicArea that shows the textual table. dostuff removes it at the start of every
    ''' call, so the check before AddSubPart finds 0 on each redraw.
    ''' </summary>
    Dim resolveId As Integer
    ''' <summary>
    ''' Index 0 is the defender and index 1 the attacker. In round 0 these hold the averaged
    ''' readiness, entrenchment, morale and experience of the surviving lines, and they are copied
    ''' into game.EditObj. In later rounds they are reloaded from game.EditObj, so the INITIAL
    ''' column stays fixed while the CURRENT column changes.
    ''' </summary>
    Dim StartRdn(1), StartEntr(1), StartMor(1), StartXp(1) As Integer
    ''' <summary>
    ''' Ids of the NEXT ROUND and AUTOPLAY buttons. Both buttons exist only while the battle is
    ''' running and neither autoplay nor AutoCombat is active.
    ''' </summary>
    Dim playId, roundId As Integer
    ''' <summary>
    ''' Set by the AUTOPLAY button. Once True, dostuff stops adding the round buttons and
    ''' handleTimer advances the combat by itself until BattleEnded becomes positive.
    ''' </summary>
    Dim playBattle As Boolean


    ''' <summary>
    ''' Normal constructor: creates a 1010-wide window of height thn and draws the first view at
    ''' once through Dostuff. The VB name lookup is case-insensitive, so Dostuff and dostuff are the
    ''' same method.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, ByVal thn As Integer)

        MyBase.New(tGame, 1010, thn, 8, -1, False, 0, True, "", True, Nothing, -1, -1, False)

        FromMessage = tGame.EditObj.FromMessage

        lasttime = Now
        Hn = thn
        ' EndTheBattle plays an action card only when DoCardSlot > -1. Clearing it here means no
        ' card is played when this battle closes unless the slot is set again before then.
        game.EditObj.DoCardSlot = -1

        ' CInt of a VB Boolean gives -1 for True and 0 for False. A textual preference therefore
        ' becomes showdetail = -1, which dostuff treats as textual because it tests only for 0.
        showdetail = CInt(game.EditObj.CombatTextual)
        game.EditObj.battleTimerInterceptFire = False
        Dostuff()

    End Sub

    ''' <summary>
    ''' Secondary constructor. It always uses height 700, ignores tUseWidth and tUseHeight, and
    ''' never calls dostuff, so the object has no drawn content, no buttons and no stored height.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, ByVal tUseWidth As Integer, ByVal tUseHeight As Integer)

        'niet echt aangemaakt, enkel voor globaliteit

        MyBase.New(tGame, 1010, 700, 8, -1, False, 0, True, "", True, Nothing, -1, -1, False)

        game.EditObj.battleTimerInterceptFire = False

    End Sub

    ''' <summary>
    ''' Base tooltip handling runs first. Sub-parts are then checked in index order, and the first
    ''' hit part whose Descript is non-empty sets the tip. Only when no sub-part supplies text are
    ''' the mouse regions registered with AddMouse searched, and the first region hit supplies the
    ''' title and text.
    ''' </summary>
    Public Overrides Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)

        MyBase.HandleToolTip(x, y)

        Dim i As Integer
        If SubPartCounter > -1 Then
            For i = 0 To SubPartCounter
                ' The comparisons are strict, so a point lying exactly on a part's left or top
                ' edge, or at x + width or y + height, does not count as inside.
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) AndAlso y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                    SubPartList(i).DescriptInfo(x - SubPartX(i), y - SubPartY(i))
                    ' A VB string comparison against "" is true only for a non-empty string. Parts
                    ' that report no description let the search continue to the next part and then
                    ' to the mouse regions.
                    If SubPartList(i).Descript > "" Then
                        game.EditObj.TipButton = True
                        game.EditObj.TipTitle = ""
                        game.EditObj.TipText = SubPartList(i).Descript
                        Exit Sub
                    End If
                End If
            Next
        End If
        For i = 0 To Me.MouseCounter
            If x > Me.MouseRect(i).X And x < Me.MouseRect(i).X + Me.MouseRect(i).Width AndAlso y > Me.MouseRect(i).Y And y < Me.MouseRect(i).Y + Me.MouseRect(i).Height Then
                ' The tip is shown as a button tip only when the region was registered with
                ' positive data. Regions added in dostuff pass -1, so they set only the title and
                ' text.
                If MouseData(i) > 0 Then
                    game.EditObj.TipButton = True
                End If
                game.EditObj.TipTitle = MouseTitle(i)
                game.EditObj.TipText = MouseText(i)
                Exit Sub
            End If
        Next i

    End Sub

    ''' <summary>
    ''' Returns the banner text for the current combat type and BattleEnded state. If neither the
    ''' type nor the state matches any branch, Str1 is never assigned, and the function returns
    ''' Nothing.
    ''' </summary>
    Public Function GetCombatDescription() As String

        ' 0 means the combat has no attacker entries, 1 means there are attacker entries but every
        ' one has retreated or died, and 2 means at least one attacker is still in the fight. The
        ' value only changes the BattleEnded = 2 wording.
        Dim PlayerHasUnits As Integer = 0
        For i As Integer = 0 To game.TempCombat.UCounter
            If game.TempCombat.UList(i).Uattacker = 1 Then
                If PlayerHasUnits = 0 Then
                    PlayerHasUnits = 1
                End If
                If game.TempCombat.UList(i).URetreat = 0 And game.TempCombat.UList(i).UDead = 0 Then
                    PlayerHasUnits = 2
                End If
            End If
        Next

        Dim Str1 As String
        If game.TempCombat.CombatType = 11 Then
            If (game.TempCombat.BattleEnded = 0) Then
                Str1 = "AMBUSH ONGOING"
            ElseIf (game.TempCombat.BattleEnded = 1) Then
                Str1 = "AMBUSH FAILED"
            ElseIf (game.TempCombat.BattleEnded = 2) Then
                Str1 = "AMBUSH SUCCES"
                ' Example: a type 11 combat with BattleEnded = 2 where every attacking unit has
                ' URetreat or UDead set gives PlayerHasUnits = 1, so the banner reads "AMBUSH OUT
                ' OF AP" instead of "AMBUSH SUCCES".
                If PlayerHasUnits = 1 Then
                    Str1 = "AMBUSH OUT OF AP"
                End If
            ElseIf (game.TempCombat.BattleEnded = 3) Then
                Str1 = "STANDOFF"
            End If
        ElseIf (game.TempCombat.CombatType = 1 Or game.TempCombat.CombatType = 2 Or game.TempCombat.CombatType = 10 Or game.TempCombat.CombatType = 9) Then
            If (game.TempCombat.BattleEnded = 0) Then
                Str1 = "BATTLE ONGOING"
            ElseIf (game.TempCombat.BattleEnded = 1) Then
                Str1 = "ATTACKER WON"
            ElseIf (game.TempCombat.BattleEnded = 2) Then
                Str1 = "DEFENDER HELD"
                If PlayerHasUnits = 1 Then
                    Str1 = "ATTACK OUT OF AP"
                End If
            ElseIf (game.TempCombat.BattleEnded = 3) Then
                Str1 = "STANDOFF"
            End If
        ElseIf (game.TempCombat.CombatType = 3 Or game.TempCombat.CombatType = 4) Then
            ' Types 3 and 4 share one branch. The InterceptFire flag picks between the intercept
            ' wording and the bombardment wording, and every non-zero BattleEnded value maps to
            ' the same finished text.
            If game.TempCombat.InterceptFire = True Then
                If (game.TempCombat.BattleEnded = 0) Then
                    Str1 = "INTERCEPT FIRE"
                ElseIf (game.TempCombat.BattleEnded = 1) Then
                    Str1 = "INTERCEPT FIRE FINISHED"
                ElseIf (game.TempCombat.BattleEnded = 2) Then
                    Str1 = "INTERCEPT FIRE FINISHED"
                ElseIf (game.TempCombat.BattleEnded = 3) Then
                    Str1 = "INTERCEPT FIRE FINISHED"
                End If
            Else
                If (game.TempCombat.BattleEnded = 0) Then
                    Str1 = "ARTILLERY BOMBARDMENT"
                ElseIf (game.TempCombat.BattleEnded = 1) Then
                    Str1 = "END OF BOMBARDMENT"
                ElseIf (game.TempCombat.BattleEnded = 2) Then
                    Str1 = "END OF BOMBARDMENT"
                ElseIf (game.TempCombat.BattleEnded = 3) Then
                    Str1 = "END OF BOMBARDMENT"
                End If
            End If
        ElseIf (game.TempCombat.CombatType = 5 Or game.TempCombat.CombatType = 6) Then
            If (game.TempCombat.BattleEnded = 0) Then
                Str1 = "AIRSTRIKE"
            ElseIf (game.TempCombat.BattleEnded = 1) Then
                Str1 = "END OF AIRSTRIKE"
            ElseIf (game.TempCombat.BattleEnded = 2) Then
                Str1 = "END OF AIRSTRIKE"
            ElseIf (game.TempCombat.BattleEnded = 3) Then
                Str1 = "END OF AIRSTRIKE"
            End If
        ElseIf game.TempCombat.CombatType = 13 Then
            If (game.TempCombat.BattleEnded = 0) Then
                Str1 = "AIRRECON"
            ElseIf (game.TempCombat.BattleEnded = 1) Then
                Str1 = "END OF AIRRECON"
            ElseIf (game.TempCombat.BattleEnded = 2) Then
                Str1 = "END OF AIRRECON"
            ElseIf (game.TempCombat.BattleEnded = 3) Then
                Str1 = "END OF AIRRECON"
            End If
        End If
        Return Str1

    End Function


    ''' <summary>
    ''' Rebuilds the whole window in place: it removes old sub-parts, repaints the frame and header,
    ''' tallies subformation lines per unit and per type, then draws either the graphical rows or
    ''' the textual table, and finally adds the buttons and the summary text area. It is called from
    ''' the constructor, after each round step, on autoplay and from PopUpRefresh, so it must stay
    ''' repeatable against the same fields.
    ''' </summary>
    Sub dostuff()

        Dim rg As Graphics
        Dim i, j, k, N, X As Integer
        Dim blah As String
        Dim blah2 As String
        Dim yHeight As Integer
        Dim textwidth As Integer

        Dim CounterUList(,) As Integer
        Dim AttackerList0(,) As Integer
        Dim SfTypesInList0(,,) As Integer
        Dim SfTypesInList1(,,,) As Integer
        Dim StatusPointer As Integer
        Dim AttackerCounter As Integer
        Dim DefenderCounter As Integer
        Dim AttackerKnownCounter As Integer
        Dim DefenderKnownCounter As Integer
        Dim AttackerSfCount As Integer
        Dim DefenderSfCount As Integer
        Dim LineStatus As Integer
        Dim LineSfType As Integer
        Dim LineQtyInit As Integer
        Dim LineQtyCurrent As Integer
        Dim LineQtyRetr As Integer
        Dim LineQtyKIA As Integer
        Dim SFListWithArtCode As Integer
        Dim naam As String

        ' Every part that a previous call added is removed before anything is redrawn. Without
        ' this, each round step would stack another set of buttons and text areas over the old
        ' ones.
        If okid > 0 Then
            RemoveSubPart(okid)
            okid = 0
        End If
        If typeid > 0 Then
            RemoveSubPart(typeid)
            typeid = 0
        End If
        If TAid > 0 Then
            RemoveSubPart(TAid)
            TAid = 0
        End If
        If detailid > 0 Then
            RemoveSubPart(detailid)
            detailid = 0
        End If

        If resolveId > 0 Then
            RemoveSubPart(resolveId)
            resolveId = 0
        End If
        If roundId > 0 Then
            RemoveSubPart(roundId)
            roundId = 0
        End If
        If playId > 0 Then
            RemoveSubPart(playId)
            playId = 0
        End If


        ' Mouse regions are cleared and the background is reset before drawing. BackBitmap is
        ' cloned right after the frame is drawn, so it holds the empty frame without any combat
        ' content.
        ClearMouse()
        NewBackGroundAndClearAll(1010, Hn, -1)
        rg = Graphics.FromImage(OwnBitmap)
        DrawMod.DrawMessFrame(OwnBitmap, rg, 0, 0, 1010, Hn, -1)

        BackBitmap = CType(OwnBitmap.Clone, Bitmap)
        Dim lonk As Bitmap

        'infodoos
        lonk = BitmapStore.GetBitmap(game.COMBATART2, 0)
        DrawMod.DrawSimple(rg, lonk, 180, 10)

        DrawMod.DrawBlock(rg, 249, 105, 140, 2, game.BradatroCol4.R, game.BradatroCol4.G, game.BradatroCol4.B, game.BradatroCol4.A)
        DrawMod.DrawBlock(rg, 608, 105, 140, 2, game.BradatroCol4.R, game.BradatroCol4.G, game.BradatroCol4.B, game.BradatroCol4.A)

        ' When RuleVar(701) is positive, whole roundel icons go into the top corners and the
        ' defender's copy is mirrored. Otherwise the left and right 65x135 halves of each regime's
        ' roundel image are scaled into 41x82 slots beside the centre art.
        If game.Data.RuleVar(701) > 0 Then

            If (game.Data.RegimeObj(game.TempCombat.AttackerRegime).RoundelIconSprite > -1) Then
                lonk = BitmapStore.GetBitmap(game.Data.RegimeObj(game.TempCombat.AttackerRegime).RoundelIconSprite, 0)
                DrawMod.DrawSimple(rg, lonk, 5, 5)
            End If
            If (game.TempCombat.DefenderRegime > -1) Then
                If (game.Data.RegimeObj(game.TempCombat.DefenderRegime).RoundelIconSprite > -1) Then
                    Dim co_w As Integer = BitmapStore.GetWidth(game.Data.RegimeObj(game.TempCombat.DefenderRegime).RoundelIconSprite, 0)
                    Dim mx As Integer = 1010 - (co_w + 15)
                    Dim iconY As Integer = 5

                    ' With the default prepend order the translate applies first and then the
                    ' x-flip, giving x' = 2*mx + co_w - x, which maps the span mx..mx+co_w onto
                    ' itself reversed. Example: co_w = 50 gives mx = 945, so x = 945 lands at 995
                    ' and x = 995 lands at 945.
                    Dim matrix As Drawing2D.Matrix = New Drawing2D.Matrix
                    matrix.Scale(-1, 1)
                    matrix.Translate(-(2 * mx + co_w), 0)
                    rg.Transform = matrix

                    lonk = BitmapStore.GetBitmap(game.Data.RegimeObj(game.TempCombat.DefenderRegime).RoundelIconSprite, 0)
                    DrawMod.DrawSimple(rg, lonk, mx, iconY)
                    ' The transform is reset at once, because every later draw on rg must use
                    ' plain coordinates.
                    rg.ResetTransform()
                End If
            End If
        Else
            If (game.Data.RegimeObj(game.TempCombat.AttackerRegime).RoundelIconSprite > -1) Then
                lonk = BitmapStore.GetBitmap(game.Data.RegimeObj(game.TempCombat.AttackerRegime).RoundelIconSprite, 0)
                DrawMod.DrawSimplePart2(rg, lonk, New Rectangle(0, 0, 65, 135), New Rectangle(349, 45, 41, 82))
            End If
            If (game.TempCombat.DefenderRegime > -1) Then
                If (game.Data.RegimeObj(game.TempCombat.DefenderRegime).RoundelIconSprite > -1) Then
                    lonk = BitmapStore.GetBitmap(game.Data.RegimeObj(game.TempCombat.DefenderRegime).RoundelIconSprite, 0)
                    DrawMod.DrawSimplePart2(rg, lonk, New Rectangle(65, 0, 65, 135), New Rectangle(619, 45, 41, 82))
                End If
            End If
        End If
        lonk = BitmapStore.GetBitmap(game.COMBATART1, 0)
        DrawMod.DrawSimple(rg, lonk, 362, 0)

        ' The round number is centred on x = 502. For instance, a text width of 20 gives 462 + (40
        ' - 10) = 492.
        Dim Str1 As String = Trim(Str(game.TempCombat.CombatRound))
        Dim sizef As New SizeF
        sizef = rg.MeasureString(Str1, game.BradatroFont1)

        DrawMod.DrawTextColouredBradatro(rg, Str1, game.BradatroFont1, CInt(462 + (40 - sizef.Width / 2)), 40, Color.White, False)

        Str1 = GetCombatDescription()

        sizef = rg.MeasureString(Str1, game.BradatroFont4)
        ' The banner from GetCombatDescription is centred on the same x = 502 (397 + 105) and
        ' drawn below the round number.
        DrawMod.DrawTextColouredBradatro(rg, Str1, game.BradatroFont4, CInt(397 + (105 - sizef.Width / 2)), 75, Color.White, False)

        ' The first index is the side (0 defender, 1 attacker) and the second is the unit's
        ' position within that side, with room for 100 units. SfTypesInList0 holds up to eight
        ' subformation numbers per unit, with -1 for an empty slot. SfTypesInList1 counts the
        ' lines in each slot by status: 0 front, 1 retreated, 2 killed or capitulated.
        ReDim AttackerList0(1, 0 To 99)
        ReDim CounterUList(1, 0 To 99)
        ReDim SfTypesInList0(1, 0 To 99, 0 To 8)
        ReDim SfTypesInList1(1, 0 To 99, 0 To 8, 0 To 2)
        AttackerKnownCounter = -1
        DefenderKnownCounter = -1
        AttackerCounter = -1
        DefenderCounter = -1
        ' Each combat unit is appended to its side's full list, which records the unit number and
        ' its position in UList. Only units judged knowable also get a slot table, and that table
        ' is indexed by the separate known counter.
        For i = 0 To game.TempCombat.UCounter
            Dim unit_knowable As Boolean = True

            ' When RuleVar(431) is positive and the unit does not belong to the regime whose turn
            ' it is, the unit starts unknown. It becomes known if any of its lines is visible by
            ' the current round, if the unit is spotted, or if fog of war is off.
            If (game.Data.RuleVar(431) > 0) And (Not (game.Data.UnitObj(game.TempCombat.UList(i).UNr).Regime = game.Data.Turn)) Then
                unit_knowable = False
                For j = 0 To game.TempCombat.ICounter
                    If (game.TempCombat.IList(j).IUlistNr = i) And (game.TempCombat.IList(j).IvisibleFromRound <= game.TempCombat.CombatRound) Then
                        unit_knowable = True
                    End If
                Next
                If (game.Data.UnitObj(game.TempCombat.UList(i).UNr).Spotted = True) Then
                    unit_knowable = True
                End If
                If (Not (game.Data.FOWOn)) Then
                    unit_knowable = True
                End If
            End If

            If game.TempCombat.UList(i).Uattacker = 1 Then
                'attacker
                AttackerCounter += 1
                AttackerList0(1, AttackerCounter) = game.TempCombat.UList(i).UNr
                CounterUList(1, AttackerCounter) = i
            Else
                'defender
                DefenderCounter += 1
                AttackerList0(0, DefenderCounter) = game.TempCombat.UList(i).UNr
                CounterUList(0, DefenderCounter) = i
            End If
            If (unit_knowable = True) Then
                If game.TempCombat.UList(i).Uattacker = 1 Then
                    AttackerKnownCounter += 1
                    N = game.TempCombat.UList(i).UNr
                    ' All slots 0..7 are first set to -1 so that unused slots are skipped later.
                    ' Then up to eight subformation numbers are copied, namely indices 0 to
                    ' Math.Min(7, SFCount).
                    For k = 0 To 7
                        SfTypesInList0(1, AttackerKnownCounter, k) = -1
                    Next k
                    For j = 0 To Math.Min(7, game.Data.UnitObj(N).SFCount)
                        StatusPointer = game.Data.UnitObj(N).SFList(j)
                        SfTypesInList0(1, AttackerKnownCounter, j) = StatusPointer
                    Next
                Else
                    DefenderKnownCounter += 1
                    N = game.TempCombat.UList(i).UNr
                    For k = 0 To 7
                        SfTypesInList0(0, DefenderKnownCounter, k) = -1
                    Next k
                    For j = 0 To Math.Min(7, game.Data.UnitObj(N).SFCount)
                        StatusPointer = game.Data.UnitObj(N).SFList(j)
                        SfTypesInList0(0, DefenderKnownCounter, j) = StatusPointer
                    Next
                End If
            End If
        Next i
        ' Each individual line is classified with first match winning. Capitulated lines go to
        ' status 2. Lines neither retreated nor killed go to status 0. Retreated lines, or lines
        ' retreating in any mode other than 2, that were not killed go to status 1. Killed lines
        ' go to status 2, and anything left over goes to status 1.
        For i = 0 To game.TempCombat.ICounter
            If game.TempCombat.IList(i).ICapitulate = True Then
                LineStatus = 2
            ElseIf game.TempCombat.IList(i).IRetreated = 0 And game.TempCombat.IList(i).IKilled = 0 Then
                LineStatus = 0
            ElseIf (game.TempCombat.IList(i).IRetreated > 0 Or (game.TempCombat.IList(i).IRetreat > 0 And Not (game.TempCombat.IList(i).IRetreatMode = 2))) And game.TempCombat.IList(i).IKilled = 0 Then
                LineStatus = 1
            ElseIf game.TempCombat.IList(i).IKilled > 0 Then
                LineStatus = 2
            Else
                LineStatus = 1
            End If
            ' IAttacker is 1 for attacker lines and 0 for defender lines. It is reused here as the
            ' side index into the per-side arrays, and it also selects how many list positions to
            ' search.
            LineSfType = game.TempCombat.IList(i).IAttacker
            If LineSfType = 0 Then
                LineQtyCurrent = DefenderCounter
            End If
            If LineSfType = 1 Then
                LineQtyCurrent = AttackerCounter
            End If
            Dim unit_knowable As Boolean = True

            ' The per-line visibility rule: with RuleVar(431) positive, a line is known once its
            ' IvisibleFromRound is not later than the current round, or when its unit belongs to
            ' the regime whose turn it is. Fog of war being off overrides both.
            If (game.Data.RuleVar(431) > 0) Then
                unit_knowable = False
                If (game.TempCombat.IList(i).IvisibleFromRound <= game.TempCombat.CombatRound) Then
                    unit_knowable = True
                Else
                    If game.Data.UnitObj(game.TempCombat.UList(game.TempCombat.IList(i).IUlistNr).UNr).Regime = game.Data.Turn Then
                        unit_knowable = True
                    Else
                        unit_knowable = False
                    End If
                End If
            End If
            If (Not (game.Data.FOWOn)) Then
                unit_knowable = True
            End If

            If (unit_knowable = True) Then
                ' The line is matched to its unit by unit number and to its slot by subformation
                ' number, and then the counter for its status is increased. A line whose
                ' subformation is not among the first eight slots of its unit is not counted.
                For j = 0 To LineQtyCurrent
                    If AttackerList0(LineSfType, j) = game.TempCombat.IList(i).IUnr Then
                        For k = 0 To 7
                            If SfTypesInList0(LineSfType, j, k) = game.TempCombat.IList(i).ISFNr Then
                                SfTypesInList1(LineSfType, j, k, LineStatus) += 1
                            End If
                        Next k

                    End If
                Next j
            End If
        Next i

        ' These are per-type tallies indexed by subformation type and side, plus side totals. Only
        ' visible lines contribute to them. The Product 6 estimate adds every unit's subformation
        ' quantity whatever its visibility.
        Dim SfTypeQtyKIA(game.Data.SFTypeCounter, 1) As Integer
        Dim SfTypeQtyRetr(game.Data.SFTypeCounter, 1) As Integer
        Dim SfTypeQtyFront(game.Data.SFTypeCounter, 1) As Integer
        Dim SfTypeQtyEstimated(game.Data.SFTypeCounter, 1) As Integer
        Dim TotalSfQtyInit(1) As Integer
        Dim TotalSfQtyKIA(1) As Integer
        Dim TotalSfQtyRetr(1) As Integer
        Dim TotalSfQtyMiaPow(1) As Integer
        Dim TotalPowerPointsKIA(1) As Integer
        Dim TotalPowerPointsRetr(1) As Integer
        Dim TotalPowerPointsKeep(1) As Integer
        Dim TotalPowerPointsInit(1) As Integer

        ' For Product 6 the expected quantity per type is estimated from recon. Own units, round 0
        ' and fog of war off all count as full knowledge (x = 3, true quantity). At x = 2 the true
        ' quantity is scaled randomly, and any lower level counts as zero.
        If game.Data.Product = 6 Then
            Dim unitRecon As Coordinate
            Dim sfNr As Integer
            Dim sfType As Integer
            Dim estimatedQty As Integer
            For i = 0 To game.TempCombat.UCounter
                N = game.TempCombat.UList(i).UNr
                If (game.Data.UnitObj(N).Regime = game.Data.Turn) Or (game.Data.Round < 1) Or Not (game.Data.FOWOn) Then
                    unitRecon.x = 3
                Else
                    unitRecon = game.HandyFunctionsObj.GetReconMinusHide(N, game.Data.Turn, False)
                End If
                For j = 0 To game.Data.UnitObj(N).SFCount
                    sfNr = game.Data.UnitObj(N).SFList(j)
                    sfType = game.Data.SFObj(sfNr).Type
                    estimatedQty = game.Data.SFObj(sfNr).Qty
                    If (unitRecon.x < 3) And (game.Data.FOWOn) And Not (game.Data.UnitObj(N).Regime = game.Data.Turn) Then
                        If unitRecon.x = 2 Then
                            'need to randomize, otherwise just inits are always shown
                            game.HandyFunctionsObj.RandomizeForUnit(N, sfNr)
                            ' ratio = recon / (RuleVar(56) - RuleVar(55)), and the multiplier then
                            ' falls in [ratio, 2 - ratio). Example: ratio 0.5 and a true quantity
                            ' of 10 give a multiplier in [0.5, 1.5), so an estimate from 5 to 14,
                            ' never below 1. RandomizeForUnit runs before Rnd, and Randomize()
                            ' runs afterwards.
                            Dim ratio As Single = ((unitRecon.y) / (game.Data.RuleVar(56) - game.Data.RuleVar(55)))
                            Dim extraR As Single = (1 - ratio) * 2
                            Dim randomOff As Single = (Rnd() * extraR) + ratio
                            estimatedQty = CInt(Int(randomOff * estimatedQty))
                            If estimatedQty < 1 Then estimatedQty = 1
                            Randomize()
                        Else
                            estimatedQty = 0
                        End If
                    End If
                    SfTypeQtyEstimated(sfType, game.TempCombat.UList(i).Uattacker) += estimatedQty
                Next
            Next
        End If

        AttackerSfCount = 0
        DefenderSfCount = 0
        TotalSfQtyInit(0) = 0
        TotalSfQtyInit(1) = 0
        TotalSfQtyKIA(0) = 0
        TotalSfQtyKIA(1) = 0
        TotalSfQtyRetr(0) = 0
        TotalSfQtyRetr(1) = 0
        TotalSfQtyMiaPow(0) = 0
        TotalSfQtyMiaPow(1) = 0
        TotalPowerPointsInit(0) = 0
        TotalPowerPointsInit(1) = 0
        TotalPowerPointsKIA(0) = 0
        TotalPowerPointsKIA(1) = 0
        TotalPowerPointsRetr(0) = 0
        TotalPowerPointsRetr(1) = 0
        TotalPowerPointsKeep(0) = 0
        TotalPowerPointsKeep(1) = 0
        ' Start averages are cleared only in round 0, so the values captured there survive later
        ' redraws of the same combat.
        If game.TempCombat.CombatRound = 0 Then
            For i = 0 To 1
                StartRdn(i) = 0
                StartXp(i) = 0
                StartMor(i) = 0
                StartEntr(i) = 0
            Next
        End If

        ' A second pass over the visible lines fills the per-type tallies: killed lines count as
        ' KIA, lines with IRetreat set count as retreated, and all others count as at the front.
        ' Each line also adds its type's PowerPts to the matching side total.
        For i = 0 To game.TempCombat.ICounter
            LineSfType = game.TempCombat.IList(i).IAttacker
            k = game.TempCombat.IList(i).ISFType

            Dim unit_knowable As Boolean = True

            If (game.Data.RuleVar(431) > 0) Then
                If (Not (game.Data.UnitObj(game.TempCombat.IList(i).IUnr).Regime = game.Data.Turn)) Then
                    unit_knowable = False
                    If (game.TempCombat.IList(i).IvisibleFromRound <= game.TempCombat.CombatRound) Then
                        unit_knowable = True
                    End If
                End If
            End If
            If (Not (game.Data.FOWOn)) Then
                unit_knowable = True
            End If

            If (unit_knowable = True) Then
                If game.TempCombat.IList(i).IKilled > 0 Then
                    'Attack / Deffense losses
                    SfTypeQtyKIA(k, LineSfType) += 1
                    TotalPowerPointsKIA(LineSfType) += game.Data.SFTypeObj(k).PowerPts
                ElseIf (game.TempCombat.IList(i).IRetreat > 0) Then
                    'Retreat
                    SfTypeQtyRetr(k, LineSfType) += 1
                    TotalPowerPointsRetr(LineSfType) += game.Data.SFTypeObj(k).PowerPts
                Else
                    'still alive at the front
                    SfTypeQtyFront(k, LineSfType) += 1
                    TotalPowerPointsKeep(LineSfType) += game.Data.SFTypeObj(k).PowerPts
                End If
                ' Surviving lines feed the readiness, experience, morale and entrenchment sums. In
                ' round 0 the sums go into Start*. In later rounds the same four values go, in the
                ' same order, into TotalSfQtyInit, TotalSfQtyKIA, TotalSfQtyRetr and
                ' TotalSfQtyMiaPow, which the text table shows as the CURRENT column.
                If (Not (game.TempCombat.IList(i).IKilled > 0)) Then
                    If (game.TempCombat.CombatRound = 0) Then
                        TotalPowerPointsInit(LineSfType) += game.Data.SFTypeObj(k).PowerPts
                        StartRdn(LineSfType) += game.TempCombat.IList(i).IRdn
                        StartXp(LineSfType) += game.TempCombat.IList(i).IXp
                        StartMor(LineSfType) += game.TempCombat.IList(i).IMor
                        StartEntr(LineSfType) += game.TempCombat.IList(i).IEntrench
                    Else
                        TotalSfQtyInit(LineSfType) += game.TempCombat.IList(i).IRdn
                        TotalSfQtyKIA(LineSfType) += game.TempCombat.IList(i).IXp
                        TotalSfQtyRetr(LineSfType) += game.TempCombat.IList(i).IMor
                        TotalSfQtyMiaPow(LineSfType) += game.TempCombat.IList(i).IEntrench
                    End If
                    If LineSfType = 1 Then
                        AttackerSfCount += 1
                    Else
                        DefenderSfCount += 1
                    End If
                End If
            End If
        Next i

        ' Each count is raised to at least 1 so the averaging below never divides by zero. A side
        ' with no visible survivors then averages to 0.
        If AttackerSfCount < 1 Then
            AttackerSfCount = 1
        End If
        If DefenderSfCount < 1 Then
            DefenderSfCount = 1
        End If
        ' The sums are turned into truncated averages. Example: three defender lines with
        ' readiness 80, 70 and 61 give Int(211 / 3) = 70. In round 0 these averages are saved into
        ' game.EditObj. In later rounds the saved start values are copied back into the fields and
        ' only the current values are recomputed.
        If game.TempCombat.CombatRound = 0 Then
            StartRdn(0) = CInt(Int(StartRdn(0) / DefenderSfCount))
            StartXp(0) = CInt(Int(StartXp(0) / DefenderSfCount))
            StartMor(0) = CInt(Int(StartMor(0) / DefenderSfCount))
            StartEntr(0) = CInt(Int(StartEntr(0) / DefenderSfCount))
            StartRdn(1) = CInt(Int(StartRdn(1) / AttackerSfCount))
            StartXp(1) = CInt(Int(StartXp(1) / AttackerSfCount))
            StartMor(1) = CInt(Int(StartMor(1) / AttackerSfCount))
            StartEntr(1) = CInt(Int(StartEntr(1) / AttackerSfCount))
            For i = 0 To 1
                game.EditObj.StartRdn(i) = StartRdn(i)
                game.EditObj.StartXp(i) = StartXp(i)
                game.EditObj.StartMor(i) = StartMor(i)
                game.EditObj.StartEntr(i) = StartEntr(i)
            Next
        Else
            TotalSfQtyInit(0) = CInt(Int(TotalSfQtyInit(0) / DefenderSfCount))
            TotalSfQtyKIA(0) = CInt(Int(TotalSfQtyKIA(0) / DefenderSfCount))
            TotalSfQtyRetr(0) = CInt(Int(TotalSfQtyRetr(0) / DefenderSfCount))
            TotalSfQtyMiaPow(0) = CInt(Int(TotalSfQtyMiaPow(0) / DefenderSfCount))
            TotalSfQtyInit(1) = CInt(Int(TotalSfQtyInit(1) / AttackerSfCount))
            TotalSfQtyKIA(1) = CInt(Int(TotalSfQtyKIA(1) / AttackerSfCount))
            TotalSfQtyRetr(1) = CInt(Int(TotalSfQtyRetr(1) / AttackerSfCount))
            TotalSfQtyMiaPow(1) = CInt(Int(TotalSfQtyMiaPow(1) / AttackerSfCount))
            For i = 0 To 1
                StartRdn(i) = game.EditObj.StartRdn(i)
                StartXp(i) = game.EditObj.StartXp(i)
                StartMor(i) = game.EditObj.StartMor(i)
                StartEntr(i) = game.EditObj.StartEntr(i)
            Next
        End If
        ' The recon readout is shown only when RuleVar(431) is positive and this is not intercept
        ' fire. The hex's effective recon is capped at RuleVar(56). Here yHeight and textwidth are
        ' used as x = 300 and y = 50, so the text is centred at x = 210 and the tooltip region
        ' covers 150..287.
        If (game.Data.RuleVar(431) > 0) And (Not (game.TempCombat.InterceptFire)) Then

            yHeight = 300
            textwidth = 50

            LineQtyCurrent = game.HandyFunctionsObj.GetEffectiveRecon(game.Data.MapObj(0).HexObj(game.TempCombat.TargetX, game.TempCombat.TargetY).MaxRecon)
            If (LineQtyCurrent > CInt(game.Data.RuleVar(56))) Then
                LineQtyCurrent = CInt(game.Data.RuleVar(56))
            End If

            blah = "Recon Points: " & LineQtyCurrent.ToString

            DrawMod.DrawTextColouredBradatroCenter(rg, blah, game.BradatroFont4, yHeight - 90, textwidth + 11, Color.LightGray, False)

            blah = "Recon on target Hex"
            blah2 = "As long as you have less than " & CInt(game.Data.RuleVar(56)).ToString & " Recon Points on the Hex you are attacking you'll not be sure to spot all enemy sub formations."
            AddMouse(New Rectangle(yHeight - 150, textwidth, 137, 39), blah, blah2, -1, -1)

        End If
        ' The structural readout for a location on the target hex. Damage is initialStrucDam minus
        ' the current points. For example, 100 at the start and 80 now gives "Structural Points:
        ' 80 (-20)". Invincible types show "(Invinc.)" instead of the damage. When effective recon
        ' is below RuleVar(55), both the label and the tooltip hide the numbers.
        If (game.Data.RuleVar(431) > 0) And (game.Data.MapObj(0).HexObj(game.TempCombat.TargetX, game.TempCombat.TargetY).Location > -1) Then

            yHeight = 900
            textwidth = 50

            LineQtyCurrent = 0
            If game.Data.MapObj(0).HexObj(game.TempCombat.TargetX, game.TempCombat.TargetY).Location > -1 Then
                LineQtyCurrent = game.Data.LocObj(game.Data.MapObj(0).HexObj(game.TempCombat.TargetX, game.TempCombat.TargetY).Location).StructuralPts

                LineQtyInit = game.TempCombat.initialStrucDam - LineQtyCurrent
                blah = "Structural Points: " & LineQtyCurrent.ToString
                If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(game.TempCombat.TargetX, game.TempCombat.TargetY).Location).Type).Invincible Then
                    blah = blah & " (Invinc.)"
                ElseIf LineQtyInit > 0 Then
                    blah = blah & " (-" & LineQtyInit.ToString & ")"
                End If
                Dim localRecon As Integer = game.HandyFunctionsObj.GetEffectiveRecon(game.Data.MapObj(0).HexObj(game.TempCombat.TargetX, game.TempCombat.TargetY).MaxRecon)
                If localRecon < CInt(game.Data.RuleVar(55)) Then
                    blah = "Structural Points: ?"
                End If
                DrawMod.DrawTextColouredBradatroCenter(rg, blah, game.BradatroFont4, yHeight - 90, textwidth + 11, Color.LightGray, False)

                blah = "Structural points of location in hex"
                blah2 = "There is a location of the type '" & game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(game.TempCombat.TargetX, game.TempCombat.TargetY).Location).Type).Name & "' with " & LineQtyCurrent.ToString & " structural points of " & game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(game.TempCombat.TargetX, game.TempCombat.TargetY).Location).Type).StructuralPts.ToString & "." & vbCrLf _
                & "Damage caused during combat: " & LineQtyInit.ToString & "."
                If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(game.TempCombat.TargetX, game.TempCombat.TargetY).Location).Type).Invincible Then
                    blah2 = blah2 & vbCrLf & "Invincible location type. Will never lose structural points"
                End If
                localRecon = game.HandyFunctionsObj.GetEffectiveRecon(game.Data.MapObj(0).HexObj(game.TempCombat.TargetX, game.TempCombat.TargetY).MaxRecon)
                If localRecon < CInt(game.Data.RuleVar(55)) Then
                    blah2 = "Not enough recon points to observe structural damage"
                End If
                AddMouse(New Rectangle(yHeight - 170, textwidth, 157, 39), blah, blah2, -1, -1)
            End If

        End If

        ' Graphical mode draws at most 16 rows, 37 pixels apart, starting at y = 129, so row 15
        ' sits at y = 684. Row i shows the attacker in list position i on the left and the
        ' defender in position i on the right. Station lifts the status text by 10 pixels when the
        ' dice boxes are drawn.
        If showdetail = 0 Then
            Dim AddedUnknownAttackers As Boolean = False
            Dim AddedUnknownDefenders As Boolean = False

            yHeight = 92
            Dim Station As Integer
            Station = 0
            If game.Data.UncertaintyOn = True Then
                Station = -10
            End If
            For i = 0 To Math.Min(15, Math.Max(DefenderCounter, AttackerCounter))
                yHeight = yHeight + 37

                ' Only the first AttackerKnownCounter + 1 rows get full attacker detail. All
                ' attacker rows past that point are covered by a single "Unknown source" line
                ' drawn in the first such row.
                If i <= AttackerKnownCounter Then


                    Dim attMiaPowRetr As Integer = 0 'Number of sub formations still standing
                    Dim defMiaPowRetr As Integer = 0 'Number of sub formations that capitulated
                    For k = 0 To game.TempCombat.ICounter
                        ' Only the lines of this row's unit are counted, matched through the UList
                        ' position stored in CounterUList.
                        If game.TempCombat.IList(k).IUlistNr = CounterUList(1, i) Then
                            If game.TempCombat.IList(k).IKilled < 1 AndAlso (Not (game.TempCombat.IList(k).IBroken)) AndAlso (Not game.TempCombat.IList(k).ICapitulate) Then
                                attMiaPowRetr = attMiaPowRetr + 1
                            End If
                            If game.TempCombat.IList(k).ICapitulate Then
                                defMiaPowRetr = defMiaPowRetr + 1
                            End If
                        End If
                    Next


                    ' Recon level for this unit: 3 means full knowledge, given for own units,
                    ' round 0 or fog of war off. The level decides whether the Product 6 quantity
                    ' estimates below are exact, randomized or zero.
                    Dim lrec As Coordinate
                    If (game.Data.UnitObj(game.TempCombat.UList(CounterUList(1, i)).UNr).Regime = game.Data.Turn) Or (game.Data.Round < 1) Or Not (game.Data.FOWOn) Then
                        lrec.x = 3
                    Else
                        lrec = game.HandyFunctionsObj.GetReconMinusHide(game.TempCombat.UList(CounterUList(1, i)).UNr, game.Data.Turn, False)
                    End If

                    Dim XPosition As Integer = 80
                    If (game.Data.RuleVar(431) < 1) Then
                        lonk = CType(game.CustomBitmapObj.DrawUnit(AttackerList0(1, i), False, Nothing, 0, 0, False, -1, -1, -1, True, -1), Bitmap)
                        DrawMod.DrawSimple(rg, lonk, XPosition, yHeight)
                    Else
                        lonk = CType(game.CustomBitmapObj.DrawUnit(AttackerList0(1, i), False, Nothing, 0, 0, False, -1, -1, -1, False, -1), Bitmap)
                        DrawMod.DrawSimple(rg, lonk, XPosition, yHeight)
                    End If
                    ' The badge is chosen with first match winning. First comes capitulation
                    ' (Product ≥ 6, retreating, no line still standing and at least one
                    ' capitulated line). Then come retreating and retreated for mode 1, "0 AP" for
                    ' modes 2 to 4, panicking for mode 5 when not broken, and then broken. After
                    ' the battle has ended the badge shows the lowest AP, and otherwise it shows
                    ' AP left this battle. The text is right-aligned to x = 75.
                    XPosition = 10
                    If (game.Data.Product >= 6) And (game.TempCombat.UList(CounterUList(1, i)).URetreat > 0) And (attMiaPowRetr < 1) And (defMiaPowRetr > 0) Then
                        DrawMod.DrawBlockGradient(rg, XPosition, yHeight, 69, 37, Color.FromArgb(0, 255, 0, 0), Color.FromArgb(155, 255, 0, 0))
                        blah = "CAPITUL."
                        sizef = rg.MeasureString(blah, game.BradatroFont5)
                        DrawMod.DrawTextColoured(rg, blah, game.BradatroFont5, CInt(75 - sizef.Width), yHeight + 12 + Station, Color.FromArgb(255, 55, 0, 0))
                    ElseIf (game.TempCombat.UList(CounterUList(1, i)).URetreat > 0) And (game.TempCombat.UList(CounterUList(1, i)).URetreatMode = 1) And (game.TempCombat.UList(CounterUList(1, i)).URetreated < 1) Then
                        DrawMod.DrawBlockGradient(rg, XPosition, yHeight, 69, 37, Color.FromArgb(0, 175, 255, 0), Color.FromArgb(155, 175, 255, 0))
                        blah = "RETR-ING"
                        sizef = rg.MeasureString(blah, game.BradatroFont5)
                        DrawMod.DrawTextColoured(rg, blah, game.BradatroFont5, CInt(75 - sizef.Width), yHeight + 12 + Station, Color.FromArgb(255, 75, 75, 0))
                    ElseIf (game.TempCombat.UList(CounterUList(1, i)).URetreat > 0) And (game.TempCombat.UList(CounterUList(1, i)).URetreatMode = 1) Then
                        DrawMod.DrawBlockGradient(rg, XPosition, yHeight, 69, 37, Color.FromArgb(0, 255, 255, 0), Color.FromArgb(155, 255, 255, 0))
                        blah = "RETR-ED"
                        sizef = rg.MeasureString(blah, game.BradatroFont5)
                        DrawMod.DrawTextColoured(rg, blah, game.BradatroFont5, CInt(75 - sizef.Width), yHeight + 12 + Station, Color.FromArgb(255, 75, 75, 0))
                    ElseIf (game.TempCombat.UList(CounterUList(1, i)).URetreat > 0) And (game.TempCombat.UList(CounterUList(1, i)).URetreatMode >= 2) And (game.TempCombat.UList(CounterUList(1, i)).URetreatMode < 5) Then
                        DrawMod.DrawBlockGradient(rg, XPosition, yHeight, 69, 37, Color.FromArgb(0, 0, 0, 0), Color.FromArgb(155, 0, 0, 0))
                        blah = "0 AP"
                        sizef = rg.MeasureString(blah, game.BradatroFont5)
                        DrawMod.DrawTextColoured(rg, blah, game.BradatroFont5, CInt(75 - sizef.Width), yHeight + 12 + Station, Color.FromArgb(255, 98, 98, 98))
                    ElseIf (Not game.TempCombat.UList(CounterUList(1, i)).UBreaks) And (game.TempCombat.UList(CounterUList(1, i)).URetreat > 0) And (game.TempCombat.UList(CounterUList(1, i)).URetreatMode = 5) Then
                        DrawMod.DrawBlockGradient(rg, XPosition, yHeight, 69, 37, Color.FromArgb(0, 255, 128, 0), Color.FromArgb(155, 255, 128, 0))
                        blah = "PANICK."
                        sizef = rg.MeasureString(blah, game.BradatroFont5)
                        DrawMod.DrawTextColoured(rg, blah, game.BradatroFont5, CInt(75 - sizef.Width), yHeight + 12 + Station, Color.FromArgb(255, 75, 50, 0))
                    ElseIf (game.TempCombat.UList(CounterUList(1, i)).UBreaks) Then
                        DrawMod.DrawBlockGradient(rg, XPosition, yHeight, 69, 37, Color.FromArgb(0, 255, 0, 0), Color.FromArgb(155, 255, 0, 0))
                        blah = "BROKEN"
                        sizef = rg.MeasureString(blah, game.BradatroFont5)
                        DrawMod.DrawTextColoured(rg, blah, game.BradatroFont5, CInt(75 - sizef.Width), yHeight + 12 + Station, Color.FromArgb(255, 55, 0, 0))
                    ElseIf (game.TempCombat.UList(CounterUList(1, i)).UBreaks) And (game.TempCombat.UList(CounterUList(1, i)).URetreatMode = 5) Then
                        DrawMod.DrawBlockGradient(rg, XPosition, yHeight, 69, 37, Color.FromArgb(0, 175, 0, 0), Color.FromArgb(155, 175, 0, 0))
                        blah = "BROKEN"
                        sizef = rg.MeasureString(blah, game.BradatroFont5)
                        DrawMod.DrawTextColoured(rg, blah, game.BradatroFont5, CInt(75 - sizef.Width), yHeight + 12 + Station, Color.FromArgb(255, 55, 0, 0))
                    ElseIf game.TempCombat.BattleEnded > 0 Then
                        DrawMod.DrawBlockGradient(rg, XPosition, yHeight, 69, 37, Color.FromArgb(0, 0, 255, 0), Color.FromArgb(155, 0, 255, 0))
                        If game.TempCombat.BattleEnded > 0 Then
                            blah = Trim(Str(game.HandyFunctionsObj.GetLowestAp(game.TempCombat.UList(CounterUList(1, i)).UNr, False))) & "AP"
                        Else
                            blah = Trim(Str(game.HandyFunctionsObj.GetLowestAp(game.TempCombat.UList(CounterUList(1, i)).UNr, False) - game.TempCombat.UList(CounterUList(1, i)).UApSpend)) & "AP"
                        End If
                        sizef = rg.MeasureString(blah, game.BradatroFont5)
                        DrawMod.DrawTextColoured(rg, blah, game.BradatroFont5, CInt(75 - sizef.Width), yHeight + 12 + Station, Color.FromArgb(155, 0, 100, 0))
                    Else
                        DrawMod.DrawBlockGradient(rg, XPosition, yHeight, 69, 37, Color.FromArgb(0, 128, 128, 128), Color.FromArgb(155, 148, 148, 148))
                        ' In this branch BattleEnded is 0, so the badge shows the lowest AP minus
                        ' UApSpend. Example: lowest AP 20 with 6 spent reads "14AP".
                        If game.TempCombat.BattleEnded > 0 Then
                            blah = Trim(Str(game.HandyFunctionsObj.GetLowestAp(game.TempCombat.UList(CounterUList(1, i)).UNr, False))) & "AP"
                        Else
                            blah = Trim(Str(game.HandyFunctionsObj.GetLowestAp(game.TempCombat.UList(CounterUList(1, i)).UNr, False) - game.TempCombat.UList(CounterUList(1, i)).UApSpend)) & "AP"
                        End If
                        sizef = rg.MeasureString(blah, game.BradatroFont5)
                        DrawMod.DrawTextColoured(rg, blah, game.BradatroFont5, CInt(75 - sizef.Width), yHeight + 12 + Station, Color.FromArgb(155, 200, 200, 200))
                    End If

                    ' With uncertainty on, the battle-wide attacker die and this unit's own die
                    ' are drawn side by side, and each gets a tooltip region.
                    If game.Data.UncertaintyOn Then
                        DrawMod.DrawBlock(rg, 38, yHeight + 15, 16, 2, 60, 20, 20, 255)
                        DrawMod.DrawBlock(rg, 38, yHeight + 17, 16, 16, 120, 50, 50, 255)
                        blah = game.TempCombat.AttackerDice.ToString
                        DrawMod.DrawTextColouredBradatroCenter(rg, blah, game.BradatroFont4, 46, yHeight + 16, Color.FromArgb(255, 255, 255, 255), False)
                        AddMouse(New Rectangle(38, yHeight + 17, 16, 16), "Attacker's die roll", "This dice has been rolled only for this battle.", -1, -1)

                        DrawMod.DrawBlock(rg, 58, yHeight + 15, 16, 2, 60, 60, 30, 255)
                        DrawMod.DrawBlock(rg, 58, yHeight + 17, 16, 16, 120, 120, 60, 255)
                        blah = game.TempCombat.UList(CounterUList(1, i)).UDice.ToString
                        DrawMod.DrawTextColouredBradatroCenter(rg, blah, game.BradatroFont4, 66, yHeight + 16, Color.FromArgb(255, 255, 255, 255), False)
                        AddMouse(New Rectangle(58, yHeight + 17, 16, 16), "Unit's die roll", "This 'loaded' dice has been rolled only for this unit.", -1, -1)
                    End If

                    ' The losses block for the attacker starts at x = 281 and moves 23 pixels left
                    ' for each drawn slot. lossesDone records the retreated plus killed count per
                    ' slot, and the front block subtracts it from the estimate.
                    XPosition = 281

                    'attacker list
                    Dim lossesDone(0 To 99) As Integer

                    DrawMod.DrawBlock(rg, 119, yHeight, 187, 36, 0, 0, 0, 100)
                    For k = 0 To 7
                        If SfTypesInList0(1, i, k) > -1 Then

                            StatusPointer = SfTypesInList0(1, i, k)
                            LineQtyRetr = SfTypesInList1(1, i, k, 1)
                            LineQtyKIA = SfTypesInList1(1, i, k, 2)
                            LineQtyInit = -1
                            If game.Data.Product = 6 Then
                                LineQtyInit = game.Data.SFObj(StatusPointer).Qty
                                If (lrec.x < 3) And (game.Data.FOWOn) And Not (game.Data.UnitObj(game.TempCombat.UList(CounterUList(1, i)).UNr).Regime = game.Data.Turn) Then
                                    If lrec.x = 2 Then
                                        'need to randomize, otherwise just inits are always shown
                                        game.HandyFunctionsObj.RandomizeForUnit(game.TempCombat.UList(CounterUList(1, i)).UNr, StatusPointer)
                                        Dim ratio As Single = ((lrec.y) / (game.Data.RuleVar(56) - game.Data.RuleVar(55)))
                                        Dim extraR As Single = (1 - ratio) * 2
                                        Dim randomOff As Single = (Rnd() * extraR) + ratio
                                        LineQtyInit = CInt(Int(randomOff * LineQtyInit))
                                        If LineQtyInit < 1 Then LineQtyInit = 1
                                        Randomize()
                                    Else
                                        LineQtyInit = 0

                                    End If

                                End If
                            End If
                            LineQtyInit = -1

                            SFListWithArtCode = GetSfNrBitmap(StatusPointer, 1)

                            ' A slot is drawn here only when it has retreated or killed lines.
                            ' DrawBlockies shows the retreated count in white and the killed count
                            ' in red.
                            If LineQtyRetr + LineQtyKIA > 0 Then
                                If game.Data.RuleVar(492) > 0 Then
                                    If LineQtyRetr + LineQtyKIA > 0 Then
                                        If LineQtyRetr + LineQtyKIA > 0 Then
                                            lossesDone(k) += LineQtyRetr + LineQtyKIA
                                            ' x' = 2*XPosition + 34 - x mirrors the art about x =
                                            ' XPosition + 17, so the symbol faces the other way
                                            ' while staying near its 23-pixel step.
                                            Dim matrix As Drawing2D.Matrix = New Drawing2D.Matrix
                                            matrix.Scale(-1, 1)
                                            matrix.Translate(-(2 * XPosition + 34), 0)
                                            rg.Transform = matrix
                                            lonk = CType(BitmapStore.GetBitmap(SFListWithArtCode, 0), Bitmap)
                                            DrawMod.DrawWithArtCode(rg, lonk, 34, 17, game.Data.SFObj(StatusPointer).Type, game.Data.SFObj(StatusPointer).People, XPosition + 4, yHeight + 3, -1, -1)
                                            rg.ResetTransform()
                                            If LineQtyRetr + LineQtyKIA > 0 Then
                                                DrawBlockies(LineQtyRetr, LineQtyKIA, Color.FromArgb(255, 255, 255, 255), Color.FromArgb(255, 255, 0, 0), rg, XPosition + 2, yHeight + 25, LineQtyInit)
                                            End If
                                            XPosition = XPosition - 23

                                        End If
                                    End If
                                Else
                                    If LineQtyRetr + LineQtyKIA > 0 Then
                                        lonk = CType(BitmapStore.GetBitmap(SFListWithArtCode, 0), Bitmap)
                                        DrawMod.DrawSimple(rg, lonk, XPosition - 10, yHeight)
                                    End If
                                    If LineQtyRetr + LineQtyKIA > 0 Then
                                        DrawBlockies(LineQtyRetr, LineQtyKIA, Color.FromArgb(255, 255, 255, 255), Color.FromArgb(255, 255, 0, 0), rg, XPosition + 2, yHeight + 25, LineQtyInit)
                                    End If
                                    XPosition = XPosition - 23

                                End If
                            End If

                        End If
                    Next k
                    ' The front block starts at x = 471, sits on a lighter background and also
                    ' steps left by 23. LineQtyInit holds the count of lines still at the front.
                    XPosition = 471
                    DrawMod.DrawBlock(rg, 307, yHeight, 195, 36, 0, 0, 0, 50)
                    For k = 0 To 7
                        If SfTypesInList0(1, i, k) > -1 Then

                            StatusPointer = SfTypesInList0(1, i, k)
                            LineQtyInit = SfTypesInList1(1, i, k, 0)
                            LineQtyCurrent = -1
                            ' The Product 6 estimate for the slot is reduced by the losses already
                            ' drawn and floored at 0. DrawBlockies raises the shown front count to
                            ' this estimate when the estimate is larger. Example: 3 seen at the
                            ' front, an estimate of 10 and 2 losses give 8, so 8 is drawn.
                            If game.Data.Product = 6 Then
                                LineQtyCurrent = game.Data.SFObj(StatusPointer).Qty
                                If (lrec.x < 3) And (game.Data.FOWOn) And Not (game.Data.UnitObj(game.TempCombat.UList(CounterUList(1, i)).UNr).Regime = game.Data.Turn) Then
                                    If lrec.x = 2 Then
                                        'need to randomize, otherwise just inits are always shown
                                        game.HandyFunctionsObj.RandomizeForUnit(game.TempCombat.UList(CounterUList(1, i)).UNr, StatusPointer)
                                        Dim ratio As Single = ((lrec.y) / (game.Data.RuleVar(56) - game.Data.RuleVar(55)))
                                        Dim extraR As Single = (1 - ratio) * 2
                                        Dim randomOff As Single = (Rnd() * extraR) + ratio
                                        LineQtyCurrent = CInt(Int(randomOff * LineQtyCurrent))
                                        If LineQtyCurrent < 1 Then LineQtyCurrent = 1
                                        Randomize()
                                    Else
                                        LineQtyCurrent = 0

                                    End If
                                End If
                                LineQtyCurrent -= lossesDone(k)
                                If LineQtyCurrent < 0 Then LineQtyCurrent = 0
                            End If

                            SFListWithArtCode = GetSfNrBitmap(StatusPointer, 1)

                            If LineQtyInit > 0 Then
                                If game.Data.RuleVar(492) > 0 Then
                                    If LineQtyInit > 0 Then
                                        Dim matrix As Drawing2D.Matrix = New Drawing2D.Matrix
                                        matrix.Scale(-1, 1)
                                        matrix.Translate(-(2 * XPosition + 34), 0)
                                        rg.Transform = matrix
                                        lonk = CType(BitmapStore.GetBitmap(SFListWithArtCode, 0), Bitmap)
                                        DrawMod.DrawWithArtCode(rg, lonk, 34, 17, game.Data.SFObj(StatusPointer).Type, game.Data.SFObj(StatusPointer).People, XPosition + 4, yHeight + 3, -1, -1)
                                        rg.ResetTransform()
                                        If LineQtyInit > 0 Then
                                            DrawBlockies(LineQtyInit, 0, Color.White, Color.White, rg, XPosition + 2, yHeight + 25, LineQtyCurrent)
                                        End If
                                        XPosition = XPosition - 23
                                    End If
                                Else
                                    If LineQtyInit > 0 Then
                                        lonk = CType(BitmapStore.GetBitmap(SFListWithArtCode, 0), Bitmap)
                                        DrawMod.DrawSimple(rg, lonk, XPosition - 10, yHeight)
                                    End If
                                    If LineQtyInit > 0 Then
                                        DrawBlockies(LineQtyInit, 0, Color.White, Color.White, rg, XPosition + 2, yHeight + 25, LineQtyCurrent)
                                    End If
                                    XPosition = XPosition - 23
                                End If
                            End If
                        End If
                    Next k

                ElseIf i <= AttackerCounter And i > AttackerKnownCounter And AddedUnknownAttackers = False Then

                    AddedUnknownAttackers = True

                    If game.TempCombat.InterceptFire = True Then
                        blah = "Intercept Fire from Unknown source"
                    ElseIf game.TempCombat.CombatType = 11 Then
                        blah = "Ambush from Unknown source"
                    Else
                        blah = "Fire from Unknown source"
                    End If

                    DrawMod.DrawTextColouredBradatro(rg, blah, game.BradatroFont4, 75, yHeight + 4, Color.FromArgb(255, 255, 255, 255), False)
                    Dim units_firing_in_list As New SimpleList

                    ' Attacker lines with IvisibleFromRound above 999 that did damage in the last
                    ' attack add their ILastAttackDone as weight under their type's reinforcement
                    ' type. Types without a reinforcement type (-1) are left out.
                    For k = 0 To game.TempCombat.ICounter
                        LineSfType = game.TempCombat.IList(k).IAttacker
                        If LineSfType = 1 AndAlso game.TempCombat.IList(k).IvisibleFromRound > 999 Then
                            LineQtyRetr = game.TempCombat.IList(k).ILastAttackDone
                            If LineQtyRetr > 0 Then
                                LineQtyKIA = game.TempCombat.IList(k).ISFType
                                LineQtyInit = game.Data.SFTypeObj(LineQtyKIA).ReinforcementType
                                If LineQtyInit > -1 Then units_firing_in_list.AddWeight(LineQtyInit, LineQtyRetr, 0, 0, 0, 0, 0, True, False, False)
                            End If
                        End If
                    Next

                    ' After ReverseSortHighSpeed, entry 0 is named as the source. With a single
                    ' entry (Counter = 0) the text says "It concerns"; with more entries it says
                    ' "It concerns mostly".
                    If units_firing_in_list.Counter > -1 Then
                        units_firing_in_list.ReverseSortHighSpeed(False)
                        LineSfType = units_firing_in_list.Id(0)
                        naam = game.Data.ReinfName(LineSfType)
                        If units_firing_in_list.Counter = 0 Then
                            blah = "It concerns '" & naam & "' fire."
                        Else
                            blah = "It concerns mostly '" & naam & "' fire."
                        End If
                        DrawMod.DrawTextColouredBradatro(rg, blah, game.BradatroFont4, 75, yHeight + 24, Color.FromArgb(255, 255, 255, 255), False)
                    End If

                End If

                ' The defender half mirrors the attacker half: the unit counter at x = 890, the
                ' badge at x = 928 with left-aligned text, and reversed gradients. Defenders add
                ' DESTROYED, HELD, DEF.INTCP and HOLDING to the states the attacker can show.
                If i <= DefenderKnownCounter Then
                    'defender

                    Dim lrec As Coordinate
                    If (game.Data.UnitObj(game.TempCombat.UList(CounterUList(0, i)).UNr).Regime = game.Data.Turn) Or (game.Data.Round < 1) Or Not (game.Data.FOWOn) Then
                        lrec.x = 3
                    Else
                        lrec = game.HandyFunctionsObj.GetReconMinusHide(game.TempCombat.UList(CounterUList(0, i)).UNr, game.Data.Turn, False)
                    End If

                    Dim attMiaPowRetr As Integer = 0 'Number of sub formations still standing
                    Dim defMiaPowRetr As Integer = 0 'Number of sub formations that capitulated
                    For k = 0 To game.TempCombat.ICounter
                        If game.TempCombat.IList(k).IUlistNr = CounterUList(0, i) Then
                            If game.TempCombat.IList(k).IKilled < 1 AndAlso (Not (game.TempCombat.IList(k).IBroken)) AndAlso (Not game.TempCombat.IList(k).ICapitulate) Then
                                attMiaPowRetr = attMiaPowRetr + 1
                            End If
                            If game.TempCombat.IList(k).ICapitulate Then
                                defMiaPowRetr = defMiaPowRetr + 1
                            End If
                        End If
                    Next
                    Dim XPosition As Integer = 890
                    If (game.Data.RuleVar(431) < 1) Then
                        lonk = CType(game.CustomBitmapObj.DrawUnit(AttackerList0(0, i), False, Nothing, 0, 0, False, -1, -1, -1, True, -1), Bitmap)
                        DrawMod.DrawSimple(rg, lonk, XPosition, yHeight)
                    Else
                        lonk = CType(game.CustomBitmapObj.DrawUnit(AttackerList0(0, i), False, Nothing, 0, 0, False, -1, -1, -1, False, -1), Bitmap)
                        DrawMod.DrawSimple(rg, lonk, XPosition, yHeight)
                    End If
                    XPosition = 928
                    If (game.Data.Product >= 6) And (game.TempCombat.UList(CounterUList(0, i)).URetreat > 0) And (attMiaPowRetr < 1) And (defMiaPowRetr > 0) Then
                        DrawMod.DrawBlockGradient(rg, XPosition, yHeight, 69, 37, Color.FromArgb(155, 255, 0, 0), Color.FromArgb(0, 255, 0, 0))
                        blah = "CAPITUL."
                        sizef = rg.MeasureString(blah, game.BradatroFont5)
                        DrawMod.DrawTextColoured(rg, blah, game.BradatroFont5, XPosition + 5, yHeight + 12 + Station, Color.FromArgb(255, 55, 0, 0))
                    ElseIf (game.TempCombat.UList(CounterUList(0, i)).URetreat > 0) And (game.TempCombat.UList(CounterUList(0, i)).URetreatMode = 1) And (game.TempCombat.UList(CounterUList(0, i)).URetreated < 1) Then
                        DrawMod.DrawBlockGradient(rg, XPosition, yHeight, 69, 37, Color.FromArgb(155, 175, 255, 0), Color.FromArgb(0, 175, 255, 0))
                        blah = "RTR-ING"
                        DrawMod.DrawTextColoured(rg, blah, game.BradatroFont5, XPosition + 5, yHeight + 12 + Station, Color.FromArgb(255, 75, 75, 0))
                    ElseIf (game.TempCombat.UList(CounterUList(0, i)).URetreat > 0) And (game.TempCombat.UList(CounterUList(0, i)).URetreatMode = 1) Then
                        DrawMod.DrawBlockGradient(rg, XPosition, yHeight, 69, 37, Color.FromArgb(155, 255, 255, 0), Color.FromArgb(0, 255, 255, 0))
                        blah = "RETR-ED"
                        DrawMod.DrawTextColoured(rg, blah, game.BradatroFont5, XPosition + 5, yHeight + 12 + Station, Color.FromArgb(255, 75, 75, 0))
                    ElseIf (game.TempCombat.UList(CounterUList(0, i)).URetreat > 0) And (game.TempCombat.UList(CounterUList(0, i)).URetreatMode >= 2) And (game.TempCombat.UList(CounterUList(0, i)).URetreatMode < 5) Then
                        DrawMod.DrawBlockGradient(rg, XPosition, yHeight, 69, 37, Color.FromArgb(155, 0, 0, 0), Color.FromArgb(0, 0, 0, 0))
                        blah = "OUT OF AP"
                        DrawMod.DrawTextColoured(rg, blah, game.BradatroFont5, XPosition + 5, yHeight + 12 + Station, Color.FromArgb(255, 180, 180, 180))
                    ElseIf (Not game.TempCombat.UList(CounterUList(0, i)).UBreaks) And (game.TempCombat.UList(CounterUList(0, i)).URetreat > 0) And (game.TempCombat.UList(CounterUList(0, i)).URetreatMode = 5) Then
                        DrawMod.DrawBlockGradient(rg, XPosition, yHeight, 69, 37, Color.FromArgb(155, 255, 128, 0), Color.FromArgb(0, 255, 128, 0))
                        blah = "PANICK."
                        DrawMod.DrawTextColoured(rg, blah, game.BradatroFont5, XPosition + 5, yHeight + 12 + Station, Color.FromArgb(255, 75, 50, 0))
                    ElseIf (game.TempCombat.UList(CounterUList(0, i)).UBreaks) Then
                        DrawMod.DrawBlockGradient(rg, XPosition, yHeight, 69, 37, Color.FromArgb(155, 255, 0, 0), Color.FromArgb(0, 255, 0, 0))
                        blah = "BROKEN"
                        DrawMod.DrawTextColoured(rg, blah, game.BradatroFont5, XPosition + 5, yHeight + 12 + Station, Color.FromArgb(255, 55, 0, 0))
                    ElseIf (game.TempCombat.UList(CounterUList(0, i)).UBreaks) And (game.TempCombat.UList(CounterUList(0, i)).URetreatMode = 5) Then
                        DrawMod.DrawBlockGradient(rg, XPosition, yHeight, 69, 37, Color.FromArgb(155, 175, 0, 0), Color.FromArgb(0, 175, 0, 0))
                        blah = "BROKEN"
                        DrawMod.DrawTextColoured(rg, blah, game.BradatroFont5, XPosition + 5, yHeight + 12 + Station, Color.FromArgb(255, 55, 0, 0))
                    ElseIf game.TempCombat.UList(CounterUList(0, i)).UDead = 1 Then
                        DrawMod.DrawBlockGradient(rg, XPosition, yHeight, 69, 37, Color.FromArgb(155, 175, 0, 0), Color.FromArgb(0, 175, 0, 0))
                        blah = "DESTROYED"
                        DrawMod.DrawTextColoured(rg, blah, game.BradatroFont5, XPosition + 5, yHeight + 12 + Station, Color.FromArgb(255, 55, 0, 0))
                    ElseIf game.TempCombat.BattleEnded > 0 Then
                        blah = "HELD"
                        DrawMod.DrawBlockGradient(rg, XPosition, yHeight, 69, 37, Color.FromArgb(155, 0, 255, 0), Color.FromArgb(0, 0, 255, 0))
                        DrawMod.DrawTextColoured(rg, blah, game.BradatroFont5, XPosition + 5, yHeight + 12 + Station, Color.FromArgb(255, 255, 255, 255))
                    Else
                        If game.TempCombat.UList(CounterUList(0, i)).UDefIntercept Then
                            blah = "DEF.INTCP"
                        Else
                            blah = "HOLDING"
                        End If
                        DrawMod.DrawBlockGradient(rg, XPosition, yHeight, 69, 37, Color.FromArgb(155, 128, 128, 128), Color.FromArgb(0, 128, 128, 128))
                        DrawMod.DrawTextColoured(rg, blah, game.BradatroFont5, XPosition + 5, yHeight + 12 + Station, Color.FromArgb(255, 180, 180, 180))
                    End If

                    ' The dice sit inside the defender badge: the unit's own die at XPosition + 5,
                    ' then the battle-wide defender die 20 pixels to its right.
                    If game.Data.UncertaintyOn Then
                        DrawMod.DrawBlock(rg, XPosition + 5, yHeight + 15, 16, 2, 60, 60, 30, 255)
                        DrawMod.DrawBlock(rg, XPosition + 5, yHeight + 17, 16, 16, 120, 120, 60, 255)
                        blah = game.TempCombat.UList(CounterUList(0, i)).UDice.ToString
                        DrawMod.DrawTextColouredBradatroCenter(rg, blah, game.BradatroFont4, XPosition + 5 + 8, yHeight + 16, Color.FromArgb(255, 255, 255, 255), False)
                        AddMouse(New Rectangle(XPosition + 5, yHeight + 17, 16, 16), "Unit's die roll", "This 'loaded' dice has been rolled only for this unit.", -1, -1)

                        DrawMod.DrawBlock(rg, XPosition + 5 + 20, yHeight + 15, 16, 2, 20, 60, 20, 255)
                        DrawMod.DrawBlock(rg, XPosition + 5 + 20, yHeight + 17, 16, 16, 50, 120, 50, 255)
                        blah = game.TempCombat.DefenderDice.ToString
                        DrawMod.DrawTextColouredBradatroCenter(rg, blah, game.BradatroFont4, XPosition + 5 + 20 + 8, yHeight + 16, Color.FromArgb(255, 255, 255, 255), False)
                        AddMouse(New Rectangle(XPosition + 5 + 20, yHeight + 17, 16, 16), "Defender's die roll", "This dice has been rolled only for this battle.", -1, -1)
                    End If

                    ' The defender losses block starts at x = 695 and moves 23 right for each
                    ' drawn slot. In this block LineQtyInit holds the retreated count and
                    ' LineQtyRetr holds the killed count.
                    XPosition = 700 - 2

                    Dim lossesDone(0 To 99) As Integer

                    DrawMod.DrawBlock(rg, XPosition, yHeight, 190, 36, 0, 0, 0, 100)
                    XPosition = 700 - 5
                    'defender list
                    For k = 0 To 7
                        If SfTypesInList0(0, i, k) > -1 Then

                            StatusPointer = SfTypesInList0(0, i, k)
                            LineQtyInit = SfTypesInList1(0, i, k, 1)
                            LineQtyRetr = SfTypesInList1(0, i, k, 2)
                            LineQtyKIA = -1
                            If game.Data.Product = 6 Then
                                LineQtyKIA = game.Data.SFObj(StatusPointer).Qty
                                If (lrec.x < 3) And (game.Data.FOWOn) And Not (game.Data.UnitObj(game.TempCombat.UList(CounterUList(0, i)).UNr).Regime = game.Data.Turn) Then
                                    If lrec.x = 2 Then
                                        'need to randomize, otherwise just inits are always shown
                                        game.HandyFunctionsObj.RandomizeForUnit(game.TempCombat.UList(CounterUList(0, i)).UNr, StatusPointer)
                                        Dim ratio As Single = ((lrec.y) / (game.Data.RuleVar(56) - game.Data.RuleVar(55)))
                                        Dim extraR As Single = (1 - ratio) * 2
                                        Dim randomOff As Single = (Rnd() * extraR) + ratio
                                        LineQtyKIA = CInt(Int(randomOff * LineQtyKIA))
                                        If LineQtyKIA < 1 Then LineQtyKIA = 1
                                        Randomize()
                                    Else
                                        LineQtyKIA = 0
                                    End If
                                End If
                            End If
                            LineQtyKIA = -1

                            SFListWithArtCode = GetSfNrBitmap(StatusPointer, 0)

                            ' When RuleVar(492) is positive, the defender art is drawn unmirrored.
                            ' Otherwise x' = 2*XPosition + 42 - x mirrors the plain symbol about x
                            ' = XPosition + 21. The transform is set only after a slot is known to
                            ' have losses, and it is reset before the numbers are drawn so that
                            ' they do not appear reversed.
                            If game.Data.RuleVar(492) > 0 Then
                                If LineQtyInit + LineQtyRetr > 0 Then
                                    lossesDone(k) += LineQtyInit + LineQtyRetr

                                    lonk = CType(BitmapStore.GetBitmap(SFListWithArtCode, 0), Bitmap)
                                    DrawMod.DrawWithArtCode(rg, lonk, 34, 17, game.Data.SFObj(StatusPointer).Type, game.Data.SFObj(StatusPointer).People, XPosition + 1, yHeight + 3, -1, -1)

                                    If LineQtyInit + LineQtyRetr > 0 Then
                                        DrawBlockies(LineQtyInit, LineQtyRetr, Color.FromArgb(255, 255, 255, 255), Color.FromArgb(255, 255, 0, 0), rg, XPosition + 10, yHeight + 25, LineQtyKIA)
                                    End If
                                    XPosition = XPosition + 23

                                End If
                            Else
                                Dim matrix As Drawing2D.Matrix = New Drawing2D.Matrix
                                matrix.Scale(-1, 1)
                                matrix.Translate(-(2 * XPosition + 42), 0)
                                If LineQtyInit + LineQtyRetr > 0 Then
                                    lossesDone(k) += LineQtyInit + LineQtyRetr
                                    rg.Transform = matrix
                                    If LineQtyInit + LineQtyRetr > 0 Then
                                        lonk = CType(BitmapStore.GetBitmap(SFListWithArtCode, 0), Bitmap)
                                        DrawMod.DrawSimple(rg, lonk, XPosition, yHeight)
                                    End If
                                    rg.ResetTransform()
                                    If LineQtyInit + LineQtyRetr > 0 Then
                                        DrawBlockies(LineQtyInit, LineQtyRetr, Color.FromArgb(255, 255, 255, 255), Color.FromArgb(255, 255, 0, 0), rg, XPosition + 10, yHeight + 25, LineQtyKIA)
                                    End If
                                    XPosition = XPosition + 23
                                End If
                            End If
                        End If
                    Next k

                    ' The defender front block starts at x = 510 and moves right. LineQtyRetr is
                    ' fixed at 0, so only the front count decides whether a slot is drawn.
                    XPosition = 510
                    DrawMod.DrawBlock(rg, XPosition - 7, yHeight, 194, 36, 0, 0, 0, 50)

                    For k = 0 To 7
                        If SfTypesInList0(0, i, k) > -1 Then

                            StatusPointer = SfTypesInList0(0, i, k)
                            LineQtyInit = SfTypesInList1(0, i, k, 0)
                            LineQtyRetr = 0
                            LineQtyKIA = -1
                            If game.Data.Product = 6 Then
                                LineQtyKIA = game.Data.SFObj(StatusPointer).Qty
                                If (lrec.x < 3) And (game.Data.FOWOn) And Not (game.Data.UnitObj(game.TempCombat.UList(CounterUList(0, i)).UNr).Regime = game.Data.Turn) Then
                                    If lrec.x = 2 Then
                                        'need to randomize, otherwise just inits are always shown
                                        game.HandyFunctionsObj.RandomizeForUnit(game.TempCombat.UList(CounterUList(0, i)).UNr, StatusPointer)
                                        Dim ratio As Single = ((lrec.y) / (game.Data.RuleVar(56) - game.Data.RuleVar(55)))
                                        Dim extraR As Single = (1 - ratio) * 2
                                        Dim randomOff As Single = (Rnd() * extraR) + ratio
                                        LineQtyKIA = CInt(Int(randomOff * LineQtyKIA))
                                        If LineQtyKIA < 1 Then LineQtyKIA = 1
                                        Randomize()
                                    Else
                                        LineQtyKIA = 0
                                    End If
                                End If
                                ' As on the attacker side, the Product 6 estimate minus the losses
                                ' already drawn, floored at 0, becomes the padding target for the
                                ' front count.
                                LineQtyKIA -= lossesDone(k)
                                If LineQtyKIA < 0 Then LineQtyKIA = 0
                            End If

                            SFListWithArtCode = GetSfNrBitmap(StatusPointer, 0)

                            If game.Data.RuleVar(492) > 0 Then
                                If LineQtyInit + LineQtyRetr > 0 Then
                                    lonk = CType(BitmapStore.GetBitmap(SFListWithArtCode, 0), Bitmap)
                                    DrawMod.DrawWithArtCode(rg, lonk, 34, 17, game.Data.SFObj(StatusPointer).Type, game.Data.SFObj(StatusPointer).People, XPosition + 1, yHeight + 3, -1, -1)
                                    DrawBlockies(LineQtyInit, 0, Color.FromArgb(255, 255, 255, 255), Color.FromArgb(255, 255, 0, 0), rg, XPosition + 10, yHeight + 25, LineQtyKIA)
                                    XPosition = XPosition + 23

                                End If
                            Else
                                Dim matrix As Drawing2D.Matrix = New Drawing2D.Matrix
                                matrix.Scale(-1, 1)
                                ' x' = 2*XPosition + 35 - x mirrors the symbol about x = XPosition
                                ' + 17.5.
                                matrix.Translate(-(2 * XPosition + 35), 0)
                                If LineQtyInit + LineQtyRetr > 0 Then
                                    rg.Transform = matrix
                                    If LineQtyInit > 0 Then
                                        lonk = CType(BitmapStore.GetBitmap(SFListWithArtCode, 0), Bitmap)
                                        DrawMod.DrawSimple(rg, lonk, XPosition, yHeight)
                                    End If
                                    rg.ResetTransform()
                                    If LineQtyInit > 0 Then
                                        DrawBlockies(LineQtyInit, 0, Color.White, Color.White, rg, XPosition + 2, yHeight + 25, LineQtyKIA)
                                    End If
                                    XPosition = XPosition + 23

                                End If
                            End If
                        End If
                    Next k


                ElseIf i <= DefenderCounter And i > DefenderKnownCounter And AddedUnknownDefenders = False Then

                    Dim XPosition As Integer = 700
                    AddedUnknownDefenders = True

                    If game.TempCombat.UList(CounterUList(0, i)).USupportInterceptFire Then
                        blah = "Supporting Intercept Fire from Unknown source"
                    Else
                        blah = "Fire from Unknown source"
                    End If
                    DrawMod.DrawTextColouredBradatro(rg, blah, game.BradatroFont4, XPosition + 5, yHeight + 4, Color.FromArgb(255, 255, 255, 255), False)
                    Dim attacker_firing_in_list As New SimpleList

                    For k = 0 To game.TempCombat.ICounter
                        LineSfType = game.TempCombat.IList(k).IAttacker
                        If LineSfType = 0 AndAlso game.TempCombat.IList(k).IvisibleFromRound > 999 Then
                            LineQtyRetr = game.TempCombat.IList(k).ILastAttackDone
                            If LineQtyRetr > 0 Then
                                LineQtyKIA = game.TempCombat.IList(k).ISFType
                                LineQtyInit = game.Data.SFTypeObj(LineQtyKIA).ReinforcementType
                                If LineQtyInit > -1 Then attacker_firing_in_list.AddWeight(LineQtyInit, LineQtyRetr, 0, 0, 0, 0, 0, True, False, False)
                            End If
                        End If
                    Next

                    If attacker_firing_in_list.Counter > -1 Then
                        attacker_firing_in_list.ReverseSortHighSpeed(False)
                        LineSfType = attacker_firing_in_list.Id(0)
                        naam = game.Data.ReinfName(LineSfType)
                        If attacker_firing_in_list.Counter = 0 Then
                            blah = "It concerns '" & naam & "' fire."
                        Else
                            blah = "It concerns mostly '" & naam & "' fire."
                        End If
                        DrawMod.DrawTextColouredBradatro(rg, blah, game.BradatroFont4, XPosition + 5, yHeight + 24, Color.FromArgb(255, 255, 255, 255), False)
                    End If
                End If

            Next
            ' A separator line above the button row, 50 pixels up from the bottom edge.
            DrawMod.DrawBlock(rg, 335, Hn - 50, 350, 2, game.BradatroCol4.R, game.BradatroCol4.G, game.BradatroCol4.B, game.BradatroCol4.A)

        Else
            'LINES
            blah = "ATTACKER TOTALS"
            ' Textual mode builds one fixed-width string for a monospaced font. "KIA/WIA/" is
            ' padded so that it sits above the MIA/POW column and forms a two-line header. Each
            ' cell is padded to its column width (35, 10, 9, 8, 9 and 6 characters), and the
            ' padding never goes below 0.
            blah = blah & Space(39) & "KIA/WIA/"
            blah = blah & vbCrLf

            'attacker totals
            blah2 = "SUBFORMATIONTYPE"
            i = 35 - Len(blah2)
            If 0 > i Then
                i = 0
            End If
            blah = blah & blah2 & Space(i)
            blah2 = "INITIAL"
            i = 10 - Len(blah2)
            If 0 > i Then
                i = 0
            End If
            blah = blah & blah2 & Space(i)
            blah2 = "@FRONT"
            i = 9 - Len(blah2)
            If 0 > i Then
                i = 0
            End If
            blah = blah & blah2 & Space(i)
            blah2 = "MIA/POW"
            i = 8 - Len(blah2)
            If 0 > i Then
                i = 0
            End If
            blah = blah & blah2 & Space(i)
            blah2 = "RETREAT"
            i = 9 - Len(blah2)
            If 0 > i Then
                i = 0
            End If
            blah = blah & blah2 & Space(i)
            blah2 = "ALIVE"
            i = 6 - Len(blah2)
            If 0 > i Then
                i = 0
            End If
            blah = blah & blah2 & Space(i)

            blah = blah & vbCrLf
            Dim RepCounterA As Integer = 0
            Dim RepCounterD As Integer = 0
            ' One row per subformation type that has any front, KIA or retreat count for the
            ' attacker. Counts are multiplied by the type's Ratio when that is positive. Example:
            ' Ratio 10 with 3 at the front, 1 KIA and 0 retreated gives INITIAL 40, @FRONT 30,
            ' MIA/POW 10, RETREAT 0, ALIVE 30.
            For i = 0 To game.Data.SFTypeCounter
                X = 1
                If game.Data.SFTypeObj(i).Ratio > 0 Then
                    X = game.Data.SFTypeObj(i).Ratio
                End If
                If SfTypeQtyFront(i, 1) > 0 Or SfTypeQtyKIA(i, 1) > 0 Or SfTypeQtyRetr(i, 1) > 0 Then
                    blah2 = game.Data.SFTypeObj(i).Name 'name attacking formation
                    RepCounterA = RepCounterA + 1
                    ' Names are cut to 29 characters, so at least six spaces always separate them
                    ' from the next column.
                    If Len(blah2) > 29 Then
                        blah2 = Left(blah2, 29)
                    End If
                    j = 35 - Len(blah2)
                    If 0 > j Then
                        j = 0
                    End If
                    blah = blah & blah2 & Space(j)
                    'calculate miapowretr
                    Dim attMiaPowRetr As Integer = 0
                    ' For Product 6, estimated attacker strength not matched by seen lines is
                    ' added to initial, front and alive. The estimates read here are the
                    ' attacker's (index 1).
                    If game.Data.Product = 6 Then
                        ' Example: an estimate of 6 against 4 seen lines adds 2 to INITIAL, @FRONT
                        ' and ALIVE (times Ratio), but not to KIA or RETREAT.
                        If SfTypeQtyEstimated(i, 1) > SfTypeQtyFront(i, 1) + SfTypeQtyKIA(i, 1) + SfTypeQtyRetr(i, 1) Then
                            attMiaPowRetr = SfTypeQtyEstimated(i, 1) - (SfTypeQtyFront(i, 1) + SfTypeQtyKIA(i, 1) + SfTypeQtyRetr(i, 1))
                        End If
                    End If
                    blah2 = Trim(Str(X * (attMiaPowRetr + SfTypeQtyFront(i, 1) + SfTypeQtyKIA(i, 1) + SfTypeQtyRetr(i, 1)))) 'initial
                    j = 10 - Len(blah2)
                    If 0 > j Then
                        j = 0
                    End If
                    blah = blah & blah2 & Space(j)
                    'at front
                    blah2 = Trim(Str(X * (attMiaPowRetr + SfTypeQtyFront(i, 1)))) 'front
                    j = 9 - Len(blah2)
                    If 0 > j Then
                        j = 0
                    End If
                    blah = blah & blah2 & Space(j)
                    'kia/wia/mia/pow
                    blah2 = Trim(Str(X * SfTypeQtyKIA(i, 1))) 'kia/wia/mia/pow
                    j = 8 - Len(blah2)
                    If 0 > j Then
                        j = 0
                    End If
                    blah = blah & blah2 & Space(j)
                    'retreat
                    blah2 = Trim(Str(X * SfTypeQtyRetr(i, 1))) 'retreat
                    j = 9 - Len(blah2)
                    If 0 > j Then
                        j = 0
                    End If
                    blah = blah & blah2 & Space(j)
                    'remaining
                    blah2 = Trim(Str(X * (attMiaPowRetr + SfTypeQtyRetr(i, 1) + SfTypeQtyFront(i, 1)))) 'alive
                    j = 6 - Len(blah2)
                    If 0 > j Then
                        j = 0
                    End If
                    blah = blah & blah2 & Space(j)
                    blah = blah & vbCrLf
                End If
            Next

            'DEFENDER TOTALS
            blah = blah & vbCrLf
            blah = blah & "DEFENDERS TOTALS"
            blah = blah & Space(38) & "KIA/WIA/"
            blah = blah & vbCrLf

            'defender totals
            blah2 = "SUBFORMATIONTYPE"
            i = 35 - Len(blah2)
            If 0 > i Then
                i = 0
            End If
            blah = blah & blah2 & Space(i)
            blah2 = "INITIAL"
            i = 10 - Len(blah2)
            If 0 > i Then
                i = 0
            End If
            blah = blah & blah2 & Space(i)
            blah2 = "@FRONT"
            i = 9 - Len(blah2)
            If 0 > i Then
                i = 0
            End If
            blah = blah & blah2 & Space(i)
            blah2 = "MIA/POW"
            i = 8 - Len(blah2)
            If 0 > i Then
                i = 0
            End If
            blah = blah & blah2 & Space(i)
            blah2 = "RETREAT"
            i = 9 - Len(blah2)
            If 0 > i Then
                i = 0
            End If
            blah = blah & blah2 & Space(i)
            blah2 = "ALIVE"
            i = 6 - Len(blah2)
            If 0 > i Then
                i = 0
            End If
            blah = blah & blah2 & Space(i)


            blah = blah & vbCrLf
            ' The defender rows repeat the attacker rules using side index 0, including the
            ' estimate padding for Product 6.
            For i = 0 To game.Data.SFTypeCounter
                X = 1
                If game.Data.SFTypeObj(i).Ratio > 0 Then
                    X = game.Data.SFTypeObj(i).Ratio
                End If
                If SfTypeQtyFront(i, 0) > 0 Or SfTypeQtyKIA(i, 0) > 0 Or SfTypeQtyRetr(i, 0) > 0 Then
                    blah2 = game.Data.SFTypeObj(i).Name 'name defending formation
                    If Len(blah2) > 29 Then
                        blah2 = Left(blah2, 29)
                    End If
                    j = 35 - Len(blah2)
                    If 0 > j Then
                        j = 0
                    End If
                    blah = blah & blah2 & Space(j)
                    RepCounterD = RepCounterD + 1
                    'calculate miapowretr
                    Dim attMiaPowRetr As Integer = 0
                    If game.Data.Product = 6 Then
                        If SfTypeQtyEstimated(i, 0) > SfTypeQtyFront(i, 0) + SfTypeQtyKIA(i, 0) + SfTypeQtyRetr(i, 0) Then
                            attMiaPowRetr = SfTypeQtyEstimated(i, 0) - (SfTypeQtyFront(i, 0) + SfTypeQtyKIA(i, 0) + SfTypeQtyRetr(i, 0))
                        End If
                    End If
                    blah2 = Trim(Str(X * (attMiaPowRetr + SfTypeQtyFront(i, 0) + SfTypeQtyKIA(i, 0) + SfTypeQtyRetr(i, 0)))) 'initial
                    j = 10 - Len(blah2)
                    If 0 > j Then
                        j = 0
                    End If
                    blah = blah & blah2 & Space(j)
                    'at front
                    blah2 = Trim(Str(X * (attMiaPowRetr + SfTypeQtyFront(i, 0)))) 'front
                    j = 9 - Len(blah2)
                    If 0 > j Then
                        j = 0
                    End If
                    blah = blah & blah2 & Space(j)
                    'kia/wia/mia/pow
                    blah2 = Trim(Str(X * SfTypeQtyKIA(i, 0))) 'kia/wia/mia/pow
                    j = 8 - Len(blah2)
                    If 0 > j Then
                        j = 0
                    End If
                    blah = blah & blah2 & Space(j)
                    'retreat
                    blah2 = Trim(Str(X * SfTypeQtyRetr(i, 0))) 'retreat
                    j = 9 - Len(blah2)
                    If 0 > j Then
                        j = 0
                    End If
                    blah = blah & blah2 & Space(j)
                    'remaining
                    blah2 = Trim(Str(X * (attMiaPowRetr + SfTypeQtyRetr(i, 0) + SfTypeQtyFront(i, 0)))) 'alive
                    j = 6 - Len(blah2)
                    If 0 > j Then
                        j = 0
                    End If
                    blah = blah & blah2 & Space(j)
                    blah = blah & vbCrLf
                End If
            Next
            'MOREPOWPTSSECTION
            blah = blah & vbCrLf
            blah = blah & vbCrLf
            blah2 = "ATTACKER"
            i = 10 - Len(blah2)
            If 0 > i Then
                i = 0
            End If
            blah = blah & Space(20) & blah2 & Space(i)
            blah2 = "DEFENDER"
            i = 10 - Len(blah2)
            If 0 > i Then
                i = 0
            End If
            blah = blah & Space(20) & blah2 & Space(i + 50)

            blah = blah & vbCrLf
            blah2 = "STAT"
            i = 20 - Len(blah2)
            If 0 > i Then
                i = 0
            End If
            blah = blah & blah2 & Space(i)
            blah2 = "INITIAL"
            i = 10 - Len(blah2)
            If 0 > i Then
                i = 0
            End If
            blah = blah & blah2 & Space(i)
            blah2 = "CURRENT"
            i = 20 - Len(blah2)
            If 0 > i Then
                i = 0
            End If
            blah = blah & blah2 & Space(i)
            blah2 = "INITIAL"
            i = 10 - Len(blah2)
            If 0 > i Then
                i = 0
            End If
            blah = blah & blah2 & Space(i)
            blah2 = "CURRENT"
            i = 10 - Len(blah2)
            If 0 > i Then
                i = 0
            End If
            blah = blah & blah2 & Space(i)
            blah = blah & vbCrLf
            blah2 = "Readiness"
            If Len(blah2) > 29 Then
                blah2 = Left(blah2, 29)
            End If
            i = 20 - Len(blah2)
            If 0 > i Then
                i = 0
            End If
            blah = blah & blah2 & Space(i)
            blah2 = Trim(Str(StartRdn(1)))
            j = 10 - Len(blah2)
            If 0 > j Then
                j = 0
            End If
            If RepCounterA < 1 Then
                blah2 = "?"
            End If
            blah = blah & blah2 & Space(j)
            blah2 = Trim(Str(TotalSfQtyInit(1)))
            j = 20 - Len(blah2)
            If 0 > j Then
                j = 0
            End If
            If RepCounterA < 1 Then
                blah2 = "?"
            End If
            blah = blah & blah2 & Space(j)
            blah2 = Trim(Str(StartRdn(0)))
            j = 10 - Len(blah2)
            If 0 > j Then
                j = 0
            End If
            If RepCounterD < 1 Then
                blah2 = "?"
            End If
            If StartRdn(0) = 0 And StartMor(0) = 0 And StartEntr(0) = 0 And StartXp(0) = 0 Then
                blah2 = "?"
            End If
            blah = blah & blah2 & Space(j)
            blah2 = Trim(Str(TotalSfQtyInit(0)))
            j = 10 - Len(blah2)
            If 0 > j Then
                j = 0
            End If
            If RepCounterD < 1 Then
                blah2 = "?"
            End If
            blah = blah & blah2 & Space(j)
            blah = blah & vbCrLf
            blah2 = "Experience"
            If Len(blah2) > 29 Then
                blah2 = Left(blah2, 29)
            End If
            i = 20 - Len(blah2)
            If 0 > i Then
                i = 0
            End If
            blah = blah & blah2 & Space(i)
            blah2 = Trim(Str(StartXp(1)))
            j = 10 - Len(blah2)
            If 0 > j Then
                j = 0
            End If
            If RepCounterA < 1 Then
                blah2 = "?"
            End If
            blah = blah & blah2 & Space(j)
            blah2 = Trim(Str(TotalSfQtyKIA(1)))
            j = 20 - Len(blah2)
            If 0 > j Then
                j = 0
            End If
            If RepCounterA < 1 Then
                blah2 = "?"
            End If
            blah = blah & blah2 & Space(j)
            blah2 = Trim(Str(StartXp(0)))
            j = 10 - Len(blah2)
            If 0 > j Then
                j = 0
            End If
            If RepCounterD < 1 Then
                blah2 = "?"
            End If
            If StartRdn(0) = 0 And StartMor(0) = 0 And StartEntr(0) = 0 And StartXp(0) = 0 Then
                blah2 = "?"
            End If
            blah = blah & blah2 & Space(j)
            blah2 = Trim(Str(TotalSfQtyKIA(0)))
            j = 10 - Len(blah2)
            If 0 > j Then
                j = 0
            End If
            If RepCounterD < 1 Then
                blah2 = "?"
            End If
            blah = blah & blah2 & Space(j)
            blah = blah & vbCrLf
            blah2 = "Morale"
            If Len(blah2) > 29 Then
                blah2 = Left(blah2, 29)
            End If
            i = 20 - Len(blah2)
            If 0 > i Then
                i = 0
            End If
            blah = blah & blah2 & Space(i)
            blah2 = Trim(Str(StartMor(1)))
            j = 10 - Len(blah2)
            If 0 > j Then
                j = 0
            End If
            If RepCounterA < 1 Then
                blah2 = "?"
            End If
            blah = blah & blah2 & Space(j)
            blah2 = Trim(Str(TotalSfQtyRetr(1)))
            j = 20 - Len(blah2)
            If 0 > j Then
                j = 0
            End If
            If RepCounterA < 1 Then
                blah2 = "?"
            End If
            blah = blah & blah2 & Space(j)
            blah2 = Trim(Str(StartMor(0)))
            j = 10 - Len(blah2)
            If 0 > j Then
                j = 0
            End If
            If RepCounterD < 1 Then
                blah2 = "?"
            End If
            If StartRdn(0) = 0 And StartMor(0) = 0 And StartEntr(0) = 0 And StartXp(0) = 0 Then
                blah2 = "?"
            End If
            blah = blah & blah2 & Space(j)
            blah2 = Trim(Str(TotalSfQtyRetr(0)))
            j = 10 - Len(blah2)
            If 0 > j Then
                j = 0
            End If
            If RepCounterD < 1 Then
                blah2 = "?"
            End If
            blah = blah & blah2 & Space(j)
            blah = blah & vbCrLf
            blah2 = "Entrenchment"
            If Len(blah2) > 29 Then
                blah2 = Left(blah2, 29)
            End If
            i = 20 - Len(blah2)
            If 0 > i Then
                i = 0
            End If
            blah = blah & blah2 & Space(i)
            blah2 = Trim(Str(StartEntr(1)))
            j = 10 - Len(blah2)
            If 0 > j Then
                j = 0
            End If
            If RepCounterA < 1 Then
                blah2 = "?"
            End If
            blah = blah & blah2 & Space(j)
            blah2 = Trim(Str(TotalSfQtyMiaPow(1)))
            j = 20 - Len(blah2)
            If 0 > j Then
                j = 0
            End If
            If RepCounterA < 1 Then
                blah2 = "?"
            End If
            blah = blah & blah2 & Space(j)
            blah2 = Trim(Str(StartEntr(0)))
            j = 10 - Len(blah2)
            If 0 > j Then
                j = 0
            End If
            If RepCounterD < 1 Then
                blah2 = "?"
            End If
            If StartRdn(0) = 0 And StartMor(0) = 0 And StartEntr(0) = 0 And StartXp(0) = 0 Then
                blah2 = "?"
            End If
            blah = blah & blah2 & Space(j)
            blah2 = Trim(Str(TotalSfQtyMiaPow(0)))
            j = 10 - Len(blah2)
            If 0 > j Then
                j = 0
            End If
            If RepCounterD < 1 Then
                blah2 = "?"
            End If
            blah = blah & blah2 & Space(j)
            blah = blah & vbCrLf

            blah = blah & vbCrLf
            ' The table is wrapped in the element markup that DynamicArea reads: a text element at
            ' 20,0 sized 800 by 500, a courier font at size 12 and a line height of 14.
            blah = "[element][type]text[/type][pos]20,0,800,500,1[/pos][fontname]courier.ttf[/fontname][fontsize]12[/fontsize][text]" & blah & "[/text][lineheight]14[/lineheight][color]0,0,0,255][/color][/element]"

            ' In quick intercept mode the table area is not created, because the window closes by
            ' itself from handleTimer.
            If resolveId = 0 And Not (game.TempCombat.InterceptFire And game.EditObj.quickInterceptCombat) Then
                resolveId = AddSubPart(New DynamicArea(game, 850, 540, blah, OwnBitmap, 85, 130, False, False, True), 85, 130, 850, 540, 0)
            End If
        End If

        ' No buttons are added in quick intercept mode. After the battle ends there are OK, DETAIL
        ' and a mode toggle labelled with the mode it switches to. While the battle runs, NEXT
        ' ROUND and AUTOPLAY appear only when neither autoplay nor AutoCombat is advancing rounds
        ' through the timer.
        If Not (game.TempCombat.InterceptFire And game.EditObj.quickInterceptCombat) Then

            If (game.TempCombat.BattleEnded > 0) Then

                okid = AddSubPart(New TextButtonPartClass("OK", 100, "Click to return to main screen." & vbCrLf & "Or press SPACE/ESC instead.", OwnBitmap, 580, Hn - 40, False, False, 20, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0), 580, Hn - 40, 100, 20, 1)
                detailid = AddSubPart(New TextButtonPartClass("DETAIL", 100, "Click to get deepest detail level.", OwnBitmap, 460, Hn - 40, False, False, 20, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0), 460, Hn - 40, 100, 20, 1)
                If showdetail = 0 Then
                    typeid = AddSubPart(New TextButtonPartClass("TEXTUAL", 100, "Click to switch to a numerical combat overview.", OwnBitmap, 340, Hn - 40, False, False, 20, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0), 340, Hn - 40, 100, 20, 1)
                Else
                    typeid = AddSubPart(New TextButtonPartClass("GRAPHIC", 100, "Click to switch to a graphical combat overview.", OwnBitmap, 340, Hn - 40, False, False, 20, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0), 340, Hn - 40, 100, 20, 1)
                End If
            ElseIf Not (playBattle) And Not (game.EditObj.AutoCombat) Then
                roundId = AddSubPart(New TextButtonPartClass("NEXT ROUND", 200, "Click to initiate next Combat Round." & vbCrLf & "Or press SPACE instead.", OwnBitmap, 290, Hn - 40, False, False, 20, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0), 290, Hn - 40, 200, 20, 1)
                playId = AddSubPart(New TextButtonPartClass("AUTOPLAY", 200, "Click to resolve the battle." & vbCrLf & "Or press ESC instead.", OwnBitmap, 510, Hn - 40, False, False, 20, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0), 510, Hn - 40, 200, 20, 1)

            End If
        End If

        blah2 = game.EditObj.CombatOneSentence
        ' A Nothing value is turned into "" so the Length check below cannot fail on Nothing.
        If IsNothing(game.EditObj.CombatOneSentenceCustom) Then
            game.EditObj.CombatOneSentenceCustom = ""
        End If
        If game.EditObj.CombatOneSentenceCustom.Length > 0 Then
            blah2 = blah2 & " " & game.EditObj.CombatOneSentenceCustom
        Else
            blah2 = game.EditObj.CombatOneSentenceCustom
        End If
        ' The summary text area is added only for text longer than one character. It sits in the
        ' top-right corner, 290 pixels wide at x = 696.
        If blah2.Length > 1 Then
            TAid = AddSubPart(New TextAreaClass2(game, 290, 3, game.BradatroFont5, blah2, 15, OwnBitmap, 696, 0, False, False, 0, False, 0, 0, 0, 0, True, False, False, True, False), 696, 0, 290, 60, 0)
        End If
        rg.Dispose()


    End Sub

    ''' <summary>
    ''' Draws side-by-side quantities qty1 (col1) and qty2 (col2) at x, y. With CombatNumbers on it
    ''' draws boxed numbers; otherwise it draws small blocks. When estQty is positive and larger
    ''' than qty1 + qty2, qty1 is raised to cover the difference. This padding happens only in
    ''' numbers mode.
    ''' </summary>
    Public Sub DrawBlockies(ByVal qty1 As Integer, ByVal qty2 As Integer, ByVal col1 As Color, ByVal col2 As Color, ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, Optional ByVal estQty As Integer = -1)

        If game.EditObj.CombatNumbers Then

            Dim blah As String
            Dim sizef As New SizeF
            Dim textwidth As Integer = 0
            Dim xAddFix As Integer
            Dim Station As Integer = 0
            If qty1 > 0 Then
                blah = Trim(Str(qty1))
                sizef = g.MeasureString(blah, game.BradatroFont11)
                textwidth = CInt(textwidth + sizef.Width)
            End If
            If qty2 > 0 Then
                blah = Trim(Str(qty2))
                sizef = g.MeasureString(blah, game.BradatroFont11)
                textwidth = CInt(textwidth + sizef.Width)
            End If
            ' Narrow numbers are centred in a 20-pixel slot. Example: a total width of 8 gives an
            ' offset of CInt(6) = 6.
            If textwidth < 20 Then
                xAddFix = CInt((20 - textwidth) / 2)
            End If
            x = x + xAddFix

            If estQty > 0 And qty1 + qty2 < estQty Then
                qty1 = qty1 + estQty - (qty1 + qty2)
            End If
            If qty1 > 0 Then
                blah = Trim(Str(qty1))
                sizef = g.MeasureString(blah, game.BradatroFont11)
                ' The width is measured with BradatroFont11, but the text is drawn with
                ' BradatroFont11b. The second box starts 2 pixels after the first box's measured
                ' width.
                DrawMod.DrawTextColouredBradatro(g, blah, game.BradatroFont11b, x - 1, y - 1, col1, False)
                DrawMod.DrawRectangle(g, x - 1, y - 1, CInt(sizef.Width + 1), CInt(sizef.Height + 0), col1.R, col1.G, col1.B, col1.A, 1)
                Station = CInt(Station + 2 + sizef.Width)
            End If

            If qty2 > 0 Then
                blah = Trim(Str(qty2))
                sizef = g.MeasureString(blah, game.BradatroFont11)
                DrawMod.DrawTextColouredBradatro(g, blah, game.BradatroFont11b, x + Station - 1, y - 1, col2, False)
                DrawMod.DrawRectangle(g, x + Station - 1, y - 1, CInt(sizef.Width + 1), CInt(sizef.Height + 0), col2.R, col2.G, col2.B, col2.A, 1)
            End If

            Exit Sub
        End If

        Dim blocksize(0 To 99) As Integer
        Dim blocktype(0 To 99) As Integer
        Dim blockcounter As Integer = -1
        Dim changeline As Integer
        Dim xcounter As Integer
        Dim ycounter As Integer
        Dim minnimum As Integer
        Dim x_current_minis As Integer
        Dim first_type As Integer
        Dim i As Integer

        ' Each quantity is capped at 100, so the block list below stays well inside its 100
        ' entries.
        If qty1 >= 100 Then
            qty1 = 100
        End If
        If qty2 >= 100 Then
            qty2 = 100
        End If

        ' The quantities are broken into blocks worth 50, 10 or 1, with a mixed type 3 block
        ' taking 5 from each. Example: qty1 63 and qty2 7 give one 50 and one 10 for qty1, then
        ' three 1s for qty1 and seven 1s for qty2. Each pass reduces a positive quantity, so the
        ' loop ends.
        While (qty1 > 0 Or qty2 > 0)
            If qty1 >= 50 Then
                blockcounter += 1
                blocksize(blockcounter) = 50
                blocktype(blockcounter) = 1
                qty1 -= 50
            ElseIf qty2 >= 50 Then
                blockcounter += 1
                blocksize(blockcounter) = 10
                blocktype(blockcounter) = 2
                qty2 -= 10
            ElseIf qty1 >= 10 Then
                blockcounter += 1
                blocksize(blockcounter) = 10
                blocktype(blockcounter) = 1
                qty1 -= 10
            ElseIf qty2 >= 10 Then
                blockcounter += 1
                blocksize(blockcounter) = 10
                blocktype(blockcounter) = 2
                qty2 -= 10
            ElseIf qty1 >= 5 And qty2 >= 5 Then
                blockcounter += 1
                blocksize(blockcounter) = 10
                blocktype(blockcounter) = 3
                qty1 -= 5
                qty2 -= 5
            ElseIf qty1 >= 1 Then
                blockcounter += 1
                blocksize(blockcounter) = 1
                blocktype(blockcounter) = 1
                qty1 -= 1
            ElseIf qty2 >= 1 Then
                blockcounter += 1
                blocksize(blockcounter) = 1
                blocktype(blockcounter) = 2
                qty2 -= 1
            End If
        End While

        xcounter = 0
        ycounter = 0
        minnimum = 0
        changeline = -1
        x_current_minis = 0
        ' The blocks are drawn in three passes (50s, then 10s, then 1s) so that larger marks come
        ' first. A 50 block is 5x4 and advances 6 pixels; a 10 block is 2x4 and advances 3; a
        ' single is 2x2 and advances 3. The row wraps once xcounter passes 15.
        For first_type = 0 To 2
            For i = 0 To blockcounter
                If (blocksize(i) = 50 And first_type = 0) Or (blocksize(i) = 10 And first_type = 1) Or (blocksize(i) = 1 And first_type = 2) Then
                    If blocksize(i) = 50 Then
                        If blocktype(i) = 1 Then
                            DrawMod.DrawBlock(g, x + xcounter, y + ycounter, 5, 4, col1.R, col1.G, col1.B, col1.A)
                        End If
                        If blocktype(i) = 2 Then
                            DrawMod.DrawBlock(g, x + xcounter, y + ycounter, 5, 4, col2.R, col2.G, col2.B, col2.A)
                        End If
                        xcounter += 6
                        minnimum = ycounter + 5
                    End If
                    If blocksize(i) = 10 Then
                        If blocktype(i) = 1 Then
                            DrawMod.DrawBlock(g, x + xcounter, y + ycounter, 2, 4, col1.R, col1.G, col1.B, col1.A)
                        End If
                        If blocktype(i) = 2 Then
                            DrawMod.DrawBlock(g, x + xcounter, y + ycounter, 2, 4, col2.R, col2.G, col2.B, col2.A)
                        End If
                        If blocktype(i) = 3 Then
                            DrawMod.DrawBlock(g, x + xcounter, y + ycounter, 1, 4, col1.R, col1.G, col1.B, col1.A)
                            DrawMod.DrawBlock(g, x + xcounter + 1, y + ycounter, 1, 4, col2.R, col2.G, col2.B, col2.A)
                        End If
                        xcounter += 3
                        minnimum = ycounter + 5
                    End If
                    If blocksize(i) = 1 Then
                        ' The first single drawn after any larger blocks starts a new row below
                        ' them, at minnimum. changeline records the x of the first single, so
                        ' later wraps indent to it. In the example above, six singles fit at x 0
                        ' to 15 at y + 5, and the rest wrap to y + 8.
                        If ycounter = 0 And x_current_minis = 0 And xcounter > 0 Then
                            ycounter = minnimum
                            xcounter = 0
                        End If
                        x_current_minis += 1
                        If blocktype(i) = 1 Then
                            DrawMod.DrawBlock(g, x + xcounter, y + ycounter, 2, 2, col1.R, col1.G, col1.B, col1.A)
                        End If
                        If blocktype(i) = 2 Then
                            DrawMod.DrawBlock(g, x + xcounter, y + ycounter, 2, 2, col2.R, col2.G, col2.B, col2.A)
                        End If
                        If changeline = -1 Then
                            changeline = xcounter
                        End If
                        xcounter += 3
                        minnimum = ycounter + 3
                    End If
                    If xcounter > 15 Then
                        xcounter = 0
                        ycounter = minnimum
                        If Not (changeline = -1) Then
                            xcounter = changeline
                        End If
                    End If
                End If
            Next i
        Next first_type

    End Sub


    ''' <summary>
    ''' Returns the sprite for a subformation's symbol from its side's point of view (att 0
    ''' defender, 1 attacker). The default is the type's SymbolSprite2ID. If the side's regime has
    ''' an extra graphic code, a matching ExtraCode picks the extra sprite. Otherwise the
    ''' subformation's people code is matched in the same way. When several codes match, the last
    ''' match wins.
    ''' </summary>
    Public Function GetSfNrBitmap(ByVal sfnr As Integer, ByVal att As Integer) As Integer

        'first get the code with art text if needed
        Dim SFTypeNr As Integer = game.Data.SFObj(sfnr).Type
        Dim SFListWithArtCode As Integer = game.Data.SFTypeObj(SFTypeNr).SymbolSprite2ID

        'check if extra art is used
        Dim whichregime As Integer = -1
        If att = 0 Then
            whichregime = game.TempCombat.DefenderRegime
        End If
        If att = 1 Then
            whichregime = game.TempCombat.AttackerRegime
        End If

        ' With no side regime (-1), or with att other than 0 or 1, the default sprite is returned.
        If whichregime > -1 Then
            If game.Data.RegimeObj(whichregime).ExtraGraphicUse > -1 Then
                For i As Integer = 0 To game.Data.SFTypeObj(SFTypeNr).ExtraCounter
                    If game.Data.SFTypeObj(SFTypeNr).ExtraCode(i) = game.Data.RegimeObj(whichregime).ExtraGraphicUse Then
                        SFListWithArtCode = game.Data.SFTypeObj(SFTypeNr).ExtraSymbolSprite2ID(i)
                    End If
                Next i
            ElseIf game.Data.PeopleObj(game.Data.SFObj(sfnr).People).ExtraGraphicUse > -1 Then
                For i As Integer = 0 To game.Data.SFTypeObj(SFTypeNr).ExtraCounter
                    If game.Data.SFTypeObj(SFTypeNr).ExtraCode(i) = game.Data.PeopleObj(game.Data.SFObj(sfnr).People).ExtraGraphicUse Then
                        SFListWithArtCode = game.Data.SFTypeObj(SFTypeNr).ExtraSymbolSprite2ID(i)

                    End If
                Next i
            End If
        End If

        Return SFListWithArtCode

    End Function

    Public Overloads Overrides Function HandleKeyup(ByVal nr As Integer) As WindowReturnClass

        Dim returnvalue As New WindowReturnClass
        Try


            ' ESC and SPACE stand in for button clicks by calling HandleMouseClick one pixel
            ' inside the button's top-left corner. Any exception inside is caught, and the value
            ' built so far is returned.
            If nr = Keys.Escape Or nr = Keys.Space Then


                ' When OK exists the battle has ended, and the simulated click runs EndTheBattle.
                ' Because ForwardKey is then False, the ended-battle branch below also clears the
                ' order state and adds command (3, 11) to what the click returned.
                If nr > 0 And okid > 0 Then
                    ForwardKey = False
                    returnvalue = HandleMouseClick(SubPartX(SubpartNr(okid)) + 1, SubPartY(SubpartNr(okid)) + 1, 1)
                    returnvalue.SetFlag(True)
                End If
                If game.TempCombat.BattleEnded > 0 Then
                    If Not (ForwardKey) Then
                        game.EditObj.TempCoordList.DeActivate()
                        game.EditObj.CombatOneSentence = ""
                        game.EditObj.OrderType = 0
                        game.EditObj.TargetX = -1
                        game.EditObj.TargetY = -1
                        game.EditObj.OrderBombMode = 0
                        returnvalue.AddCommand(3, 11)
                        returnvalue.SetFlag(True)
                        Return returnvalue
                    End If
                Else
                    ' While the battle runs, SPACE means NEXT ROUND and ESC means AUTOPLAY. Each
                    ' acts only if that button currently exists.
                    If nr = Keys.Space And roundId > 0 Then
                        ForwardKey = False
                        returnvalue = HandleMouseClick(SubPartX(SubpartNr(roundId)) + 1, SubPartY(SubpartNr(roundId)) + 1, 1)
                        returnvalue.SetFlag(True)
                        Return returnvalue
                    End If
                    If nr = Keys.Escape And playId > 0 Then
                        ForwardKey = False
                        returnvalue = HandleMouseClick(SubPartX(SubpartNr(playId)) + 1, SubPartY(SubpartNr(playId)) + 1, 1)
                        returnvalue.SetFlag(True)
                        Return returnvalue
                    End If
                End If
            End If

        Catch

        End Try

        Return returnvalue

    End Function

    ''' <summary>
    ''' The first sub-part containing the point is matched against the stored ids. Each matched
    ''' button sets the handled flag and returns at once. A hit on a part that matches no id lets
    ''' the search continue, and a miss on everything returns with the flag False.
    ''' </summary>
    Public Overloads Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass

        Dim i, i2 As Integer
        Dim returnvalue2 As New WindowReturnClass
        Dim retChange As New WindowReturnClass

        If SubPartCounter > -1 Then
            For i = 0 To SubPartCounter
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) AndAlso y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                    Select Case SubPartID(i)
                        Case typeid
                            ' Toggling the view stores the choice in CombatTextual and requests
                            ' command (5, 14) with PopupValue 7. The new view reads CombatTextual
                            ' when it is created.
                            If (showdetail = 0) Then
                                showdetail = 1
                                game.EditObj.CombatTextual = True
                            Else
                                showdetail = 0
                                game.EditObj.CombatTextual = False
                            End If
                            game.EditObj.PopupValue = 7
                            returnvalue2.AddCommand(5, 14)
                            returnvalue2.SetFlag(True)
                            Return returnvalue2
                        Case playId
                            ' Setting playBattle before the redraw keeps dostuff from adding the
                            ' round buttons again, so handleTimer drives the rest of the battle.
                            playBattle = True
                            dostuff()
                            returnvalue2.SetFlag(True)
                            Return returnvalue2
                        Case roundId
                            ' One manual round: run it, redraw, then reset lasttime so the timer's
                            ' 250 ms gap counts from this step.
                            game.TempCombat.DoRound()
                            dostuff()
                            lasttime = Now()
                            returnvalue2.SetFlag(True)
                            Return returnvalue2
                        Case detailid
                            game.EditObj.PopupValue = 8
                            returnvalue2.AddCommand(5, 14)
                            returnvalue2.SetFlag(True)
                            Return returnvalue2
                        Case resolveId
                            ' The click is passed on to the table area in its own coordinates, and
                            ' the part is flagged, which marks it changed for the base window.
                            i2 = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), 1)
                            SubPartFlag(i) = True
                            returnvalue2.SetFlag(True)
                            Return returnvalue2
                        Case okid
                            ' EndTheBattle runs first, then the order state is cleared and the
                            ' event sound stopped. The default command (6, 0) is replaced by
                            ' EndTheBattle's result when that result is not Nothing.
                            retChange = EndTheBattle()
                            game.EditObj.TempCoordList.DeActivate()
                            game.EditObj.CombatOneSentence = ""
                            game.EditObj.OrderType = 0
                            game.EditObj.TargetX = -1
                            game.EditObj.TargetY = -1
                            SoundMod.STopEventWave()
                            returnvalue2.AddCommand(6, 0)
                            If Not (IsNothing(retChange)) Then
                                returnvalue2 = retChange
                            End If
                            returnvalue2.SetFlag(True)
                            Return returnvalue2
                    End Select
                End If
            Next i
        End If
        returnvalue2.SetFlag(False)
        Return returnvalue2
    End Function


    ''' <summary>
    ''' Ends the combat through TempCombat.EndBattle and then handles any pending action card.
    ''' Area-slot and unit-select cards only open their popup and return. Other cards are played
    ''' straight away. A load request then triggers the game load, and otherwise invalid production
    ''' is cancelled and new messages are shown. When there is no card, or the card leaves nothing
    ''' to show, the function returns Nothing.
    ''' </summary>
    Public Function EndTheBattle() As WindowReturnClass

        game.TempCombat.EndBattle()

        Dim i As Integer
        Dim retChange As New WindowReturnClass


        If game.EditObj.DoCardSlot > -1 Then
            If game.Data.ActionCardObj(game.EditObj.DoCardSlot).AreaSlot > -1 Then
                game.ProcessingObj.PlayCardPreEvent(game.EditObj.DoCardSlot)
                game.EditObj.AreaSlot = game.Data.ActionCardObj(game.EditObj.DoCardSlot).AreaSlot
                game.EditObj.AreaValue = game.Data.ActionCardObj(game.EditObj.DoCardSlot).AreaValue
                game.EditObj.PopupValue = 1
                retChange.AddCommand(5, 10)
                ' PopUpRefresh is stored as the delegate so the popup can trigger a redraw of this
                ' window with the area selection cleared.
                game.EditObj.MyDelegate = AddressOf PopUpRefresh
                retChange.SetFlag(True)
                Return retChange
            ElseIf game.Data.ActionCardObj(game.EditObj.DoCardSlot).UnitSelect Then
                game.ProcessingObj.PlayCardPreEvent(game.EditObj.DoCardSlot)
                game.EditObj.PopupValue = 3
                retChange.AddCommand(5, 10)
                game.EditObj.MyDelegate = AddressOf PopUpRefresh
                retChange.SetFlag(True)
                Return retChange
            End If


            ' The message count is recorded before playing the card, so an increase afterwards
            ' shows that the card created messages.
            Dim OldMessCounter As Integer = game.Data.RegimeObj(game.Data.Turn).MessCounter
            'kaart afspelen
            game.ProcessingObj.PlayCard(game.EditObj.DoCardSlot)


            If Not (Len(game.Data.LoadGame) = 0) Then
                'there was a load request
                game.FormRef.Cursor = Cursors.WaitCursor
                ' The form reference is saved and restored around LoadGameNow, because the load
                ' replaces game state that includes FormRef.
                Dim blah As Form1 = game.FormRef
                game.HandyFunctionsObj.LoadGameNow()
                game.FormRef = blah
                game.FormRef.Cursor = Cursors.Default

                retChange.AddCommand(3, 4)
                Return retChange
            End If

            'check op lijnen
            Dim cancelCounter As Integer = 0
            Dim StartY As Integer
            ' For every location on a hex owned by the regime whose turn it is, each of its four
            ' production slots is rechecked. Any slot whose item CanProduceItem now rejects is
            ' cleared, with its remainder and percentage set to 0, and the number of cancelled
            ' lines is reported in one message box.
            For i = 0 To game.Data.LocCounter
                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.LocObj(i).X, game.Data.LocObj(i).Y).Regime = game.Data.Turn Then
                    For StartY = 0 To 3
                        If game.Data.LocObj(i).Production(StartY) > -1 Then
                            If (game.HandyFunctionsObj.CanProduceItem(i, game.Data.Turn, game.Data.LocObj(i).Production(StartY), -1, False, True).result = False) Then
                                cancelCounter += 1
                                game.Data.LocObj(i).Production(StartY) = -1
                                game.Data.LocObj(i).ProdPointRemainder(StartY) = 0
                                game.Data.LocObj(i).ProdPercent(StartY) = 0
                            End If
                        End If
                    Next StartY
                End If
            Next i
            If cancelCounter > 0 Then
                MsgBox(Str(cancelCounter) & " production lines have been cancelled due to this action card being played.", MsgBoxStyle.OkOnly, "Decisive Campaigns : Ardennes")
            End If

            ' When the card added messages, the message popup opens at the newest message index
            ' through FromMessage and PopupValue 0.
            If game.Data.RegimeObj(game.Data.Turn).MessCounter > OldMessCounter Then
                'there are new messages
                game.EditObj.PopupValue = 0
                game.EditObj.FromMessage = game.Data.RegimeObj(game.Data.Turn).MessCounter
                retChange.AddCommand(5, 10)
                game.EditObj.MyDelegate = AddressOf PopUpRefresh
                retChange.SetFlag(True)
                Return retChange
            End If
        End If

    End Function

    ''' <summary>
    ''' Timer tick. It does nothing while there is no combat. It steps a running battle when
    ''' AutoCombat, autoplay or quick intercept is active and combat simulation is off. When a quick
    ''' intercept has ended, it closes the window the same way the OK button does.
    ''' </summary>
    Public Overrides Function handleTimer() As WindowReturnClass
        Dim returnvalue2 As New WindowReturnClass

        If IsNothing(game.TempCombat) Then
            returnvalue2.SetFlag(False)
            Return returnvalue2
        End If

        If Not (game.EditObj.CombatSim) And game.TempCombat.BattleEnded = 0 And (game.EditObj.AutoCombat Or playBattle Or (game.TempCombat.InterceptFire And game.EditObj.quickInterceptCombat)) Then
            Dim nowstamp As DateTime = Now
            Dim dif As TimeSpan = nowstamp.Subtract(lasttime)
            ' d is the elapsed time in milliseconds, built from the seconds and milliseconds
            ' parts. For example, 1.3 s gives 300 + 1000 = 1300. Quick intercept fire does not
            ' wait for the 250 ms gap.
            Dim d As Integer = dif.Milliseconds + (dif.Seconds * 1000)
            If d > 250 Or (game.TempCombat.InterceptFire And game.EditObj.quickInterceptCombat) Then
                game.TempCombat.DoRound()
                dostuff()
                lasttime = Now()
                returnvalue2.SetFlag(True)
                Return returnvalue2
            End If
        End If

        If (game.TempCombat.BattleEnded > 0) And (game.TempCombat.InterceptFire And game.EditObj.quickInterceptCombat) Then
            Dim retChange As WindowReturnClass = EndTheBattle()
            game.EditObj.TempCoordList.DeActivate()
            game.EditObj.CombatOneSentence = ""
            game.EditObj.OrderType = 0
            game.EditObj.TargetX = -1
            game.EditObj.TargetY = -1
            SoundMod.STopEventWave()
            returnvalue2 = New WindowReturnClass
            returnvalue2.AddCommand(6, 0)
            If Not (IsNothing(retChange)) Then
                returnvalue2 = retChange
            End If
            returnvalue2.SetFlag(True)
            Return returnvalue2
        End If

        returnvalue2.SetFlag(False)
        Return returnvalue2

    End Function

    ''' <summary>
    ''' Clears the action-card area selection in EditObj and redraws the window. EndTheBattle stores
    ''' this method as the popup's refresh delegate.
    ''' </summary>
    Public Sub PopUpRefresh()
        game.EditObj.AreaSlot = -1
        game.EditObj.AreaX = -1
        game.EditObj.AreaY = -1
        game.EditObj.AreaMap = -1
        game.EditObj.AreaValue = -1
        dostuff()

    End Sub


End Class
