Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports System.Drawing

Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass
    ''' <summary>
    ''' Routes a click at (x, y) with button b. It first checks the MouseRect areas by their
    ''' MouseData code, then the subpart areas. The returned rv is flagged True only when the click
    ''' was consumed.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        ' i indexes the mouse areas in the first pass and is reused as the row counter in the
        ' subpart pass. j indexes subparts. k is the shift index for a hex's unit list and later
        ' the extra tab's offset. z holds a map index or a location type.
        Dim i, j, k, z As Integer
        ' tempstring carries the rename answers and, in the stand button prompts, the question
        ' text.
        Dim tempstring As String

        ' rv is flagged True only on paths that handle the click. The battle timer exit, the stand
        ' buttons for a non-owned unit and the extra tab with its rule off return it as created.
        ' The two final exits flag it False explicitly.
        Dim rv As New WindowReturnClass
        ' While the battle timer runs, clicks are ignored and the result is returned unflagged.
        If game.EditObj.BattleTimerActive Then
            Return rv
        End If
        ' qx and qy hold a location index or the saved edit area. t receives a hand card or the
        ' event's POPUP value. temp is reused for unit indexes, event ids and list results.
        ' tempunit carries the entry being rotated in a hex's unit list.
        Dim qx, qy, t, temp, tempunit As Integer
        ' The dialog is created only for code 5, and only when the selected unit is an HQ.
        Dim sc As ColorDialog

        ' MouseData codes are grouped in bands: 9999000 and up toggle a subformation, 99000 and up
        ' pick a squad, 10000 and up select a unit, 9000 to 9998 zoom a hand card, 7000 to 8999
        ' and 5000 to 6999 select a card, and 50 and 40 are single buttons. The ElseIf chain must
        ' test the highest threshold first, or a code like 9999003 would be caught by the 99000
        ' band. A code in no band, including 9999, falls to the Select Case below. If nothing
        ' matches there either, the scan moves on to the next rectangle.
        For i = 0 To MouseCounter
            ' The loop runs to MouseCounter inclusive. An area registered with a code of 0 or less
            ' never handles a click here, whatever its rectangle.
            If MouseData(i) > 0 Then
                ' Strict comparisons mean a click exactly on an edge pixel misses the area.
                If x > MouseRect(i).X And x < MouseRect(i).X + MouseRect(i).Width Then
                    ' Both axes must fall strictly inside. Each handled case returns at once, so
                    ' where areas overlap, the one with the lowest index that handles the click
                    ' wins.
                    If y > MouseRect(i).Y And y < MouseRect(i).Y + MouseRect(i).Height Then


                        ' Only button 1 acts on MouseRect areas. Other buttons go straight on to
                        ' the subpart pass.
                        If b = 1 Then
                            If MouseData(i) >= 9999000 Then
                                ' The ownership check applies only after round 0. In round 0 any
                                ' unit's subformations can be toggled.
                                If game.Data.Round = 0 Or game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, _
                                                            game.Data.UnitObj(game.EditObj.UnitSelected).Regime, False) Then
                                    ' The redraw command is only recorded on rv here. SFSelected
                                    ' is still updated inside this call, before rv reaches the
                                    ' caller.
                                    rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS, Enums.UDScode.messageDOALLCONTENTS)
                                    ' Clicking the same subformation again clears the selection to
                                    ' -1. For example code 9999003 selects index 3, and a second
                                    ' click deselects it.
                                    If game.EditObj.SFSelected = (MouseData(i) - 9999000) Then
                                        game.EditObj.SFSelected = -1
                                    Else
                                        game.EditObj.SFSelected = MouseData(i) - 9999000
                                    End If
                                    ' dostuff is called on paths that change what this window
                                    ' shows, and always before the flag is set and rv returned.
                                    dostuff()
                                    rv.SetFlag(True)
                                    Return rv
                                End If
                            ElseIf MouseData(i) >= 99000 Then
                                'select squad
                                For sj = 0 To game.Data.UnitObj(game.EditObj.UnitSelected).SFCount
                                    ' A squad code carries a subformation id rather than a list
                                    ' position, so the loop searches SFList for it. Example: code
                                    ' 99042 looks for the entry holding 42 and stores that entry's
                                    ' index. The loop runs to SFCount inclusive. With no match
                                    ' SFSelected keeps its old value, and with duplicates the last
                                    ' match wins.
                                    If game.Data.UnitObj(game.EditObj.UnitSelected).SFList(sj) = MouseData(i) - 99000 Then
                                        game.EditObj.SFSelected = sj
                                    End If
                                Next
                                ' Popup 6 opens, and PopUpRefresh runs once it closes.
                                DrawMod.TGame.EditObj.PopupValue = 6
                                ' Each popup opened by this handler queues the
                                ' _with_RefreshCurrentWindow variant and then sets MyDelegate to
                                ' PopUpRefresh, so the same callback receives the result of every
                                ' popup kind.
                                rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS_with_RefreshCurrentWindow, Enums.UDScode.UDS_popup)
                                ' The delegate is stored on game.EditObj, so the popup's answer
                                ' calls back into this window's PopUpRefresh.
                                game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                rv.SetFlag(True)
                                Return rv
                            ElseIf MouseData(i) >= 10000 Then
                                ' The unit index is the code minus 10000, so code 10005 selects
                                ' unit 5.
                                temp = MouseData(i) - 10000
                                If temp > -1 Then
                                    ' Clicking the unit that is already selected does nothing in
                                    ' this band. The code then falls to the Select Case, where no
                                    ' case matches.
                                    If temp <> game.EditObj.UnitSelected Then
                                        ' With RuleVar(701) above 0, the selection goes through
                                        ' the map window's UdsClickUnit. If that window is not
                                        ' found, nothing changes and the scan continues.
                                        If game.Data.RuleVar(701) > 0 Then
                                            Dim w As MapWindowClass2
                                            ' GetWindow is asked for the open MapWindowClass2. A
                                            ' Nothing result leaves the selection untouched.
                                            w = CType(formref.Screeny.GetWindow(GetType(MapWindowClass2)), MapWindowClass2)
                                            If Not IsNothing(w) Then
                                                ' OldUnit must be saved before UnitSelected is
                                                ' overwritten.
                                                game.EditObj.OldUnit = game.EditObj.UnitSelected
                                                game.EditObj.UnitSelected = temp
                                                ' rv is replaced by the map window's result, so the
                                                ' commands below are added to that object. They run
                                                ' in this order: restore the window, unit action OK,
                                                ' redraw all contents, reset indexes.
                                                rv = w.UdsClickUnit(game.Data.UnitObj(temp).X, game.Data.UnitObj(temp).Y, game.Data.UnitObj(temp).Map, True)
                                                rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS, Enums.UDScode.UDS_RestoreCurrentWindow)
                                                rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS, Enums.UDScode.messageUNITACTIONOK) 'messagechangeunit
                                                rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS, Enums.UDScode.messageDOALLCONTENTS)
                                                rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS, Enums.UDScode.resetindexes)
                                                ' dostuff runs after UdsClickUnit has returned, so
                                                ' the redraw already has the new UnitSelected and
                                                ' the map window's result in place.
                                                dostuff()
                                                rv.SetFlag(True)
                                                Return rv
                                            End If
                                        Else
                                            ' Without RuleVar(701), this window selects the unit
                                            ' itself instead of handing the selection to the map
                                            ' window.
                                            game.EditObj.UnitSelected = temp
                                            ' The coordinate list is cleared so that no path from
                                            ' the previously selected unit remains.
                                            game.EditObj.TempCoordList = New CoordList
                                            ' The map is centred only after UnitSelected and the
                                            ' cleared path are in place, using the new unit's X
                                            ' and Y.
                                            game.HandyFunctionsObj.CenterOnXY(game.Data.UnitObj(game.EditObj.UnitSelected).X, game.Data.UnitObj(game.EditObj.UnitSelected).Y, False, -1, -1)
                                            ' The same four commands as on the map window path are
                                            ' queued, so both selection routes end with the same
                                            ' restore and redraw sequence.
                                            rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS, Enums.UDScode.UDS_RestoreCurrentWindow)
                                            rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS, Enums.UDScode.messageUNITACTIONOK) 'messagechangeunit
                                            rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS, Enums.UDScode.messageDOALLCONTENTS)
                                            rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS, Enums.UDScode.resetindexes)
                                            dostuff()
                                            rv.SetFlag(True)
                                            Return rv
                                        End If
                                    End If
                                End If
                            ElseIf MouseData(i) >= 9000 And MouseData(i) < 9999 Then
                                'zoom in handcard
                                game.EditObj.PopupValue = 2
                                ' The hand slot is MouseData minus 9000. For example 9002 reads
                                ' slot 2 of the unit's historical hand.
                                temp = game.Data.UnitObj(game.EditObj.UnitSelected).Historical
                                ' HandCard takes the card number stored in that slot, and popup 2
                                ' is the zoom view that displays it.
                                game.EditObj.HandCard = game.Data.HistoricalUnitObj(temp).HandCard(MouseData(i) - 9000)
                                rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS_with_RefreshCurrentWindow, Enums.UDScode.UDS_popup)
                                game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                rv.SetFlag(True)
                                Return rv
                            ElseIf MouseData(i) >= 7000 And MouseData(i) < 9000 Then
                                'play card
                                If cardsel = MouseData(i) Then
                                    ' A second click on the card that is already selected clears
                                    ' cardsel to -1, so these codes toggle the selection.
                                    cardsel = -1
                                    dostuff()
                                    rv.SetFlag(True)
                                    Return rv
                                Else
                                    ' cardsel keeps the whole code, not the slot, so anything
                                    ' reading it must subtract the band's base.
                                    cardsel = MouseData(i)
                                    dostuff()
                                    rv.SetFlag(True)
                                    Return rv
                                End If
                            ElseIf MouseData(i) >= 5000 And MouseData(i) < 7000 Then

                                ' With RuleVar(701) on and left/right click mode set, a click in
                                ' this band opens the card zoom popup instead of toggling the
                                ' card. cardsel is still set, so playcardid later finds the same
                                ' slot.
                                If game.Data.RuleVar(701) > 0 And game.EditObj.useLeftRightClickMode Then
                                    'zoom in handcard
                                    cardsel = MouseData(i)
                                    ' In left/right click mode this band becomes a zoom. cardsel
                                    ' and HandCard are both set, with the slot taken as cardsel
                                    ' minus 5000.
                                    temp = game.Data.UnitObj(game.EditObj.UnitSelected).Historical
                                    game.EditObj.HandCard = game.Data.HistoricalUnitObj(temp).HandCard(cardsel - 5000)

                                    ' t receives the same card number as HandCard, read from the
                                    ' same slot through the selected unit's historical index.
                                    t = game.Data.HistoricalUnitObj(game.Data.UnitObj(game.EditObj.UnitSelected).Historical).HandCard(cardsel - 5000)
                                    ' Popup 2 is the same zoom popup used by the 9000 band.
                                    game.EditObj.PopupValue = 2
                                    rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS_with_RefreshCurrentWindow, Enums.UDScode.UDS_popup)
                                    game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                    rv.SetFlag(True)
                                    Return rv
                                End If

                                'play card
                                If cardsel = MouseData(i) Then
                                    ' Outside left/right click mode, the 5000 band toggles the
                                    ' selection exactly like the 7000 band.
                                    cardsel = -1
                                    dostuff()
                                    rv.SetFlag(True)
                                    Return rv
                                Else
                                    cardsel = MouseData(i)
                                    dostuff()
                                    rv.SetFlag(True)
                                    Return rv
                                End If
                            ElseIf MouseData(i) = 50 Then
                                'nationalityhelp
                                game.EditObj.PopupValue = 4
                                ' Popup 4 is opened with HandCard set to 0.
                                game.EditObj.HandCard = 0

                                ' Popup 4 is queued with the same refresh command and callback as
                                ' the other popups.
                                rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS_with_RefreshCurrentWindow, Enums.UDScode.UDS_popup)
                                game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                rv.SetFlag(True)
                                Return rv
                            ElseIf MouseData(i) = 40 Then
                                'renameunit
                                If VB.MsgBox("Renaming might cause double names or other confusion. Are you sure you want to rename the unit?", VB.MsgBoxStyle.YesNo, "Rename a Unit") = VB.MsgBoxResult.Yes Then

                                    ' The historical index is kept in temp so the counter text
                                    ' prompt below can read the current CounterString after the
                                    ' name has been handled.
                                    temp = game.Data.UnitObj(game.EditObj.UnitSelected).Historical

                                    ' The current unit name is offered as the default answer. The
                                    ' -1 coordinates leave InputBox at its default placement.
                                    tempstring = VB.InputBox("Give New Name for Unit", "Rename a Unit", game.Data.UnitObj(game.EditObj.UnitSelected).Name, -1, -1)
                                    ' The name is capped at 25 characters. A blank or
                                    ' whitespace-only answer, which includes the empty string
                                    ' InputBox returns on Cancel, leaves the name unchanged.
                                    If Len(tempstring) > 25 Then tempstring = Left(tempstring, 25)
                                    If Trim(tempstring) = "" Then
                                    Else
                                        ' The historical name changes only when the unit has a
                                        ' historical record. The unit's own name always changes.
                                        If game.Data.UnitObj(game.EditObj.UnitSelected).Historical > -1 Then
                                            ' The historical record is renamed first, then the
                                            ' unit itself.
                                            game.Data.HistoricalUnitObj(game.Data.UnitObj(game.EditObj.UnitSelected).Historical).Name = tempstring
                                        End If
                                        game.Data.UnitObj(game.EditObj.UnitSelected).Name = tempstring
                                    End If

                                    ' tempstring is reset so that a unit with no historical record
                                    ' is offered an empty default for the counter text.
                                    tempstring = ""
                                    If temp > -1 Then tempstring = game.Data.HistoricalUnitObj(temp).CounterString
                                    ' The second prompt is shown after every Yes, even when the
                                    ' name prompt was cancelled.
                                    tempstring = VB.InputBox("Give New Counter Text (max 5 characters)", "Rename a Unit", tempstring, -1, -1)
                                    ' The counter text is capped at 5 characters. A blank answer
                                    ' keeps the old text.
                                    If Len(tempstring) > 5 Then tempstring = Left(tempstring, 5)
                                    If Trim(tempstring) = "" Then
                                    Else
                                        ' Counter text is stored only on the historical record.
                                        ' For a unit whose Historical is -1, a typed answer is
                                        ' discarded.
                                        If game.Data.UnitObj(game.EditObj.UnitSelected).Historical > -1 Then
                                            game.Data.HistoricalUnitObj(game.Data.UnitObj(game.EditObj.UnitSelected).Historical).CounterString = tempstring
                                        End If
                                    End If
                                    ' The refresh commands are queued only after a Yes. A No still
                                    ' redraws and consumes the click.
                                    rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS, Enums.UDScode.UDS_RestoreCurrentWindow)
                                    rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS, Enums.UDScode.messageUNITACTIONOK) 'messagechangeunit
                                    rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS, Enums.UDScode.messageDOALLCONTENTS)
                                    rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS, Enums.UDScode.resetindexes)
                                End If
                                dostuff()
                                rv.SetFlag(True)
                                Return rv
                            End If
                            ' Codes outside every band reach this Select Case, and so do band
                            ' codes whose checks failed, such as a subformation code without
                            ' ownership or a click on the unit already selected. VB cases do not
                            ' fall through. A case whose check fails leaves the Select without
                            ' returning, and the scan moves on to the next area.
                            Select Case MouseData(i)

                                Case 1 'gotohq
                                    ' Round 0 lifts the ownership check. The regime arguments are
                                    ' passed in the opposite order to the subformation band's
                                    ' IsAlliedOrSelf call.
                                    If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(game.EditObj.UnitSelected).Regime, game.Data.Turn, False) Or game.Data.Round = 0 Then
                                        ' An HQ index of -1 means the unit has no HQ. The case
                                        ' then ends without returning, and the scan continues.
                                        temp = game.Data.UnitObj(game.EditObj.UnitSelected).HQ
                                        If temp > -1 Then
                                            ' An HQ with X of -1 is on board another unit, so the
                                            ' carrier's hex is used.
                                            If game.Data.UnitObj(temp).X > -1 Then
                                                ' An HQ standing on the map supplies its own X and Y
                                                ' as the new selection.
                                                game.SelectX = game.Data.UnitObj(temp).X
                                                game.SelectY = game.Data.UnitObj(temp).Y
                                            Else
                                                ' The carrier is found through OnBoard, and its X
                                                ' and Y become the selection.
                                                game.SelectX = game.Data.UnitObj(game.Data.UnitObj(temp).OnBoard).X
                                                game.SelectY = game.Data.UnitObj(game.Data.UnitObj(temp).OnBoard).Y
                                            End If

                                            'rotate the hex's unit list until the HQ is on top
                                            ' The map index is the HQ's own map, so the shift works
                                            ' on that map's hex at SelectX, SelectY.
                                            z = game.Data.UnitObj(temp).Map
                                            ' The list is rotated only when the HQ stands on the
                                            ' map itself. For an HQ on board a carrier, the
                                            ' selection moves to the carrier's hex and that hex's
                                            ' list is left as it is.
                                            If game.Data.UnitObj(temp).X > -1 Then
                                            ' Each pass moves the last entry to the front and
                                            ' shifts the rest back by one. Example: the list A, B,
                                            ' HQ with UnitCounter 2 becomes HQ, A, B after one
                                            ' pass. The loop ends only when the HQ reaches index
                                            ' 0, so the HQ must be in this hex's list.
                                            Do Until game.Data.MapObj(z).HexObj(game.SelectX, game.SelectY).UnitList(0) = temp

                                                ' The entry at UnitCounter is the last one, and it
                                                ' is the entry this pass moves to the front.
                                                tempunit = game.Data.MapObj(z).HexObj(game.SelectX, game.SelectY).UnitList(game.Data.MapObj(z).HexObj(game.SelectX, game.SelectY).UnitCounter)
                                                ' With a single unit there is nothing to shift, and
                                                ' the entry is simply written back to index 0.
                                                If game.Data.MapObj(z).HexObj(game.SelectX, game.SelectY).UnitCounter > 0 Then
                                                    For k = game.Data.MapObj(z).HexObj(game.SelectX, game.SelectY).UnitCounter To 1 Step -1
                                                        game.Data.MapObj(z).HexObj(game.SelectX, game.SelectY).UnitList(k) = game.Data.MapObj(z).HexObj(game.SelectX, game.SelectY).UnitList(k - 1)
                                                    Next
                                                End If
                                                ' Index 0 is written last, after the shift has
                                                ' already copied its old entry to index 1.
                                                game.Data.MapObj(z).HexObj(game.SelectX, game.SelectY).UnitList(0) = tempunit
                                            Loop
                                            End If

                                            ' UnitSelected is set only after the HQ has been moved
                                            ' to the front of the hex list.
                                            game.EditObj.UnitSelected = temp
                                            game.HandyFunctionsObj.SetcornerXY2(-1, -1, False)
                                            ' The previous unit's path is cleared, as in the unit
                                            ' selection band.
                                            game.EditObj.TempCoordList = New CoordList
                                            ' RuleVar(701) picks the route here exactly as it does
                                            ' in the unit selection band.
                                            If game.Data.RuleVar(701) > 0 Then
                                                Dim w As MapWindowClass2
                                                w = CType(formref.Screeny.GetWindow(GetType(MapWindowClass2)), MapWindowClass2)
                                                If Not IsNothing(w) Then
                                                    ' As in the 10000 band, rv is replaced by the map
                                                    ' window's result, and the commands below are added
                                                    ' to that object.
                                                    rv = w.UdsClickUnit(game.Data.UnitObj(game.EditObj.UnitSelected).X, game.Data.UnitObj(game.EditObj.UnitSelected).Y, game.Data.UnitObj(game.EditObj.UnitSelected).Map, True)
                                                    ' The list is cleared again after UdsClickUnit, so
                                                    ' any path that call left in TempCoordList is
                                                    ' discarded.
                                                    game.EditObj.TempCoordList = New CoordList
                                                    rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS, Enums.UDScode.UDS_RestoreCurrentWindow)
                                                    rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS, Enums.UDScode.messageUNITACTIONOK) 'messagechangeunit
                                                    rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS, Enums.UDScode.messageDOALLCONTENTS)
                                                    rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS, Enums.UDScode.resetindexes)
                                                    dostuff()
                                                    rv.SetFlag(True)
                                                    Return rv
                                                End If
                                            Else
                                                ' Without RuleVar(701), the HQ is selected directly
                                                ' and the usual four refresh commands are queued.
                                                rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS, Enums.UDScode.UDS_RestoreCurrentWindow)
                                                rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS, Enums.UDScode.messageUNITACTIONOK) 'messagechangeunit
                                                rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS, Enums.UDScode.messageDOALLCONTENTS)
                                                rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS, Enums.UDScode.resetindexes)
                                                dostuff()
                                                rv.SetFlag(True)
                                                Return rv
                                            End If
                                            ' Reached only when RuleVar(701) is on but the map
                                            ' window is not found. The click is consumed with no
                                            ' refresh commands.
                                            rv.SetFlag(True)
                                            Return rv
                                        End If
                                    End If

                                Case 2 'stand
                                    ' The loop only finds the selected unit, and changes it only
                                    ' when it is owned or it is round 0. Defence cycles 0, 25, 50,
                                    ' 75, 0, and any other value resets to 0.
                                    For temp = 0 To game.Data.UnitCounter
                                        If temp = game.EditObj.UnitSelected And (game.Data.Round = 0 Or game.Data.UnitObj(temp).Regime = game.Data.Turn) Then
                                            If game.Data.UnitObj(temp).SODefendPercent = 0 Then
                                                game.Data.UnitObj(temp).SODefendPercent = 25
                                            ElseIf game.Data.UnitObj(temp).SODefendPercent = 25 Then
                                                game.Data.UnitObj(temp).SODefendPercent = 50
                                            ElseIf game.Data.UnitObj(temp).SODefendPercent = 50 Then
                                                game.Data.UnitObj(temp).SODefendPercent = 75
                                            Else
                                                game.Data.UnitObj(temp).SODefendPercent = 0
                                            End If
                                        End If
                                    Next
                                    ' Copies the selected unit's defence value to every unit for
                                    ' which IsUnitInHQChain returns True. This runs even when the
                                    ' ownership check above changed nothing.
                                    For temp = 0 To game.Data.UnitCounter
                                        If game.HandyFunctionsObj.IsUnitInHQChain(temp, game.EditObj.UnitSelected) Then
                                            game.Data.UnitObj(temp).SODefendPercent = game.Data.UnitObj(game.EditObj.UnitSelected).SODefendPercent
                                        End If
                                    Next
                                    ' The click is consumed even for a non-owned unit outside
                                    ' round 0. In that case only the propagation loop can have
                                    ' changed anything.
                                    dostuff()
                                    rv.SetFlag(True)
                                    Return rv
                                Case 3 'supplyberserk
                                    ' Supply request cycles 50, 75, 100, 50, and any other value
                                    ' goes to 50. HQs skip the ownership check that non-HQ units
                                    ' get.
                                    If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ Then
                                        If game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = 50 Then
                                            game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = 75
                                        ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = 75 Then
                                            game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = 100
                                        Else
                                            game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = 50
                                        End If
                                    Else
                                        ' For a non-HQ unit, the loop finds the selected unit and
                                        ' changes it only when it is owned or in round 0.
                                        ' Otherwise the click is still consumed, with no change.
                                        For temp = 0 To game.Data.UnitCounter
                                            If temp = game.EditObj.UnitSelected And (game.Data.Round = 0 Or game.Data.UnitObj(temp).Regime = game.Data.Turn) Then
                                                If game.Data.UnitObj(temp).SOSupReqPercent = 50 Then
                                                    game.Data.UnitObj(temp).SOSupReqPercent = 75
                                                ElseIf game.Data.UnitObj(temp).SOSupReqPercent = 75 Then
                                                    game.Data.UnitObj(temp).SOSupReqPercent = 100
                                                Else
                                                    game.Data.UnitObj(temp).SOSupReqPercent = 50
                                                End If
                                            End If
                                        Next
                                    End If
                                    dostuff()
                                    rv.SetFlag(True)
                                    Return rv
                                Case 4 'intercept
                                    ' When neither round 0 nor ownership holds, the case ends
                                    ' without returning and the scan continues.
                                    If game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(game.EditObj.UnitSelected).Regime Then
                                        ' Interception needs an owned unit, or round 0, and an air
                                        ' subformation. Otherwise the click is not consumed and
                                        ' the scan continues.
                                        If game.HandyFunctionsObj.HasUnitAirSF(game.EditObj.UnitSelected, False, False, False) Then
                                            ' Intercept readiness cycles 100 (or any other value),
                                            ' 75, 50, 25, 100.
                                            If game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptRdnStop = 25 Then
                                                game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptRdnStop = 100
                                            ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptRdnStop = 50 Then
                                                game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptRdnStop = 25
                                            ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptRdnStop = 75 Then
                                                game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptRdnStop = 50
                                            Else
                                                game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptRdnStop = 75
                                            End If

                                            dostuff()
                                            rv.SetFlag(True)
                                            Return rv
                                        End If
                                    End If

                                Case 7 'interceptfire
                                    ' Unlike code 4, no air subformation is required here. Failing
                                    ' the ownership test ends the case, and the scan continues.
                                    If game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(game.EditObj.UnitSelected).Regime Then
                                        'interceptfirepercent
                                        If game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 0 Then
                                            ' Example: 0 steps to 20. A value outside the 20-point
                                            ' set, such as 66 or 33 left by the stand2 button,
                                            ' goes back to 0.
                                            game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 20
                                        ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 20 Then
                                            game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 40
                                        ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 40 Then
                                            game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 60
                                        ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 60 Then
                                            game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 80
                                        ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 80 Then
                                            game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 100
                                        Else
                                            game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 0
                                        End If
                                        dostuff()
                                        rv.SetFlag(True)
                                        Return rv
                                    End If

                                Case 6 'repl
                                    ' When this outer test fails, the case ends without returning
                                    ' and the scan continues. The inner test repeats the same
                                    ' condition for the unit it finds.
                                    If game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(game.EditObj.UnitSelected).Regime Then
                                        For temp = 0 To game.Data.UnitCounter
                                            If temp = game.EditObj.UnitSelected And (game.Data.Round = 0 Or game.Data.UnitObj(temp).Regime = game.Data.Turn) Then
                                                ' Replacement cycle: 0 to 100, 100 to 999, 999 or
                                                ' any unlisted value to 75, then 75 to 50, 50 to 25
                                                ' and 25 to 0.
                                                If game.Data.UnitObj(temp).SOReplacementPercent = 0 Then
                                                    game.Data.UnitObj(temp).SOReplacementPercent = 100
                                                ElseIf game.Data.UnitObj(temp).SOReplacementPercent = 25 Then
                                                    game.Data.UnitObj(temp).SOReplacementPercent = 0
                                                ElseIf game.Data.UnitObj(temp).SOReplacementPercent = 50 Then
                                                    game.Data.UnitObj(temp).SOReplacementPercent = 25
                                                ElseIf game.Data.UnitObj(temp).SOReplacementPercent = 75 Then
                                                    game.Data.UnitObj(temp).SOReplacementPercent = 50
                                                ElseIf game.Data.UnitObj(temp).SOReplacementPercent = 100 Then
                                                    game.Data.UnitObj(temp).SOReplacementPercent = 999
                                                Else
                                                    game.Data.UnitObj(temp).SOReplacementPercent = 75
                                                End If
                                                ' With RuleVar(977) above 0, a step that would land
                                                ' on 0 goes to 100 instead. The cycle then runs 100,
                                                ' 999, 75, 50, 25, 100.
                                                If game.Data.RuleVar(977) > 0 Then
                                                    If game.Data.UnitObj(temp).SOReplacementPercent = 0 Then
                                                        game.Data.UnitObj(temp).SOReplacementPercent = 100
                                                    End If
                                                End If
                                            End If
                                        Next
                                        dostuff()
                                        rv.SetFlag(True)
                                        Return rv
                                    End If

                                ' For a non-HQ unit the case ends without returning, and the scan
                                ' continues.
                                Case 5 'color
                                    If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ Then
                                        ' Only HQs have a colour. The dialog opens on the current
                                        ' RGB with full alpha. Cancel keeps the colour but still
                                        ' redraws and restores the window.
                                        sc = New ColorDialog()
                                        sc.Color = Color.FromArgb(255, _
                                            game.Data.UnitObj(game.EditObj.UnitSelected).Red, _
                                            game.Data.UnitObj(game.EditObj.UnitSelected).Green, _
                                            game.Data.UnitObj(game.EditObj.UnitSelected).Blue _
                                            )
                                        ' Only the OK result copies the colour back. The dialog's
                                        ' alpha channel is not stored.
                                        If sc.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                                            ' Each channel of the chosen colour is copied into the
                                            ' unit's separate Red, Green and Blue fields.
                                            game.Data.UnitObj(game.EditObj.UnitSelected).Blue = sc.Color.B
                                            game.Data.UnitObj(game.EditObj.UnitSelected).Green = sc.Color.G
                                            game.Data.UnitObj(game.EditObj.UnitSelected).Red = sc.Color.R
                                        End If
                                        dostuff()
                                        ' Only the restore command is queued here, after dostuff
                                        ' has already run.
                                        rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS, Enums.UDScode.UDS_RestoreCurrentWindow)
                                        rv.SetFlag(True)
                                        Return rv
                                    End If
                                Case 101
                                    ' Codes 101 to 104 map to sub view modes 0 to 3.
                                    game.EditObj.SetSubViewMode = 0
                                    dostuff()
                                    rv.SetFlag(True)
                                    Return rv
                                Case 102
                                    game.EditObj.SetSubViewMode = 1
                                    dostuff()
                                    rv.SetFlag(True)
                                    Return rv
                                Case 103
                                    game.EditObj.SetSubViewMode = 2
                                    dostuff()
                                    rv.SetFlag(True)
                                    Return rv
                                Case 104
                                    game.EditObj.SetSubViewMode = 3
                                    dostuff()
                                    rv.SetFlag(True)
                                    Return rv

                                    '201-205
                                Case 201 'sb0.down
                                    ' Supply base modes act on the location in the selected hex of
                                    ' map 0. Modes 1 and 2 reset structural points to their
                                    ' start-of-turn value. Modes 3 to 5 set them to 0.
                                    qx = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location2
                                    z = (game.Data.LocObj(qx).Type)

                                    ' Keys 201 to 205 come from the stance buttons drawn by
                                    ' DrawLocInfo1280. It registers them only for the owner on its
                                    ' turn, and never for the current stance or a fixed mode.
                                    ' These cases check none of that again, and they assume the
                                    ' selected hex on map 0 holds a location.
                                    game.Data.LocObj(qx).supplyBaseMode = 1
                                    ' Restoring startTurnStructuralPts undoes a zeroing done
                                    ' earlier in the same turn. Example: a depot that began the
                                    ' turn with 60 points drops to 0 on Deplete and returns to 60
                                    ' when Regular is chosen.
                                    game.Data.LocObj(qx).StructuralPts = game.Data.LocObj(qx).startTurnStructuralPts

                                    dostuff()
                                    rv.SetFlag(True)
                                    Return rv
                                Case 202 'sb1.up
                                    qx = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location2
                                    qy = game.Data.LocObj(qx).Type
                                    ' Mode 2 is the stance that DrawLocInfo1280 captions Build-Up.
                                    game.Data.LocObj(qx).supplyBaseMode = 2
                                    game.Data.LocObj(qx).StructuralPts = game.Data.LocObj(qx).startTurnStructuralPts
                                    dostuff()
                                    rv.SetFlag(True)
                                    Return rv
                                Case 203 'sb2.over
                                    qx = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location2
                                    qy = game.Data.LocObj(qx).Type
                                    ' Modes 3 to 5, captioned Deplete, Evacuate and Destroy, zero
                                    ' the structural points. That also zeroes the percentage and
                                    ' logistical bonus that DrawLocInfo1280 derives from them.
                                    game.Data.LocObj(qx).supplyBaseMode = 3
                                    game.Data.LocObj(qx).StructuralPts = 0
                                    dostuff()
                                    rv.SetFlag(True)
                                    Return rv
                                Case 204 'sb3.under
                                    qx = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location2
                                    qy = game.Data.LocObj(qx).Type
                                    game.Data.LocObj(qx).supplyBaseMode = 4
                                    game.Data.LocObj(qx).StructuralPts = 0
                                    dostuff()
                                    rv.SetFlag(True)
                                    Return rv
                                Case 205 'sb4.other
                                    qx = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location2
                                    qy = game.Data.LocObj(qx).Type
                                    game.Data.LocObj(qx).supplyBaseMode = 5
                                    game.Data.LocObj(qx).StructuralPts = 0
                                    dostuff()
                                    rv.SetFlag(True)
                                    Return rv
                            End Select
                        End If
                    End If
                End If
            End If
        Next

        'handle subformation interface
        If SubPartCounter > -1 Then
            ' The subpart pass runs for every click that no mouse area handled, whatever the
            ' button, because b is not tested here.
            For j = 0 To SubPartCounter
                ' Subparts use the same strict edge test as the mouse areas.
                If x > SubPartX(j) And x < SubPartX(j) + SubPartW(j) Then
                    If y > SubPartY(j) And y < SubPartY(j) + SubPartH(j) Then

                        'here we also handle moving other units down when one goes up
                        i = 0
                        ' Rows 0 to 9 are checked against five id arrays in a fixed order: SOmode,
                        ' SOretr, SOsup, SOintercept, SOrepl. The first match wins. A match in an
                        ' ownership-guarded array that fails its check does not return, so the
                        ' later arrays and rows are still tested.
                        Do Until i > 9
                            ' Only rows 1 and 2 of SOmode request a mode change: row 1 asks for
                            ' combat move and row 2 for march move. Any other row, or a request
                            ' for the mode the unit already has, only restores the window.
                            If SOmode(i) = SubPartID(j) Then
                                'pickup
                                If i = 1 And game.Data.UnitObj(game.EditObj.UnitSelected).moveMode <> eMoveMode.combatmove Then
                                    'goto combat move

                                    If game.EditObj.dc4_temp_warning1done = False Then
                                        ' The flag is set as the prompt is shown, so the combat
                                        ' move warning appears once. Later requests skip it and
                                        ' apply the change at once.
                                        game.EditObj.dc4_temp_warning1done = True
                                        Dim newtext As String = ""
                                        newtext = "GO TO COMBAT MOVE MODE" & vbCrLf
                                        newtext += "Remember it will cost 25AP to switch back to March Move Mode. Are you sure?"
                                        ' Popup 10 shows QuestionText with AnswerCount answers
                                        ' filled from index 1. Yes is answer 1 and No is answer 2.
                                        game.EditObj.PopupValue = 10
                                        game.EditObj.QuestionText = newtext
                                        game.EditObj.AnswerCount = 2
                                        game.EditObj.AnswerText(1) = "Yes"
                                        game.EditObj.AnswerTextMouseOver(1) = ""
                                        game.EditObj.AnswerText(2) = "No"
                                        game.EditObj.AnswerTextMouseOver(2) = ""
                                        ' warningshown is set on every path that fills the
                                        ' question popup.
                                        game.EditObj.warningshown = True
                                        ' These two flags tell PopUpRefresh which mode to apply
                                        ' once the answer comes back. Exactly one of them must be
                                        ' True.
                                        goToCombatMove = True
                                        goToMarchMove = False
                                        ' The ClickHere variant of the popup command is queued,
                                        ' with PopUpRefresh as the callback that receives the
                                        ' answer.
                                        rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS_with_RefreshCurrentWindow, Enums.UDScode.UDS_popupShowWithClickHere)
                                        game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                        rv.SetFlag(True)
                                        Return rv
                                    Else
                                        ' Setting AnswerChosen to 1 gives PopUpRefresh the same
                                        ' input as a Yes, so combat move is applied at once.
                                        game.EditObj.AnswerChosen = 1
                                        goToCombatMove = True
                                        goToMarchMove = False
                                        ' PopUpRefresh runs inside this call, so no popup command
                                        ' or delegate is queued, and rv is only flagged.
                                        PopUpRefresh()
                                        rv.SetFlag(True)
                                        Return rv
                                    End If
                                ElseIf i = 2 And game.Data.UnitObj(game.EditObj.UnitSelected).moveMode <> eMoveMode.marchmove Then
                                    ' Switching to march move costs 25 AP, so the unit's lowest AP
                                    ' must be at least 25. Below that, the click only refreshes.
                                    If game.HandyFunctionsObj.GetLowestAp(game.EditObj.UnitSelected, False) >= 25 Then
                                        'goto march move

                                        If game.EditObj.dc4_temp_warning2done = False Then
                                            ' The march move warning has its own flag and is
                                            ' likewise shown only once.
                                            game.EditObj.dc4_temp_warning2done = True
                                            Dim newtext As String = ""
                                            newtext = "GO TO MARCH MOVE MODE" & vbCrLf
                                            newtext += "Switching to March Move Mode costs 25AP. Are you sure?"
                                            game.EditObj.PopupValue = 10
                                            game.EditObj.QuestionText = newtext
                                            game.EditObj.AnswerCount = 2
                                            game.EditObj.AnswerText(1) = "Yes"
                                            game.EditObj.AnswerTextMouseOver(1) = ""
                                            game.EditObj.AnswerText(2) = "No"
                                            game.EditObj.AnswerTextMouseOver(2) = ""
                                            game.EditObj.warningshown = True
                                            goToCombatMove = False
                                            goToMarchMove = True
                                            rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS_with_RefreshCurrentWindow, Enums.UDScode.UDS_popupShowWithClickHere)
                                            game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                            rv.SetFlag(True)
                                            Return rv
                                        Else
                                            game.EditObj.AnswerChosen = 1
                                            goToCombatMove = False
                                            goToMarchMove = True
                                            PopUpRefresh()
                                            rv.SetFlag(True)
                                            Return rv
                                        End If
                                    End If
                                    ' Reached only for a march move request when the lowest AP is
                                    ' below 25. The window is restored and nothing else changes.
                                    rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS, Enums.UDScode.UDS_RestoreCurrentWindow)
                                    rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS, Enums.UDScode.resetindexes)
                                    ' udsReturnFromPopup is set before dostuff so the redraw sees
                                    ' it.
                                    game.EditObj.udsReturnFromPopup = True
                                    dostuff()
                                    rv.SetFlag(True)
                                    Return rv
                                Else
                                    ' Rows other than 1 and 2, and requests for the mode the unit
                                    ' already has, end here.
                                    rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS, Enums.UDScode.UDS_RestoreCurrentWindow)
                                    rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS, Enums.UDScode.resetindexes)
                                    game.EditObj.udsReturnFromPopup = True
                                    dostuff()
                                    rv.SetFlag(True)
                                    Return rv

                                End If
                            End If
                            ' Defence rows: 1 gives 0, 2 gives 25, 3 gives 50 and 4 gives 75.
                            ' Other rows leave the value unchanged, but the click is still
                            ' consumed and the value is still propagated.
                            If SOretr(i) = SubPartID(j) Then
                                For temp = 0 To game.Data.UnitCounter
                                    ' Outside round 0, only the owning regime changes the value
                                    ' here, but the click is consumed either way.
                                    If temp = game.EditObj.UnitSelected And (game.Data.Round = 0 Or game.Data.UnitObj(temp).Regime = game.Data.Turn) Then
                                        If i = 2 Then
                                            game.Data.UnitObj(temp).SODefendPercent = 25
                                        ElseIf i = 3 Then
                                            game.Data.UnitObj(temp).SODefendPercent = 50
                                        ElseIf i = 4 Then
                                            game.Data.UnitObj(temp).SODefendPercent = 75
                                        ElseIf i = 1 Then
                                            game.Data.UnitObj(temp).SODefendPercent = 0
                                        End If
                                    End If
                                Next
                                ' As with code 2, the selected unit's defence value is copied down
                                ' the HQ chain even when the ownership check left it unchanged.
                                For temp = 0 To game.Data.UnitCounter
                                    If game.HandyFunctionsObj.IsUnitInHQChain(temp, game.EditObj.UnitSelected) Then
                                        game.Data.UnitObj(temp).SODefendPercent = game.Data.UnitObj(game.EditObj.UnitSelected).SODefendPercent
                                    End If
                                Next
                                dostuff()
                                rv.SetFlag(True)
                                Return rv
                            End If
                            ' Supply rows: 1 gives 100, 2 gives 75 and any other row gives 50. HQs
                            ' are changed without the ownership check.
                            If SOsup(i) = SubPartID(j) Then
                                'SOSUPPLY
                                If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ Then
                                    If i = 2 Then
                                        game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = 75
                                    ElseIf i = 1 Then
                                        game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = 100
                                    Else
                                        game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = 50
                                    End If
                                Else
                                    For temp = 0 To game.Data.UnitCounter
                                        If temp = game.EditObj.UnitSelected And (game.Data.Round = 0 Or game.Data.UnitObj(temp).Regime = game.Data.Turn) Then
                                            If i = 2 Then
                                                game.Data.UnitObj(temp).SOSupReqPercent = 75
                                            ElseIf i = 1 Then
                                                game.Data.UnitObj(temp).SOSupReqPercent = 100
                                            Else
                                                game.Data.UnitObj(temp).SOSupReqPercent = 50
                                            End If
                                        End If
                                    Next
                                End If
                                ' Supply rows always consume the click, even when the ownership
                                ' check prevented any change.
                                dostuff()
                                rv.SetFlag(True)
                                Return rv
                            End If

                            ' Intercept fire rows 2 to 6 give 80 down to 0 in steps of 20. Any
                            ' other row gives 100.
                            If SOintercept(i) = SubPartID(j) Then
                                ' Intercept rows require ownership or round 0 but, unlike code 4,
                                ' no air subformation. On failure, this row's remaining arrays and
                                ' the later rows are still tested.
                                If game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(game.EditObj.UnitSelected).Regime Then
                                    If i = 2 Then
                                        game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 80
                                    ElseIf i = 3 Then
                                        game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 60
                                    ElseIf i = 4 Then
                                        game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 40
                                    ElseIf i = 5 Then
                                        game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 20
                                    ElseIf i = 6 Then
                                        game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 0
                                    Else
                                        game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 100
                                    End If
                                    dostuff()
                                    rv.SetFlag(True)
                                    Return rv
                                End If
                            End If
                            ' Maps the replacement row to a value: row 1 gives 999, row 2 gives
                            ' 100, rows 4, 5 and 6 give 50, 25 and 0, and any other row gives 75.
                            ' RuleVar(977) is not consulted on this path, so row 6 stores 0
                            ' whatever that rule says.
                            If SOrepl(i) = SubPartID(j) Then
                                ' A failed ownership check here ends this row. i advances and the
                                ' next row is tested.
                                If game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(game.EditObj.UnitSelected).Regime Then
                                    For temp = 0 To game.Data.UnitCounter
                                        If temp = game.EditObj.UnitSelected And (game.Data.Round = 0 Or game.Data.UnitObj(temp).Regime = game.Data.Turn) Then
                                            If i = 2 Then
                                                game.Data.UnitObj(temp).SOReplacementPercent = 100
                                            ElseIf i = 6 Then
                                                game.Data.UnitObj(temp).SOReplacementPercent = 0
                                            ElseIf i = 5 Then
                                                game.Data.UnitObj(temp).SOReplacementPercent = 25
                                            ElseIf i = 4 Then
                                                game.Data.UnitObj(temp).SOReplacementPercent = 50
                                            ElseIf i = 1 Then
                                                game.Data.UnitObj(temp).SOReplacementPercent = 999
                                            Else
                                                game.Data.UnitObj(temp).SOReplacementPercent = 75
                                            End If
                                        End If
                                    Next
                                    ' Replacement rows consume the click only when the outer
                                    ' ownership check passed.
                                    dostuff()
                                    rv.SetFlag(True)
                                    Return rv
                                End If
                            End If

                            ' All five arrays are checked for a row before the next row is tested,
                            ' so row order decides between arrays. A row 0 match in SOrepl whose
                            ' check passes is handled before a row 1 match in SOmode.
                            i = i + 1
                        Loop
                        ' No row array matched, so the subpart id itself selects the action.
                        Select Case SubPartID(j)

                            ' The case expressions are fields compared in order, so if two subpart
                            ' ids were equal, the first case listed would win.
                            Case stand1
                                ' These stand buttons act only for the regime whose turn it is.
                                ' Unlike the MouseData codes, round 0 gives no exemption.
                                If game.Data.UnitObj(game.EditObj.UnitSelected).Regime <> game.Data.Turn Then
                                    ' The early return leaves rv unflagged, so the caller sees the
                                    ' click as not handled.
                                    Return rv
                                End If
                                ' March move leads to a combat move prompt. Combat move leads to a
                                ' march move prompt, but only with at least 25 AP. Any other mode,
                                ' or too little AP, only refreshes the window.
                                If game.Data.UnitObj(game.EditObj.UnitSelected).moveMode = eMoveMode.marchmove Then

                                    If game.Data.UnitObj(game.EditObj.UnitSelected).moveMode = eMoveMode.marchmove Then
                                        'goto combat move

                                        tempstring = "GO TO COMBAT MOVE MODE" & vbCrLf
                                        tempstring += "Remember it will cost 25AP to switch back to March Move Mode. Are you sure?"
                                        ' Popup 10 is the same question popup used by the SOmode
                                        ' rows.
                                        game.EditObj.PopupValue = 10
                                        game.EditObj.QuestionText = tempstring
                                        ' HQs and units whose historical has more than one sub
                                        ' unit get a third answer, and they always see the prompt.
                                        ' A single unit sees it only until the warning flag is
                                        ' set.
                                        If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ Then
                                            ' An HQ always gets the three-answer prompt, whatever
                                            ' the warning flag holds.
                                            game.EditObj.AnswerCount = 3
                                            game.EditObj.AnswerText(1) = "Yes"
                                            game.EditObj.AnswerTextMouseOver(1) = ""
                                            game.EditObj.AnswerText(2) = "No"
                                            game.EditObj.AnswerTextMouseOver(2) = ""
                                            game.EditObj.AnswerText(3) = "Also subordinates"
                                            game.EditObj.AnswerTextMouseOver(3) = "Yes, but apply same order to all direct and non-HQ subordinates."
                                            game.EditObj.warningshown = True
                                        ElseIf (game.HandyFunctionsObj.GetHistoricalsSubUnitCount(game.Data.UnitObj(game.EditObj.UnitSelected).Historical) > 1) Then
                                            game.EditObj.AnswerCount = 3
                                            game.EditObj.AnswerText(1) = "Yes"
                                            game.EditObj.AnswerTextMouseOver(1) = ""
                                            game.EditObj.AnswerText(2) = "No"
                                            game.EditObj.AnswerTextMouseOver(2) = ""
                                            game.EditObj.AnswerText(3) = "All Parts"
                                            game.EditObj.AnswerTextMouseOver(3) = "Yes, but also the other parts of this multi-Unit."
                                            game.EditObj.warningshown = True
                                        Else
                                            ' dc4_temp_warning1done is shared with SOmode row 1.
                                            ' Once the combat move warning has been shown on
                                            ' either path, both skip it for single units.
                                            If game.EditObj.dc4_temp_warning1done = False Then
                                                game.EditObj.dc4_temp_warning1done = True
                                                game.EditObj.AnswerCount = 2
                                                game.EditObj.AnswerText(1) = "Yes"
                                                game.EditObj.AnswerTextMouseOver(1) = ""
                                                game.EditObj.AnswerText(2) = "No"
                                                game.EditObj.AnswerTextMouseOver(2) = ""
                                                game.EditObj.warningshown = True
                                            Else
                                                ' The warning has already been given, so a Yes is
                                                ' applied at once through PopUpRefresh.
                                                game.EditObj.AnswerChosen = 1
                                                goToCombatMove = True
                                                goToMarchMove = False
                                                PopUpRefresh()
                                                rv.SetFlag(True)
                                                Return rv
                                            End If
                                        End If
                                        ' The flags are set before the popup is queued so that
                                        ' PopUpRefresh applies combat move.
                                        goToCombatMove = True
                                        goToMarchMove = False
                                        ' The popup is queued with the ClickHere variant and the
                                        ' PopUpRefresh callback, as on the SOmode path.
                                        rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS_with_RefreshCurrentWindow, Enums.UDScode.UDS_popupShowWithClickHere)
                                        game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                        rv.SetFlag(True)
                                        Return rv
                                    End If
                                ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).moveMode = eMoveMode.combatmove Then
                                    ' With less than 25 lowest AP, the march move prompt is
                                    ' skipped and the code falls through to the plain refresh.
                                    If game.HandyFunctionsObj.GetLowestAp(game.EditObj.UnitSelected, False) >= 25 Then
                                        'goto march move
                                        tempstring = "GO TO MARCH MOVE MODE" & vbCrLf
                                        tempstring += "Switching to March Move Mode costs 25AP. Are you sure?"
                                        game.EditObj.PopupValue = 10
                                        game.EditObj.QuestionText = tempstring
                                        If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ Then
                                            game.EditObj.AnswerCount = 3
                                            game.EditObj.AnswerText(1) = "Yes"
                                            game.EditObj.AnswerTextMouseOver(1) = ""
                                            game.EditObj.AnswerText(2) = "No"
                                            game.EditObj.AnswerTextMouseOver(2) = ""
                                            game.EditObj.AnswerText(3) = "Also subordinates"
                                            ' These hover texts differ from the combat move prompt
                                            ' by adding that subordinates or parts switch only if
                                            ' they have the AP.
                                            game.EditObj.AnswerTextMouseOver(3) = "Yes, but apply same order to all direct and non-HQ subordinates. If they have the AP."
                                            game.EditObj.warningshown = True
                                        ElseIf (game.HandyFunctionsObj.GetHistoricalsSubUnitCount(game.Data.UnitObj(game.EditObj.UnitSelected).Historical) > 1) Then
                                            game.EditObj.AnswerCount = 3
                                            game.EditObj.AnswerText(1) = "Yes"
                                            game.EditObj.AnswerTextMouseOver(1) = ""
                                            game.EditObj.AnswerText(2) = "No"
                                            game.EditObj.AnswerTextMouseOver(2) = ""
                                            game.EditObj.AnswerText(3) = "All Parts"
                                            game.EditObj.AnswerTextMouseOver(3) = "Yes, but also the other parts of this multi-Unit. If they have the AP."
                                            game.EditObj.warningshown = True
                                        Else
                                            ' dc4_temp_warning2done is likewise shared with SOmode
                                            ' row 2.
                                            If game.EditObj.dc4_temp_warning2done = False Then
                                                game.EditObj.dc4_temp_warning2done = True
                                                game.EditObj.AnswerCount = 2
                                                game.EditObj.AnswerText(1) = "Yes"
                                                game.EditObj.AnswerTextMouseOver(1) = ""
                                                game.EditObj.AnswerText(2) = "No"
                                                game.EditObj.AnswerTextMouseOver(2) = ""
                                                game.EditObj.warningshown = True
                                            Else
                                                game.EditObj.AnswerChosen = 1
                                                goToCombatMove = False
                                                goToMarchMove = True
                                                PopUpRefresh()
                                                rv.SetFlag(True)
                                                Return rv
                                            End If

                                        End If
                                        ' These flags must be set before rv returns, because
                                        ' PopUpRefresh reads them when the popup answer arrives.
                                        goToCombatMove = False
                                        goToMarchMove = True
                                        rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS_with_RefreshCurrentWindow, Enums.UDScode.UDS_popupShowWithClickHere)
                                        game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                        rv.SetFlag(True)
                                        Return rv
                                    End If
                                End If
                                ' Reached for combat move with too little AP, and for any move
                                ' mode other than march or combat.
                                game.EditObj.udsReturnFromPopup = True
                                dostuff()
                                rv.SetFlag(True)
                                Return rv

                            Case stand2
                                ' As with stand1, a non-owned unit leaves the click unconsumed.
                                If game.Data.UnitObj(game.EditObj.UnitSelected).Regime <> game.Data.Turn Then
                                    Return rv
                                End If
                                ' This button uses a 100, 66, 33, 0, 100 cycle, unlike the 20-step
                                ' values set by code 7 and the intercept rows. The >= tests put
                                ' any in-between value into a step, so 80 becomes 66. A negative
                                ' value is left unchanged.
                                If game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire >= 100 Then
                                    game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 66
                                ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire >= 66 Then
                                    ' Example: 80 is below 100 but at least 66, so it becomes 33.
                                    ' 20 passes only the last test and becomes 100.
                                    game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 33
                                ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire >= 33 Then
                                    game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 0
                                ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire >= 0 Then
                                    game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 100
                                End If
                                game.EditObj.udsReturnFromPopup = True
                                dostuff()
                                rv.SetFlag(True)
                                Return rv


                            Case stand3
                                If game.Data.UnitObj(game.EditObj.UnitSelected).Regime <> game.Data.Turn Then
                                    Return rv
                                End If
                                ' Same defence cycle as code 2, but the new value is not copied to
                                ' the HQ chain here.
                                For temp = 0 To game.Data.UnitCounter
                                    If temp = game.EditObj.UnitSelected And (game.Data.Round = 0 Or game.Data.UnitObj(temp).Regime = game.Data.Turn) Then
                                        If game.Data.UnitObj(temp).SODefendPercent = 0 Then
                                            game.Data.UnitObj(temp).SODefendPercent = 25
                                        ElseIf game.Data.UnitObj(temp).SODefendPercent = 25 Then
                                            game.Data.UnitObj(temp).SODefendPercent = 50
                                        ElseIf game.Data.UnitObj(temp).SODefendPercent = 50 Then
                                            game.Data.UnitObj(temp).SODefendPercent = 75
                                        Else
                                            game.Data.UnitObj(temp).SODefendPercent = 0
                                        End If
                                    End If
                                Next
                                ' Unlike the other stand buttons, this one does not set
                                ' udsReturnFromPopup before the redraw.
                                dostuff()
                                rv.SetFlag(True)
                                Return rv

                            Case leftTab1
                                ' The left tabs map to view mode extra numbers 0, 101 and 102.
                                game.EditObj.SetViewModeExtraNr = 0 'setviewmodeextra
                                dostuff()

                                rv.SetFlag(True)
                                Return rv
                            Case leftTab2
                                game.EditObj.SetViewModeExtraNr = 101 'setviewmodeextra
                                dostuff()

                                rv.SetFlag(True)
                                Return rv
                            Case leftTab3
                                game.EditObj.SetViewModeExtraNr = 102 'setviewmodeextra
                                dostuff()

                                rv.SetFlag(True)
                                Return rv

                            ' sfid1 flips the list mode from whatever view is showing. midTab1
                            ' flips it only when view 0 is already shown.
                            Case sfid1 'toggle between view squad stuff and status
                                game.EditObj.SubformationListMode = Not (game.EditObj.SubformationListMode)
                                dostuff()
                                rv.SetFlag(True)
                                Return rv
                            Case sfid3 'next page list
                                ' No bound is applied to pageNr in this handler by either page
                                ' button, so repeated clicks on sfid2 can take it below zero.
                                pageNr = pageNr + 1
                                dostuff()
                                rv.SetFlag(True)
                                Return rv
                            Case sfid2 'prev page list
                                pageNr = pageNr - 1
                                dostuff()
                                rv.SetFlag(True)
                                Return rv
                            Case midTab1 'toggle between view squad stuff and status
                                ' midTab1 toggles the list mode only when view 0 is already
                                ' showing. From any other view it just switches to view 0.
                                If game.EditObj.SetViewMode = 0 Then
                                    game.EditObj.SubformationListMode = Not (game.EditObj.SubformationListMode)
                                End If
                                game.EditObj.SetViewMode = 0
                                dostuff()
                                rv.SetFlag(True)
                                Return rv
                            Case midTab2
                                ' Views 1 to 3 are set without touching SubformationListMode.
                                game.EditObj.SetViewMode = 1
                                dostuff()
                                rv.SetFlag(True)
                                Return rv
                            Case midTab3
                                game.EditObj.SetViewMode = 2
                                dostuff()
                                rv.SetFlag(True)
                                Return rv
                            Case midTab4
                                game.EditObj.SetViewMode = 3
                                dostuff()
                                rv.SetFlag(True)
                                Return rv
                            Case midTab5
                                ' midTab5 and midTab6 set SetViewMode4, a value separate from the
                                ' SetViewMode written by the first four tabs. The extra tab's cue
                                ' 2 branch tests it against 100.
                                game.EditObj.SetViewMode4 = 0
                                dostuff()
                                rv.SetFlag(True)
                                Return rv
                            Case midTab6
                                game.EditObj.SetViewMode4 = 1
                                dostuff()
                                rv.SetFlag(True)
                                Return rv

                            Case extraTabId
                                ' The extra tab reacts only when RuleVar(440) is 1. Otherwise the
                                ' click is returned unconsumed.
                                If game.Data.RuleVar(440) = 1 Then
                                    ' Click returns an event id. Only a positive id runs an event.
                                    temp = SubPartList(j).Click(x - SubPartX(j), y - SubPartY(j), 1)
                                    ' Only a positive event id runs anything. A result of 0 or
                                    ' less goes straight to marking the subpart.
                                    If temp > 0 Then
                                        ' The popup text is cleared before the event runs, so the
                                        ' length test further down sees only text written by this
                                        ' event.
                                        game.EditObj.UDSpopupText = ""
                                        ' The wait cursor stays on for the event call. It is reset
                                        ' to the default right after the edit area is restored.
                                        formref.Cursor = System.Windows.Forms.Cursors.WaitCursor
                                        ' AreaX and AreaY are saved, pointed at the selected hex
                                        ' while the event runs, and then restored. The restore
                                        ' must follow the event call, or the edit area would stay
                                        ' on the selected hex.
                                        qx = game.EditObj.AreaX
                                        qy = game.EditObj.AreaY
                                        game.EditObj.AreaX = game.SelectX 'used problematisch te zijn
                                        game.EditObj.AreaY = game.SelectY
                                        ' The event id from the tab is run with every other
                                        ' argument 0 or False.
                                        game.EventRelatedObj.DoCheckSpecificEvent(temp, 0, 0, 0, 0, 0, 0, 0, 0, False)
                                        game.EditObj.AreaX = qx
                                        game.EditObj.AreaY = qy
                                        formref.Cursor = System.Windows.Forms.Cursors.Default

                                        ' The event's POPUP key is read into t. The interfaceCue
                                        ' branches run only when t is below 1. t equal to 2 asks
                                        ' for a road destination. Otherwise any popup text longer
                                        ' than one character is shown as popup 21. If none of
                                        ' these apply, the cue is reset to 0.
                                        t = VB.Val(game.EventRelatedObj.CheckUDSKey("POPUP", "", 0, 0))
                                        ' Cue 2 restores the window. When SetViewMode4 is above
                                        ' 100, it also reapplies the extra view mode and redraws
                                        ' the parent.
                                        If game.EditObj.interfaceCue = 2 And t < 1 Then
                                            ' The cue is cleared before commands are queued, so
                                            ' the next click starts from cue 0.
                                            game.EditObj.interfaceCue = 0
                                            If game.EditObj.SetViewMode4 > 100 Then
                                                rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS, Enums.UDScode.UDS_RestoreCurrentWindow)
                                                rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS, Enums.UDScode.messageSETVIEWEXTRAMODE)
                                                rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS, Enums.UDScode.redrawOwnSubPartsParent)
                                                rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS, Enums.UDScode.resetindexes)
                                                rv.SetFlag(True)
                                                Return rv
                                            Else
                                                rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS, Enums.UDScode.UDS_RestoreCurrentWindow)
                                                rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS, Enums.UDScode.resetindexes)
                                                rv.SetFlag(True)
                                                Return rv
                                            End If

                                        ElseIf game.EditObj.interfaceCue = 3 And t < 1 Then
                                            ' Cue 3 rebuilds the extra tab in place and queues no
                                            ' commands. The click is still consumed.
                                            game.EditObj.interfaceCue = 0
                                            ' The old extra tab is removed before it is rebuilt.
                                            ' extraTabId must take the id returned by AddSubPart,
                                            ' because later clicks are matched against it.
                                            RemoveSubPart(extraTabId)
                                            ' The division gives a Double, which is rounded when
                                            ' stored in the Integer k under Option Strict Off. For
                                            ' example w 1280 gives k 128 and a left edge of 0. w
                                            ' 1281 gives 128.5, which rounds to 128.
                                            k = (w - 1024) / 2
                                            ' The same position and 1280 by 210 size are passed
                                            ' both to UDSPartClass and to AddSubPart.
                                            extraTabId = AddSubPart(New UDSPartClass(game, 1280, 210, game.EditObj.UDSbottomText, _
                                                                OwnBitmap, k - 128, 7, True, False, False, False, False, False _
                                                                ), k - 128, 7, 1280, 210, 1)
                                            rv.SetFlag(True)
                                            Return rv
                                        ElseIf game.EditObj.interfaceCue = 4 And t < 1 Then
                                            game.EditObj.interfaceCue = 0
                                            ' Cue 4 first centres the map on the selected hex with
                                            ' the third argument True. It then rebuilds the tab as
                                            ' cue 3 does and queues the four refresh commands.
                                            game.HandyFunctionsObj.CenterOnXY(game.SelectX, game.SelectY, True, -1, -1)
                                            RemoveSubPart(extraTabId)
                                            k = (w - 1024) / 2
                                            extraTabId = AddSubPart(New UDSPartClass(game, 1280, 210, game.EditObj.UDSbottomText, _
                                                                OwnBitmap, k - 128, 7, True, False, False, False, False, False _
                                                                ), k - 128, 7, 1280, 210, 1)
                                            rv.SetFlag(True)
                                            ' The flag is set before these commands are added.
                                            ' Both happen before rv is returned, so their order
                                            ' makes no difference to what the caller receives.
                                            rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS, Enums.UDScode.UDS_RestoreCurrentWindow)
                                            rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS, Enums.UDScode.messageUNITACTIONOK) 'messagechangeunit
                                            rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS, Enums.UDScode.messageDOALLCONTENTS)
                                            rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS, Enums.UDScode.resetindexes)
                                            Return rv
                                        ElseIf t = 2 Then
                                            ' A POPUP value of 2 asks for a road destination.
                                            ' Popup 1 opens with DoCardSlot and HandCard both at
                                            ' -1.
                                            game.EditObj.QuestionText = "Road to where?"
                                            game.EditObj.DoCardSlot = -1
                                            game.EditObj.HandCard = -1
                                            game.EditObj.PopupValue = 1
                                            rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS_with_RefreshCurrentWindow, Enums.UDScode.UDS_popup)
                                            game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                            rv.SetFlag(True)
                                            Return rv
                                        ElseIf game.EditObj.UDSpopupText.Length > 1 Then
                                            game.EditObj.PopupValue = 21
                                            rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS_with_RefreshCurrentWindow, Enums.UDScode.UDS_popup)
                                            game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                            rv.SetFlag(True)
                                            Return rv
                                        Else
                                            ' No popup and no cue branch applied, so any leftover
                                            ' cue is cleared.
                                            game.EditObj.interfaceCue = 0
                                        End If


                                    End If
                                    ' Reached when the event id was 0 or less, or when the event
                                    ' left no popup or cue to handle.
                                    SubPartFlag(j) = True


                                    ' The click is consumed whenever RuleVar(440) is 1, whether or
                                    ' not an event ran.
                                    rv.SetFlag(True)
                                    Return rv
                                End If
                                ' With RuleVar(440) other than 1, the extra tab's click is
                                ' returned unconsumed.
                                Return rv
                            Case rlistid 'szlistbox
                                ' A list value of 99999 stands for no detail and becomes -1.
                                ' Negative results are ignored, and the detail changes only on the
                                ' troop tab.
                                temp = SubPartList(j).Click(x - SubPartX(j), y - SubPartY(j), 1)
                                If temp > -1 Then
                                    If temp = 99999 Then
                                        temp = -1
                                    End If
                                    ' Outside the troop tab, a list click is consumed but detailnr
                                    ' is left as it is.
                                    If viewingtrooptab Then
                                        detailnr = temp
                                        DoRefresh()
                                    End If
                                End If
                                ' rlistid consumes the click whether or not an entry was hit.
                                rv.SetFlag(True)
                                Return rv
                            Case rlist4id 'szlistbox
                                ' rlist4id and rlist5id behave exactly like rlistid and write the
                                ' same detailnr.
                                temp = SubPartList(j).Click(x - SubPartX(j), y - SubPartY(j), 1)
                                If temp > -1 Then
                                    If temp = 99999 Then
                                        temp = -1
                                    End If
                                    If viewingtrooptab Then
                                        detailnr = temp
                                        'changefocus
                                        DoRefresh()
                                    End If
                                End If
                                rv.SetFlag(True)
                                Return rv
                            Case rlist5id 'szlistbox
                                temp = SubPartList(j).Click(x - SubPartX(j), y - SubPartY(j), 1)
                                If temp > -1 Then
                                    If temp = 99999 Then
                                        temp = -1
                                    End If
                                    If viewingtrooptab Then
                                        detailnr = temp
                                        'changefocus
                                        DoRefresh()
                                    End If
                                End If
                                rv.SetFlag(True)
                                Return rv
                            Case rlist2id 'szlistbox
                                temp = SubPartList(j).Click(x - SubPartX(j), y - SubPartY(j), 1)
                                ' This list opens the subformation popup for the clicked entry,
                                ' without any 99999 mapping.
                                If viewingtrooptab Then
                                    ' Only a result of 0 or more selects an entry and opens the
                                    ' popup. SFSelected and detailnr2 both take that value.
                                    If temp > -1 Then
                                        game.EditObj.SFSelected = temp
                                        detailnr2 = temp
                                        ' Popup 6 is the same subformation popup opened by the
                                        ' squad band.
                                        DrawMod.TGame.EditObj.PopupValue = 6
                                        rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS_with_RefreshCurrentWindow, Enums.UDScode.UDS_popup)
                                        game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                        rv.SetFlag(True)
                                    End If
                                End If
                                ' The list's top item is recorded on every click, even when
                                ' nothing was selected.
                                detailnr2Top = CType(SubPartList(j), ListSubPartClass).TopItem

                                ' This list consumes the click even outside the troop tab or when
                                ' no entry was hit.
                                rv.SetFlag(True)

                                Return rv
                            Case rlist3id 'szlistbox
                                ' rlist3id follows the rlistid pattern but stores its result in
                                ' detailnr3.
                                temp = SubPartList(j).Click(x - SubPartX(j), y - SubPartY(j), 1)
                                If temp > -1 Then
                                    If temp = 99999 Then
                                        temp = -1
                                    End If
                                    If viewingtrooptab Then
                                        detailnr3 = temp
                                        'changefocus
                                        DoRefresh()
                                    End If
                                End If
                                rv.SetFlag(True)
                                Return rv
                            ' The hand slot is cardsel minus 5000, so cardsel must hold a
                            ' 5000-band code here. For example cardsel 5003 gives slot 3.
                            Case playcardid 'playcard
                                temp = game.Data.UnitObj(game.EditObj.UnitSelected).Historical
                                game.EditObj.HandCard = game.Data.HistoricalUnitObj(temp).HandCard(cardsel - 5000)

                                ' t receives the same card number as HandCard, read from the same
                                ' slot.
                                t = game.Data.HistoricalUnitObj(game.Data.UnitObj(game.EditObj.UnitSelected).Historical).HandCard(cardsel - 5000)
                                ' Popup 2 is the hand card popup also used by the zoom bands.
                                game.EditObj.PopupValue = 2
                                rv.AddCommand(WindowReturnClass.ECommand.DoNextAfterUDS_with_RefreshCurrentWindow, Enums.UDScode.UDS_popup)
                                game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)

                                rv.SetFlag(True)
                                Return rv
                        End Select
                        ' The first subpart hit whose id matches no case ends the search
                        ' unconsumed. Later subparts are not tested.
                        Return rv
                    End If
                End If
            Next

            ' No subpart was hit, so the click is left unconsumed.
            rv.SetFlag(False)
            Return rv
        End If
        ' Reached when SubPartCounter is below 0. The subpart pass is skipped and the click stays
        ' unconsumed.
        rv.SetFlag(False)
        Return rv
    End Function

End Class
