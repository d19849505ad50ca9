' Lets the player pick which of their own units join an attack on the selected hex, and shows
' eligible units, chosen attackers, visible defenders, modifier estimates, combat totals and an
' odds banner. The constructor saves editor settings, then runs Setup to fill the eligible list
' before View draws it. View starts a background thread running Go, which builds the combat
' preview outside the UI path. handleTimer polls for that thread to finish and redraws without
' restarting it. The click and key handlers call BreakOff before they change the attacker set,
' then redraw or leave with command 6 and restore the saved settings.
Option Strict Off
Option Explicit On

Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports System.Drawing.Text

''' <summary>
''' Draws into its own 1280 by 768 bitmap. Each View rebuilds every sub-part and mouse rectangle
''' from scratch, so the stored ids and hit areas only hold until the next redraw.
''' </summary>
Public Class CombatSelectWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' Sub-part ids of the buttons added by View; zero means the button is not present, and View
    ''' removes any non-zero id before adding it again.
    ''' </summary>
    Private okid As Integer
    Private cancelid As Integer


    Private switchId As Integer


    Private oktextid As Integer
    ''' <summary>
    ''' Clicking ok1id, ok2id or ok3id sets attackTypeOption to 1, 2 or 3; okid leaves it at 0.
    ''' </summary>
    Private ok1id As Integer
    Private ok2id As Integer
    Private ok3id As Integer
    Private ok4id As Integer
    Private mapButId As Integer
    Private UL As UnitList
    Private DL As UnitList
    Private oldUnitSelected As Integer
    ''' <summary>
    ''' The selection as it was when the window opened; the Cancel button puts it back when
    ''' udsUnitOrderMode is not above zero, undoing the constructor's move to OrderX/OrderY.
    ''' </summary>
    Private oldSelectx As Integer
    Private oldSelecty As Integer

    ''' <summary>
    ''' HideUnit and SpreadUnit as they were on entry; every exit path (Esc, Space, attack buttons,
    ''' Cancel, Map) writes them back.
    ''' </summary>
    Private oldMode1 As Integer
    Private oldMode2 As Boolean
    Private oldTempCoordList As CoordList
    Private oldTempCoordLastMoveList As CoordList
    Private rlistobj As ListClass
    Private rlist2obj As ListClass
    Private rlistid As Integer
    Private rlist2id As Integer
    ''' <summary>
    ''' Worker that runs Go. View creates it only when no calculation is marked as started;
    ''' handleTimer and BreakOff join it.
    ''' </summary>
    Private oddsThread As System.Threading.Thread
    ''' <summary>
    ''' Go and View wait for and claim oddsThreadBlock inside this lock, so only one of them can
    ''' claim the flag at a time.
    ''' </summary>
    Private oddsLock As New Object
    ''' <summary>
    ''' Busy flag held while Go swaps in a new preview, while View reads preview to draw it, and
    ''' while BreakOff tears the thread down; the others spin in 1 ms sleeps until it drops back to
    ''' False.
    ''' </summary>
    Public oddsThreadBlock As Boolean
    ''' <summary>
    ''' Stats list that View draws the modifier icons and odds from. It starts empty, so the first
    ''' View shows no modifiers and the banner reads "calculating...".
    ''' </summary>
    Public preview As SimpleStringList
    ''' <summary>
    ''' Raw result of CombatPreviewStats. It is filled outside the busy flag, so only the assignment
    ''' to preview needs the flag.
    ''' </summary>
    Public previewTemp As SimpleStringList

    ''' <summary>
    ''' Records the editor state to restore later, switches on SpreadUnit, points the selection at
    ''' the attack target and resets the odds flags. It then runs Setup before View, because View
    ''' reads the eligible list that Setup builds.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 1280, 768, 8, -1)
        oldMode1 = game.EditObj.HideUnit
        oldMode2 = game.EditObj.SpreadUnit
        game.EditObj.SpreadUnit = True
        oldUnitSelected = game.EditObj.UnitSelected
        oldSelectx = game.SelectX
        oldSelecty = game.SelectY
        ' When udsUnitOrderMode is below 1, the target hex is taken from OrderX/OrderY. Otherwise
        ' the current selection already is the target.
        If game.EditObj.udsUnitOrderMode < 1 Then
            game.SelectX = game.EditObj.OrderX
            game.SelectY = game.EditObj.OrderY
        End If

        oldTempCoordList = game.EditObj.TempCoordList
        oldTempCoordLastMoveList = game.EditObj.TempCoordListLastMove

        preview = New SimpleStringList
        ' Both flags must start False so the first View starts a fresh preview thread and
        ' handleTimer does not join a thread that was never created.
        game.EditObj.OddsCalcFinished = False
        game.EditObj.OddsCalcStarted = False


        Setup()

        View()
    End Sub

    ''' <summary>
    ''' Eligible attackers built by Setup. For regular attacks each entry's data is result.Data from
    ''' CanDoLandAttack2, which View shows as a partial-attack percentage when it lies between 1 and
    ''' 99. Ranged entries are added with the unit number only.
    ''' </summary>
    Private EL As UnitList

    ''' <summary>
    ''' Rebuilds the eligible list and the tempCanAttack marks for the current OrderType, then drops
    ''' chosen attackers that are no longer eligible. The Switch button calls it again after
    ''' changing the order type.
    ''' </summary>
    Public Sub Setup()

        EL = New UnitList

        Dim y As Integer = 0

        ' Clears the mark on every unit first, so units marked for the previous order type do not
        ' survive into this one.
        For x As Integer = 0 To game.Data.UnitCounter
            game.Data.UnitObj(x).tempCanAttack = False
        Next

        Dim xx As Integer
        Dim yy As Integer
        Dim x1 As Integer
        Dim y1 As Integer
        Dim d As Integer
        Dim h As Coordinate
        Dim found As Integer
        Dim c As Coordinate
        Dim uid As Integer
        Dim result As OrderResult
        Dim hx As Integer

        Dim z As Integer
        Dim ud As UnitDataClass
        Dim fargrans As Integer
        Dim engrans As Integer
        Dim mdv As Integer
        Dim dist As Integer
        Dim maxDist As Integer

        ' c is the target hex. The regular branch passes it to CanDoLandAttack2; the ranged branch
        ' measures distances from it.
        c.x = game.SelectX
        c.y = game.SelectY

        ' Regular attack: only units standing in the six hexes next to the target are candidates.
        If game.EditObj.OrderType = 2 Then
            'regular attack
            For d = 1 To 6
                ' HexNeighbour takes directions 1 to 6, and onmap is False for neighbours beyond
                ' the map edge; those are skipped.
                h = game.HandyFunctionsObj.HexNeighbour(game.SelectX, game.SelectY, 0, d)
                If h.onmap = True Then
                    For z = 0 To game.Data.MapObj(0).HexObj(h.x, h.y).UnitCounter
                        uid = game.Data.MapObj(0).HexObj(h.x, h.y).UnitList(z)
                        ' A unit must reach at least RuleVar(307) power points before
                        ' CanDoLandAttack2 is even asked.
                        If game.Data.RuleVar(307) <= game.HandyFunctionsObj.GetPowerPtsAbsolute(uid) Then
                            ' result.OK decides eligibility. result.Data is kept with the unit in
                            ' EL and becomes the percentage badge in View.
                            result = game.HandyFunctionsObj.CanDoLandAttack2(uid, c)
                            If result.OK Then
                                EL.add(uid, result.Data, -1, -1)
                                game.Data.UnitObj(uid).tempCanAttack = True
                            End If
                        End If
                    Next
                End If
            Next

        End If


        ' Ranged attack: scans a 33 by 33 square (16 hexes each way) around the target for own
        ' units whose range reaches it.
        If game.EditObj.OrderType = 11 Then
            'ranged attack
            Dim sx As Integer = c.x
            Dim sy As Integer = c.y
            Dim scanRange As Integer = 16

            For x As Integer = sx - scanRange To sx + scanRange
                For y = sy - scanRange To sy + scanRange
                    x1 = x
                    y1 = y
                    ' Columns wrap around the map horizontally. With MapWidth 99 (columns 0 to
                    ' 99), x = 101 becomes 1 and x = -2 becomes 99 - 1 = 98. Rows do not wrap; the
                    ' bounds test below drops them.
                    If x1 > game.Data.MapObj(0).MapWidth Then x1 -= game.Data.MapObj(0).MapWidth + 1
                    If x1 < 0 Then x1 = game.Data.MapObj(0).MapWidth - (System.Math.Abs(x1) - 1)

                    If x1 >= 0 And y1 >= 0 And x1 <= game.Data.MapObj(0).MapWidth And y1 <= game.Data.MapObj(0).MapHeight Then
                        ' Only hexes owned by the side whose turn it is and holding at least one
                        ' unit are searched.
                        If game.Data.MapObj(0).HexObj(x1, y1).Regime = game.Data.Turn And game.Data.MapObj(0).HexObj(x1, y1).UnitCounter > -1 Then
                            ' Here uid is the slot index in the hex's unit list, and found is the
                            ' unit number taken from that slot.
                            For uid = 0 To game.Data.MapObj(0).HexObj(x1, y1).UnitCounter
                                found = game.Data.MapObj(0).HexObj(x1, y1).UnitList(uid)
                                If InStr(game.Data.UnitObj(found).Name.ToLower, "stug") > 0 Then
                                    found = found
                                End If
                                ' The presence check stops a unit from being added twice, which
                                ' can happen when the map is narrower than the 33-column scan and
                                ' wrapped columns repeat.
                                If game.Data.UnitObj(found).Regime = game.Data.Turn And game.Data.UnitObj(found).PreDef = -1 And Not EL.CheckIfPresent(found) Then
                                    If game.HandyFunctionsObj.GetLowestAp(found) >= 10 Then 'must be able to attack

                                        'check if in response range
                                        dist = game.HandyFunctionsObj.Distance(sx, sy, 0, x1, y1, 0)

                                        ' Artillery range and direct-fire range are both measured
                                        ' for the unit, and the longer one decides reach.
                                        fargrans = game.HandyFunctionsObj.GetMaxArtRange(found, 0)
                                        engrans = game.HandyFunctionsObj.GetMaxDirectRange(found, 0)
                                        ' Direct range only counts if SetTempLos, computed from
                                        ' the unit's position out to that range, marks the target
                                        ' hex as visible. Otherwise it drops to 0 and only
                                        ' artillery range applies. This call overwrites the shared
                                        ' EditObj.TempLos(0).
                                        If engrans > 0 Then

                                            game.HandyFunctionsObj.SetTempLos(game.Data.UnitObj(found).X, game.Data.UnitObj(found).Y, engrans, False)
                                            If game.EditObj.TempLos(0).Value(sx, sy) <= 0 Then
                                                engrans = 0
                                            End If



                                        End If
                                        ' Example: artillery range 0 and direct range 3 with the
                                        ' target at distance 2 but out of sight gives maxDist 0,
                                        ' so the unit is left out.
                                        maxDist = System.Math.Max(fargrans, engrans)

                                        If dist <= maxDist Then
                                            EL.add(found)
                                            game.Data.UnitObj(found).tempCanAttack = True
                                        End If

                                    End If
                                End If
                            Next
                        End If

                    End If

                Next

            Next


        End If

        ' Walks TempUnitList from the end so that removing an entry does not shift the ones still
        ' to be visited. Attackers chosen under the other order type that fail here are dropped.
        For x As Integer = game.EditObj.TempUnitList.counter To 0 Step -1
            If game.Data.UnitObj(game.EditObj.TempUnitList.unr(x)).tempCanAttack = False Then
                game.EditObj.TempUnitList.remove(game.EditObj.TempUnitList.unr(x))
            End If
        Next

        ' Published for other code to use; every exit path sets it back to Nothing.
        game.EditObj.TempPossibleUnitList = EL
    End Sub


    ''' <summary>
    ''' Sub-parts with a description take priority. After them, the first mouse rectangle containing
    ''' the point supplies the tip. Edges are excluded because every comparison is strict.
    ''' </summary>
    Public Overrides Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)


        MyBase.HandleToolTip(x, y)

        Dim i, i2 As Integer

        If SubPartCounter > -1 Then
            For i = 0 To SubPartCounter
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                    SubPartList(i).DescriptInfo(x - SubPartX(i), y - SubPartY(i))
                    ' A sub-part under the cursor with no description text does not stop the
                    ' search, so a mouse rectangle beneath it can still supply the tip.
                    If SubPartList(i).Descript > "" Then
                        game.EditObj.TipButton = True
                        game.EditObj.TipTitle = ""
                        game.EditObj.TipText = SubPartList(i).Descript
                        Exit Sub
                    End If
                End If
            Next
        End If


        ' TipButton is only raised for rectangles registered with a positive data value, which
        ' View uses for unit cells (10000 plus the unit number). Title and text are set either
        ' way.
        For i2 = 0 To MouseCounter
            If x > MouseRect(i2).X And x < MouseRect(i2).X + MouseRect(i2).Width And y > MouseRect(i2).Y And y < MouseRect(i2).Y + MouseRect(i2).Height Then
                If MouseData(i2) > 0 Then
                    game.EditObj.TipButton = True
                End If
                game.EditObj.TipTitle = MouseTitle(i2)
                game.EditObj.TipText = MouseText(i2)
                Exit Sub
            End If
        Next


    End Sub



    ''' <summary>
    ''' Polled by the window system. It acts only once the worker has set OddsCalcFinished.
    ''' </summary>
    Public Overrides Function handleTimer() As WindowReturnClass


        Dim subReturn As New WindowReturnClass


        If game.EditObj.OddsCalcFinished Then

            ' Waits for Go to return, so the new preview is fully in place before the redraw.
            oddsThread.Join()
            oddsThread.Abort()

            ' Cleared so that the next tick does not join and redraw again.
            game.EditObj.OddsCalcFinished = False
            ' Passing False stops View from starting another thread; otherwise each finished
            ' calculation would trigger a new one without end.
            View(False)
            ' The flag comes back True only on the tick that redrew; every other tick returns a
            ' fresh, untouched result.
            subReturn.SetFlag(True)


            Return subReturn

        End If


        Return subReturn
    End Function

    ''' <summary>
    ''' Thread body. It builds preview statistics for the current target, swaps them into preview
    ''' under the busy flag, then raises OddsCalcFinished for handleTimer.
    ''' </summary>
    Public Sub Go()
        ' The slow calculation runs before the flag is claimed, so View is not held up while it
        ' runs.
        previewTemp = game.HandyFunctionsObj.CombatPreviewStats(game.SelectX, game.SelectY)

        ' Waiting and claiming happen inside the lock, so View's identical block cannot claim the
        ' flag at the same moment.
        SyncLock oddsLock
            Do While oddsThreadBlock
                System.Threading.Thread.Sleep(1)
            Loop
            oddsThreadBlock = True
        End SyncLock
        ' View claims the same flag before reading preview, so it sees either the previous list or
        ' this one, never a swap in progress.
        preview = previewTemp.Clone
        ' Started drops back to False here, so a View after this point may start a new
        ' calculation. Finished stays True until handleTimer consumes it.
        DrawMod.TGame.EditObj.OddsCalcFinished = True
        DrawMod.TGame.EditObj.OddsCalcStarted = False
        oddsThreadBlock = False


    End Sub


    ''' <summary>
    ''' Stops any running preview calculation and resets the odds flags. Handlers call it before
    ''' changing the attacker set, switching order type or closing, so no stale result arrives
    ''' later. It requires oddsThread to exist, which holds after the constructor's first View.
    ''' </summary>
    Public Sub BreakOff()
        ' Lets a current holder of the busy flag, Go or View, finish its section before the thread
        ' is touched.
        Do While oddsThreadBlock
            System.Threading.Thread.Sleep(1)
        Loop

        ' Abort is only attempted while a calculation is marked as running, and any exception from
        ' it is ignored.
        If game.EditObj.OddsCalcStarted = True Then
            Try
                oddsThread.Abort()
            Catch ex As Exception

            End Try

        End If
        ' The flag is held across the Join so that View does not read preview while the thread is
        ' ending.
        oddsThreadBlock = True
        oddsThread.Join()
        ' Both flags are reset, so the next View starts a new thread and handleTimer does not act
        ' on the abandoned run.
        DrawMod.TGame.EditObj.OddsCalcFinished = False
        DrawMod.TGame.EditObj.OddsCalcStarted = False
        oddsThreadBlock = False
    End Sub
    ''' <summary>
    ''' Redraws the whole window: the hex mini-map, enemy, eligible and attacking unit panels,
    ''' modifier estimates, odds banner, combat totals table and buttons. With restartPreview True
    ''' it also starts a preview thread when none is running.
    ''' </summary>
    Public Sub View(Optional ByVal restartPreview As Boolean = True)
        Dim i As Integer

        Dim b As Color
        Dim recontext As String
        Dim iconTitle As String
        Dim combatCount As Integer
        Dim hadConf As Boolean


        ' Old buttons are removed before new ones are added, and each id is zeroed so that a later
        ' redraw does not remove it twice.
        If cancelid > 0 Then
            RemoveSubPart(cancelid)
            cancelid = 0
        End If

        If mapButId > 0 Then
            RemoveSubPart(mapButId)
            mapButId = 0
        End If


        If okid > 0 Then
            RemoveSubPart(okid)
            okid = 0
        End If

        If ok1id > 0 Then
            RemoveSubPart(ok1id)
            ok1id = 0
        End If
        If ok2id > 0 Then
            RemoveSubPart(ok2id)
            ok2id = 0
        End If
        If ok3id > 0 Then
            RemoveSubPart(ok3id)
            ok3id = 0
        End If
        If ok4id > 0 Then
            RemoveSubPart(ok4id)
            ok4id = 0
        End If

        If switchId > 0 Then
            RemoveSubPart(switchId)
            switchId = 0
        End If

        ' Mouse rectangles are rebuilt below. HandleMouseClick and HandleToolTip match against
        ' whatever was registered by the last View.
        ClearMouse()

        NewBackGroundAndClearAll(1280, 768)
        Dim g As Graphics
        g = Graphics.FromImage(Me.OwnBitmap)

        g.Clear(Color.Transparent)



        ' A new thread starts only when no calculation is marked as started. handleTimer passes
        ' False so that showing a finished result does not start another one.
        If game.EditObj.OddsCalcStarted = False And restartPreview = True Then

            game.EditObj.OddsCalcStarted = True
            oddsThread = New System.Threading.Thread(AddressOf Go)
            oddsThread.Start()

        End If

        ' Frame and translucent backing blocks for the upper and lower halves; the opaque block at
        ' 408,180 is the odds area behind the hex mini-map.
        DrawMessFrame(OwnBitmap, g, 40, 60, 1200, 688)


        'main background
        DrawBlock(g, 45, 66, 1180, 209, 0, 0, 0, 128)


        DrawBlock(g, 45, 66, 1180, 188, 0, 0, 0, 128)
        DrawBlock(g, 45, 499, 1180, 234, 0, 0, 0, 128)


        'odds
        DrawBlock(g, 443, 195, 410, 320, 0, 0, 0, 255)

        DrawBlock(g, 408, 180, 463, 364, 0, 0, 0, 255)
        DrawRectangle(g, 408, 180, 463, 364, 255, 255, 255)

        Dim recon As Integer
        Dim totRec As Integer
        Dim attStackReq As Integer
        Dim defStackReq As Integer
        Dim artRange As Integer
        Dim directRange As Integer
        Dim reconBlocked As Boolean
        Dim cellHeight As Integer
        Dim actualCount As Integer
        Dim tccount As Integer
        Dim extr As Integer
        Dim tempUnitList As ListClass
        Dim tempSubPart As ListSubPartClass
        Dim tempCounter As Integer
        Dim tempunitr() As Integer
        Dim tempunitr2() As Integer
        Dim unitsInZones() As Integer
        Dim dec As Integer
        Dim tempL As List(Of Integer)
        Dim def As Integer
        Dim sizeText As SizeF
        Dim text1 As String
        Dim combatType As Integer
        Dim combatResult As Integer
        Dim covTemp As Integer
        Dim Temp As Integer
        Dim tempdata1 As Integer
        Dim tempdata2 As Integer
        Dim tempdata3 As Integer
        Dim tempSfTotEx As Integer
        Dim tempSfTotInc As Integer
        Dim tempSfQtyEx As Double
        Dim attSfTotEx As Integer
        Dim defSfTotEx As Integer
        Dim attSfQtyEx As Double
        Dim defSfQtyEx As Double
        Dim ReconRand As Single
        ReconRand = 1.0!
        Dim MaxRand As Single
        maxRand = 0.2!
        Dim fraction As Single

        Dim attSfCmdrRtg As Integer
        Dim defSfCmdrRtg As Integer
        Dim tempData As UnitDataClass

        Dim attHAOK As Boolean
        Dim defHAOK As Boolean
        Dim defUnitistected As Boolean

        Dim defTerrainType As Integer
        Dim defLandscape As Integer
        Dim defteen As Coordinate

        Dim defenInView As Integer
        Dim precisionOdds As Single
        Dim oddsColor As Color

        Dim count1 As Integer
        Dim count2 As Integer
        Dim XX As Integer
        Dim yy As Integer
        Dim x As Integer
        Dim y As Integer
        Dim z As Integer
        Dim dist As Integer
        Dim look As Boolean
        Dim sum As Integer
        Dim value As Integer
        Dim uid As Integer
        Dim dualX As Integer
        Dim dualY As Integer
        Dim unitX As Integer
        Dim unitY As Integer

        Dim bitmap As Bitmap
        Dim bitmap2 As Bitmap
        Dim gr2 As Graphics
        Dim temppoint As Coordinate
        Dim x1 As Integer
        Dim y1 As Integer

        Dim h As Integer



        Dim OX As Integer
        Dim OY As Integer

        Dim uRot As Boolean

        Dim tempbool As Boolean
        Dim c As Coordinate
        Dim grid As Integer


        ' UnitCounter is the last index, so adding 1 gives the number of units in the target hex;
        ' the same holds for EL.counter.
        Dim en As Integer = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter + 1
        Dim friends As Integer = Me.EL.counter + 1
        Dim max As Integer = System.Math.Max(en, friends)

        ' When both sides have at most 8 units, manySpam is True and the panels use 76-pixel icons
        ' in two rows of four. With 9 or more on either side they use 37-pixel icons, six to a
        ' row.
        Dim manySpam As Boolean = False
        If max > 8 Then
            manySpam = False
        Else
            manySpam = True
        End If


        sizeText = New SizeF()
        text1 = "???"
        If game.EditObj.OrderType = 2 Then
            text1 = "Regular Attack"
        End If
        If game.EditObj.OrderType = 11 Then
            text1 = "Ranged Attack"
        End If
        ' Measured so the title can be centred on x = 640, the middle of the 1280-pixel window.
        sizeText = g.MeasureString(text1, game.marcFont1)
        DrawBlock(g, 450, 30, 376, 70, 0, 0, 0, 255)
        DrawRectangle(g, 450, 30, 376, 70, 255, 255, 255, 255, 2)
        DrawTextColouredMarc(g, text1, game.marcFont1, 640 - sizeText.Width / 2, 50, Color.White)


        'HEX 1
        TGame.EditObj.MapPopupMode = True

        ' The target hex goes at 136,152 inside a 400 by 400 scratch bitmap. Neighbours sit 106
        ' pixels across and 48 or 96 pixels up or down, matching the hit boxes in
        ' HandleMouseClick.
        Dim tempstart As Integer = 136
        Dim tempstart2 As Integer = 152
        Dim startX As Integer = tempstart
        Dim startY As Integer = tempstart2
        Dim bm1 As New Bitmap(400, 400, Imaging.PixelFormat.Format32bppPArgb)
        bm1.SetResolution(DPIx, DPIy)
        Dim gr1 As Graphics = Graphics.FromImage(bm1)
        ' SourceCopy makes the clear really transparent. SourceOver is restored so that each hex
        ' tile blends onto the ones drawn before it.
        gr1.CompositingMode = CompositingMode.SourceCopy
        gr1.Clear(Color.Transparent)
        gr1.CompositingMode = CompositingMode.SourceOver
        Dim bm2 As New Bitmap(128, 96, Imaging.PixelFormat.Format32bppPArgb)
        bm2.SetResolution(DPIx, DPIy)
        Dim gr3 As Graphics = Graphics.FromImage(bm2)

        ' Each hex is rendered into the 128 by 96 tile bitmap bm2, then copied onto bm1 at its
        ' offset.
        TGame.CustomBitmapObj.DrawHex(game.SelectX, game.SelectY, 0, False, False, False, gr3, 0, 0, 0, 1, False, True)
        DrawSimple(gr1, bm2, startX, startY)

        ' Direction numbers are those of HexNeighbour: 1 up, 2 right-up, 3 right-down, 4 down, 5
        ' left-down, 6 left-up.
        For xx = 1 To 6 Step 1
            temppoint = TGame.HandyFunctionsObj.HexNeighbour(game.SelectX, game.SelectY, 0, xx)
            If temppoint.onmap = True Then
                startX = tempstart
                startY = tempstart2

                If xx = 1 Then ' up
                    startY = startY - 96
                ElseIf xx = 2 Then 'right up
                    startX = startX + 106
                    startY = startY - 48
                ElseIf xx = 3 Then 'right down
                    startX = startX + 106
                    startY = startY + 48
                ElseIf xx = 4 Then
                    startY = startY + 96
                ElseIf xx = 5 Then
                    startX = startX - 106
                    startY = startY + 48
                ElseIf xx = 6 Then
                    startX = startX - 106
                    startY = startY - 48
                End If
                TGame.CustomBitmapObj.DrawHex(temppoint.x, temppoint.y, 0, False, False, False, gr3, 0, 0, 0, 1, False, True)
                DrawSimple(gr1, bm2, startX, startY)

            End If

        Next

        ' Placing bm1 at 438,150 puts the target hex at 574,302 on screen, which is the base point
        ' HandleMouseClick uses for its neighbour hit boxes.
        g.DrawImage(bm1, 438, 150)
        bm1.Dispose()
        bm1 = Nothing
        gr1.Dispose()
        gr1 = Nothing

        bm2.Dispose()
        bm2 = Nothing
        gr3.Dispose()
        gr3 = Nothing

        TGame.EditObj.MapPopupMode = False

        'DRAW ENEMY FORCES

        cellHeight = 0

        startX = 842
        startY = 534
        ' With no selected hex the rest of the drawing cannot index the target hex, so the
        ' graphics object is released and drawing stops.
        If game.SelectX = -1 Then
            g.Dispose()
            Exit Sub
        End If
        defTerrainType = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType
        defLandscape = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr
        ' defenInView counts from -1, so after the loop it is the index of the last visible enemy;
        ' it stays -1 when none is visible.
        defenInView = -1
        tccount = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter

        ' At most the first 16 units in the hex (slots 0 to 15) are counted and drawn.
        If tccount > 15 Then
            tccount = 15
        End If


        For i = 0 To tccount
            uid = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitList(i)
            If game.HandyFunctionsObj.CanWeSeeUnit(uid, game.Data.Turn) > 0 Then
                defenInView = defenInView + 1
            End If
        Next





        ' The Enemy Forces panel appears only when the hex has a valid landscape type and sprite
        ' and at least one enemy is visible.
        If defTerrainType > -1 And defLandscape > -1 And defenInView > -1 Then

            DrawBlock(g, startX, startY, 371, 212, 0, 0, 0, 255)
            DrawRectangle(g, startX, startY, 371, 212, 255, 255, 255, 255, 1)



            DrawBlock(g, startX + 120, startY - 20, 137, 39, 0, 0, 0, 255)
            DrawRectangle(g, startX + 120, startY - 20, 137, 39, 255, 255, 255, 255, 1)
            text1 = "Enemy Forces"
            sizeText = g.MeasureString(text1, game.marcFont4)
            DrawTextColouredMarc(g, text1, game.marcFont4, startX + 120 + 70 - sizeText.Width / 2, startY - 10, Color.White)


            actualCount = defenInView
            ' Reset so the second pass can reuse it as the drawing slot of each visible unit.
            defenInView = -1
            tccount = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter

            If tccount > 15 Then
                tccount = 15
            End If

            For i = 0 To tccount
                uid = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitList(i)
                If game.HandyFunctionsObj.CanWeSeeUnit(uid, game.Data.Turn) > 0 Then
                    defenInView = defenInView + 1

                    If manySpam = True Then

                        ' Large layout: slots 0 to 3 form the top row and slots 4 to 7 the second
                        ' row, 84 pixels lower. For example slot 5 lands at x = 842 + 22 + 84 =
                        ' 948.
                        If defenInView <= 3 Then
                            unitX = startX + 22 + defenInView * 84
                            unitY = startY + 25
                        Else

                            unitX = startX + 22 + (defenInView - 4) * 84
                            unitY = startY + 25 + 84
                        End If

                        hadConf = False
                        If game.EditObj.UnitSelected = uid Then
                            hadConf = True
                        End If

                        TGame.CustomBitmapObj.DrawUnitBig(uid, hadConf, g, unitX, unitY, True)
                        text1 = game.Data.UnitObj(uid).Name
                        ' With a recon level below 2 the unit's name is hidden in the tooltip.
                        recon = game.HandyFunctionsObj.GetReconMinusHide(uid, game.Data.Turn, False).x
                        If recon < 2 Then
                            text1 = "Unknown Unit"
                        End If


                        ' Data 10000 plus the unit number lets HandleMouseClick recover the unit.
                        ' It only acts on units of the side whose turn it is, so enemy cells just
                        ' give tooltips.
                        AddMouse(New Rectangle(unitX, unitY, 76, 76), "ENEMY UNIT: " & text1 & " (" & game.Data.UnitObj(uid).X.ToString & "," & game.Data.UnitObj(uid).Y.ToString & ")", "Left click to select / de-select in attack participation.", 10000 + uid)

                    Else


                        ' Small layout: six icons per row, 48 pixels apart, with rows 45 pixels
                        ' apart. Slot 13 goes to the third row at x = startX + 22 + 48, y = startY
                        ' + 115. With the cap of 16 units the fourth row is not reached here.
                        If defenInView <= 5 Then
                            unitX = startX + 22 + defenInView * 48
                            unitY = startY + 25
                        ElseIf defenInView <= 11 Then
                            unitX = startX + 22 + (defenInView - 6) * 48
                            unitY = startY + 25 + 45
                        ElseIf defenInView <= 17 Then
                            unitX = startX + 22 + (defenInView - 12) * 48
                            unitY = startY + 25 + 90
                        Else
                            unitX = startX + 22 + (defenInView - 18) * 48
                            unitY = startY + 25 + 135
                        End If


                        hadConf = False
                        If game.EditObj.UnitSelected = uid Then
                            hadConf = True
                        End If

                        TGame.CustomBitmapObj.DrawUnit(uid, hadConf, g, unitX, unitY, True, -1, -1, -1, False, -1)

                        AddMouse(New Rectangle(unitX, unitY, 37, 37), "ENEMY UNIT", "Click to see its troop details.", 10000 + uid)

                    End If

                End If

            Next

        End If


        'DRAW ELIGIBLE FORCES


        cellHeight = 0

        ' The eligible panel sits at the top left and lists only units from the eligible list that
        ' are not already chosen; chosen ones move to the Attacking Forces panel.
        startX = 64
        startY = 30
        If game.SelectX = -1 Then
            g.Dispose()
            Exit Sub
        End If


        If True Then

            DrawBlock(g, startX, startY, 371, 212, 0, 0, 0, 255)
            DrawRectangle(g, startX, startY, 371, 212, 255, 255, 255, 255, 1)

            defenInView = -1


            DrawBlock(g, startX + 120, startY - 20, 137, 39, 0, 0, 0, 255)
            DrawRectangle(g, startX + 120, startY - 20, 137, 39, 255, 255, 255, 255, 1)
            text1 = "Eligible Forces"
            sizeText = g.MeasureString(text1, game.marcFont4)
            DrawTextColouredMarc(g, text1, game.marcFont4, startX + 120 + 70 - sizeText.Width / 2, startY - 10, Color.White)


            defenInView = -1

            For xx = 0 To Me.EL.counter

                uid = Me.EL.unr(xx)

                If Not game.EditObj.TempUnitList.CheckIfPresent(uid) Then

                    defenInView = defenInView + 1

                    If manySpam = True Then

                        If defenInView <= 3 Then
                            unitX = startX + 22 + defenInView * 84
                            unitY = startY + 25
                        Else

                            unitX = startX + 22 + (defenInView - 4) * 84
                            unitY = startY + 25 + 84
                        End If

                        hadConf = False
                        If game.EditObj.UnitSelected = uid Then
                            hadConf = True
                        End If


                        TGame.CustomBitmapObj.DrawUnitBig(uid, hadConf, g, unitX, unitY, True)
                        text1 = "Left click to select / de-select in attack participation."
                        ' A data value between 1 and 99 marks a partial attack. The unit gets a
                        ' percentage badge and an extra tooltip line; 0 or 100 and above show no
                        ' badge.
                        If Me.EL.data(xx) > 0 And Me.EL.data(xx) < 100 Then
                            DrawRectangle(g, unitX, unitY, 75, 75, 0, 0, 0, 200, 1)
                            DrawBlock(g, unitX + 36 - 19, unitY + 36 - 8, 38, 16, 0, 188, 200, 255)
                            DrawRectangle(g, unitX + 36 - 19, unitY + 36 - 8, 38, 16, 0, 0, 0, 200, 1)
                            DrawTextColouredConsoleCenter(g, EL.data(xx).ToString & "%", game.marcFont4, unitX + 36, unitY + 27, Color.WhiteSmoke)
                            text1 = text1 & vbCrLf & "This Unit will only be able to do a partial attack with " & EL.data(xx).ToString & "% of its troops."
                        End If
                        AddMouse(New Rectangle(unitX, unitY, 76, 76), "FRIENDLY UNIT: " & game.Data.UnitObj(uid).Name & " (" & game.Data.UnitObj(uid).X.ToString & "," & game.Data.UnitObj(uid).Y.ToString & ")", text1, 10000 + uid)

                    Else


                        If defenInView <= 5 Then
                            unitX = startX + 22 + defenInView * 48
                            unitY = startY + 25
                        ElseIf defenInView <= 11 Then
                            unitX = startX + 22 + (defenInView - 6) * 48
                            unitY = startY + 25 + 45
                        ElseIf defenInView <= 17 Then
                            unitX = startX + 22 + (defenInView - 12) * 48
                            unitY = startY + 25 + 90
                        Else
                            unitX = startX + 22 + (defenInView - 18) * 48
                            unitY = startY + 25 + 135
                        End If


                        hadConf = False
                        If game.EditObj.UnitSelected = uid Then
                            hadConf = True
                        End If

                        TGame.CustomBitmapObj.DrawUnit(uid, hadConf, g, unitX, unitY, True, -1, -1, -1, False, -1)


                        AddMouse(New Rectangle(unitX, unitY, 37, 37), "FRIENDLY UNIT: " & game.Data.UnitObj(uid).Name & " (" & game.Data.UnitObj(uid).X.ToString & "," & game.Data.UnitObj(uid).Y.ToString & ")", "Left click to select / de-select in attack participation.", 10000 + uid)

                    End If
                End If


            Next
        End If


        'PREVIEW ODDS CODE

        SyncLock oddsLock
            ' Claims the busy flag before reading preview, so Go cannot replace it mid-draw. The
            ' flag is released once the odds banner has been drawn.
            Do While oddsThreadBlock
                System.Threading.Thread.Sleep(1)
            Loop

            oddsThreadBlock = True
        End SyncLock

        x = 0
        value = 0

        sum = 0


        ' Side 1 (attacker modifiers) is drawn in the left column at x = 63. Side 0 (defender
        ' modifiers) starts at 63 + 476 - 371 + 400 = 568.
        For x = 1 To 0 Step -1

            cellHeight = 0

            dualX = 255

            defenInView = 0

            startX = 63
            If x = 0 Then
                startX = startX + 476 - 371 + 400
            End If
            startY = 255
            If x = 1 Then
                text1 = "Estimation of offensive mods"
            End If
            If x = 0 Then
                text1 = "Estimation of defensive mods"
            End If
            DrawTextColouredMarc(g, text1, game.marcFont4, startX, startY, Color.White)

            startY = startY + 25
            count1 = 1

            For y = 0 To preview.Counter
                ' An entry is shown only when its side field matches the column, its value is
                ' non-zero and Data4 is positive.
                If preview.Data3(y) = x And preview.Data2(y) <> 0 And preview.Data4(y) > 0 Then
                    Temp = preview.Data1(y)
                    ' Id holds the tooltip title and text joined by the first "#".
                    XX = InStr(preview.Id(y), "#")
                    iconTitle = Left(preview.Id(y), XX - 1)
                    recontext = Mid(preview.Id(y), XX + 1)
                    bitmap = BitmapStore.GetBitmap(game.COMBATICONS, 0)

                    ' Icons come from one strip of 32-pixel cells; icon number Temp uses the cell
                    ' at x = 32 * (Temp - 1), so icon 1 starts at 0.
                    DrawSimplePart2(g, bitmap, New Rectangle(32 * (Temp - 1), 0, 32, 32), New Rectangle(startX, startY, 32, 32))
                    ' Icons 25 to 28 carry raw totals instead of percentages. Icon 26 holds the
                    ' attacker total and icon 28 the defender total, and both feed the odds
                    ' banner.
                    If Temp >= 25 And Temp <= 28 Then

                        text1 = CStr(preview.Data2(y))
                        ' Values of 10000 or more are shown in thousands with one decimal, for
                        ' example 12400 as "12.4K".
                        If preview.Data2(y) >= 10000 Then
                            text1 = CStr(System.Math.Round(preview.Data2(y) / 1000, 1)) & "K"
                        End If
                        If Temp = 26 Then
                            attSfTotEx = preview.Data2(y)
                        End If
                        If Temp = 28 Then
                            defSfTotEx = preview.Data2(y)
                        End If
                        DrawTextColouredMarc(g, text1, game.marcFont4, startX + 29, startY + 6, Color.White)

                    Else

                        ' Positive percentages get a leading "+" and are drawn green; negative
                        ' ones are drawn red; zero is drawn white.
                        text1 = CStr(preview.Data2(y)) & "%"
                        If preview.Data2(y) > 0 Then text1 = "+" & text1
                        If preview.Data4(y) = 0 Then
                            DrawTextColouredMarc(g, "?", game.marcFont4, startX + 29, startY + 6, Color.LightGray)

                        ElseIf preview.Data2(y) > 0 Then
                            DrawTextColouredMarc(g, text1, game.marcFont4, startX + 29, startY + 6, Color.PaleGreen)
                        ElseIf preview.Data2(y) < 0 Then
                            DrawTextColouredMarc(g, text1, game.marcFont4, startX + 29, startY + 6, Color.PaleVioletRed)
                        Else
                            DrawTextColouredMarc(g, text1, game.marcFont4, startX + 29, startY + 6, Color.White)
                        End If

                    End If

                    ' The 70 by 32 area over icon and value shows the modifier's title and text as
                    ' a tooltip.
                    AddMouse(New Rectangle(startX, startY, 70, 32), iconTitle.ToUpper, recontext, , )

                    ' Four entries per row, 85 pixels apart (63, 148, 233, 318 on the attacker
                    ' side). After the fourth, the row moves 32 pixels down; a new defender row
                    ' starts at 573, five pixels right of its first row.
                    If count1 = 1 Then
                        startX += 85
                        count1 = 2
                    ElseIf count1 = 2 Then
                        startX += 85
                        count1 = 3
                    ElseIf count1 = 3 Then
                        startX += 85
                        count1 = 4
                    Else
                        count1 = 1
                        startX = 63
                        If x = 0 Then
                            startX = startX + 476 - 371 + 400 + 5
                        End If
                        startY = startY + 32

                    End If

                End If


            Next


        Next

        ' While the worker is still running, the banner shows grey "calculating...", whatever the
        ' totals say.
        If game.EditObj.OddsCalcStarted = True Then
            text1 = "calculating..."
            oddsColor = Color.FromArgb(255, 120, 120, 120)
        Else
            ' This text is kept only when the two totals are equal and both positive; oddsColor
            ' then stays unset and the tint is black.
            text1 = "odds " & attSfTotEx.ToString & " : " & defSfTotEx.ToString

            ' An attacker total with no defender total means no return fire; a missing attacker
            ' total gives "unknown odds".
            If attSfTotEx > 0 And defSfTotEx < 1 Then
                text1 = "No return fire expected"
            ElseIf attSfTotEx < 1 Or defSfTotEx < 1 Then
                text1 = "unknown odds"
            ElseIf attSfTotEx > defSfTotEx Then
                fraction = System.Math.Round(defSfTotEx / attSfTotEx, 3)
                If fraction > 5 Then fraction = System.Math.Round(fraction, 0)
                If fraction < 1 And fraction > 0 Then
                    fraction = CInt(System.Math.Round(fraction ^ -1))
                    If fraction < 1.5 Then
                        oddsColor = Color.FromArgb(255, 210, 200, 50)
                    ElseIf fraction < 2 Then
                        oddsColor = Color.FromArgb(255, 170, 200, 50)
                    ElseIf fraction < 3 Then
                        oddsColor = Color.FromArgb(255, 130, 200, 50)
                    ElseIf fraction < 5 Then
                        oddsColor = Color.FromArgb(255, 90, 200, 50)
                    ElseIf fraction < 10 Then
                        oddsColor = Color.FromArgb(255, 50, 200, 50)
                    Else
                        oddsColor = Color.FromArgb(255, 0, 210, 50)
                    End If
                    text1 = "odds  " & fraction.ToString & " : 1"

                ElseIf fraction = 0 Then
                    text1 = "Overwhelming"
                    oddsColor = Color.FromArgb(255, 0, 210, 50)


                Else
                    If fraction < 1.5 Then
                        oddsColor = Color.FromArgb(255, 220, 210, 50)
                    ElseIf fraction < 2 Then
                        oddsColor = Color.FromArgb(255, 220, 170, 50)
                    ElseIf fraction < 3 Then
                        oddsColor = Color.FromArgb(255, 220, 130, 50)
                    ElseIf fraction < 5 Then
                        oddsColor = Color.FromArgb(255, 220, 90, 50)
                    ElseIf fraction < 10 Then
                        oddsColor = Color.FromArgb(255, 220, 50, 50)
                    Else
                        oddsColor = Color.FromArgb(255, 220, 10, 50)
                    End If
                    text1 = "odds  1 : " & fraction.ToString
                End If
            ElseIf defSfTotEx > attSfTotEx Then
                fraction = System.Math.Round(attSfTotEx / defSfTotEx, 3)
                If fraction > 5 Then fraction = System.Math.Round(fraction, 0)

                If fraction < 1 And fraction > 0 Then
                    fraction = CInt(System.Math.Round(fraction ^ -1))
                    If fraction < 1.5 Then
                        oddsColor = Color.FromArgb(255, 220, 210, 50)
                    ElseIf fraction < 2 Then
                        oddsColor = Color.FromArgb(255, 220, 170, 50)
                    ElseIf fraction < 3 Then
                        oddsColor = Color.FromArgb(255, 220, 130, 50)
                    ElseIf fraction < 5 Then
                        oddsColor = Color.FromArgb(255, 220, 90, 50)
                    ElseIf fraction < 10 Then
                        oddsColor = Color.FromArgb(255, 220, 50, 50)
                    Else
                        oddsColor = Color.FromArgb(255, 220, 10, 50)
                    End If
                    text1 = "odds  1 : " & fraction.ToString

                ElseIf fraction = 0 Then
                    text1 = "Overwhelming"
                    oddsColor = Color.FromArgb(255, 220, 10, 50)
                Else

                    If fraction < 1.5 Then
                        oddsColor = Color.FromArgb(255, 210, 200, 50)
                    ElseIf fraction < 2 Then
                        oddsColor = Color.FromArgb(255, 170, 200, 50)
                    ElseIf fraction < 3 Then
                        oddsColor = Color.FromArgb(255, 130, 200, 50)
                    ElseIf fraction < 5 Then
                        oddsColor = Color.FromArgb(255, 90, 200, 50)
                    ElseIf fraction < 10 Then
                        oddsColor = Color.FromArgb(255, 50, 200, 50)
                    Else
                        oddsColor = Color.FromArgb(255, 0, 210, 50)
                    End If

                    text1 = "odds  " & fraction.ToString & " : 1"
                End If


            End If
        End If

        ' The banner box is at 468,544: first a solid black block, then the odds colour at alpha
        ' 155 over it.
        DrawBlock(g, 468, 490 + 63 - 9, 344, 80, 0, 0, 0, 255)
        DrawBlock(g, 468, 490 + 63 - 9, 344, 80, oddsColor.R, oddsColor.G, oddsColor.B, 155)
        DrawRectangle(g, 468, 490 + 63 - 9, 344, 80, 255, 255, 255, 255, 2)
        sizeText = g.MeasureString(text1, game.introFont2)
        ' Text wider than 300 pixels in introFont2 is drawn in introFont1 instead.
        If sizeText.Width > 300 Then
            DrawTextColouredMarcCenter(g, text1, game.introFont1, 640, 490 + 63, Color.White)
        Else

            DrawTextColouredMarcCenter(g, text1, game.introFont2, 640, 484 + 63, Color.White)
        End If

        ' Releases the busy flag claimed before the modifier drawing, letting Go swap in a new
        ' preview.
        oddsThreadBlock = False

        'END PREVIEW ODDS CODE

        'DRAW FRIENDLY FORCES

        cellHeight = 0

        ' The Attacking Forces panel at the bottom left lists every unit in TempUnitList, in the
        ' same slot layout as the other panels.
        startX = 64
        startY = 534
        If game.SelectX = -1 Then
            g.Dispose()
            Exit Sub
        End If

        If True Then

            DrawBlock(g, startX, startY, 371, 212, 0, 0, 0, 255)
            DrawRectangle(g, startX, startY, 371, 212, 255, 255, 255, 255, 1)


            DrawBlock(g, startX + 120, startY - 20, 137, 39, 0, 0, 0, 255)
            DrawRectangle(g, startX + 120, startY - 20, 137, 39, 255, 255, 255, 255, 1)
            text1 = "Attacking Forces"
            sizeText = g.MeasureString(text1, game.marcFont4)
            DrawTextColouredMarc(g, text1, game.marcFont4, startX + 120 + 70 - sizeText.Width / 2, startY - 10, Color.White)


            defenInView = -1
            For xx = 0 To game.EditObj.TempUnitList.Counter

                uid = game.EditObj.TempUnitList.unr(xx)


                defenInView = defenInView + 1

                If manySpam = True Then

                    If defenInView <= 3 Then
                        unitX = startX + 22 + defenInView * 84
                        unitY = startY + 25
                    Else

                        unitX = startX + 22 + (defenInView - 4) * 84
                        unitY = startY + 25 + 84
                    End If

                    hadConf = False
                    If game.EditObj.UnitSelected = uid Then
                        hadConf = True
                    End If

                    text1 = "Left click to select / de-select in attack participation."


                    ' Linear search for the unit's index in the eligible list; the last match wins
                    ' and -1 means not found. The index gives the partial-attack percentage.
                    combatType = -1
                    For i = 0 To Me.EL.counter
                        If Me.EL.unr(i) = uid Then
                            combatType = i
                        End If

                    Next

                    ' A partial attacker is drawn over an 83-pixel cyan backing, with the last
                    ' DrawUnitBig argument False instead of True.
                    If EL.data(combatType) > 0 And EL.data(combatType) < 100 Then
                        DrawBlock(g, unitX - 4, unitY - 4, 83, 83, 0, 188, 200, 255)
                        TGame.CustomBitmapObj.DrawUnitBig(uid, hadConf, g, unitX, unitY, False)
                    Else

                        TGame.CustomBitmapObj.DrawUnitBig(uid, hadConf, g, unitX, unitY, True)
                    End If


                    If combatType > -1 Then
                        If EL.data(combatType) > 0 And EL.data(combatType) < 100 Then
                            DrawRectangle(g, unitX, unitY, 75, 75, 0, 0, 0, 200, 1)
                            DrawBlock(g, unitX + 36 - 19, unitY + 36 - 8, 38, 16, 0, 188, 200, 255)
                            DrawRectangle(g, unitX + 36 - 19, unitY + 36 - 8, 38, 16, 0, 0, 0, 200, 1)
                            DrawTextColouredConsoleCenter(g, EL.data(combatType).ToString & "%", game.marcFont4, unitX + 36, unitY + 27, Color.WhiteSmoke)
                            text1 = text1 & vbCrLf & "This Unit will only be able to do a partial attack with " & EL.data(combatType).ToString & "% of its troops."

                        End If
                    End If

                    AddMouse(New Rectangle(unitX, unitY, 76, 76), "FRIENDLY UNIT: " & game.Data.UnitObj(uid).Name & " (" & game.Data.UnitObj(uid).X.ToString & "," & game.Data.UnitObj(uid).Y.ToString & ")", text1, 10000 + uid)

                Else


                    If defenInView <= 5 Then
                        unitX = startX + 22 + defenInView * 48
                        unitY = startY + 25
                    ElseIf defenInView <= 11 Then
                        unitX = startX + 22 + (defenInView - 6) * 48
                        unitY = startY + 25 + 45
                    ElseIf defenInView <= 17 Then
                        unitX = startX + 22 + (defenInView - 12) * 48
                        unitY = startY + 25 + 90
                    Else
                        unitX = startX + 22 + (defenInView - 18) * 48
                        unitY = startY + 25 + 135
                    End If


                    hadConf = False
                    If game.EditObj.UnitSelected = uid Then
                        hadConf = True
                    End If

                    TGame.CustomBitmapObj.DrawUnit(uid, hadConf, g, unitX, unitY, True, -1, -1, -1, False, -1)

                End If

                ' This 37-pixel rectangle is added for every attacker, in either layout. In the
                ' large layout the 76-pixel rectangle registered above covers the same point and
                ' is matched first.
                AddMouse(New Rectangle(unitX, unitY, 37, 37), "FRIENDLY UNIT: " & game.Data.UnitObj(uid).Name & " (" & game.Data.UnitObj(uid).X.ToString & "," & game.Data.UnitObj(uid).Y.ToString & ")", "Left click to select / de-select in attack participation.", 10000 + uid)


            Next
        End If


        'add info
        cellHeight = 0

        startX = 842 'contained in top frame box
        startY = 30

        ' Table rows for the Combat Totals panel: a header row, then one row per unit group with
        ' attacker and defender columns, then stack and recon rows.
        tempUnitList = New ListClass

        ' Per-unit-group sums of quantity times ratio, indexed by the subformation type's
        ' UnitGroup (0 to 99): tempunitr for attackers, tempunitr2 for defenders.
        ReDim tempunitr(99)
        ReDim tempunitr2(99)


        tempUnitList.add("UNITGROUP", -1, "ATTACKER", "DEFENDER")
        Dim sumFrontage As Integer = 0
        Dim defSumFrontage As Integer = 0

        ' Slots 1 to 6 flag each direction from the target that holds at least one attacker.
        ReDim unitsInZones(6)

        ' The target hex's owner, or -1 when the current side owns it. When it is not -1 it
        ' indexes ReconPts.
        Dim flankZoneRet As Integer = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Regime
        If flankZoneRet = game.Data.Turn Then flankZoneRet = -1

        For i = 0 To game.EditObj.TempUnitList.counter
            uid = game.EditObj.TempUnitList.unr(i)

            dist = game.HandyFunctionsObj.Distance(game.SelectX, game.SelectY, 0, TGame.Data.UnitObj(uid).X, TGame.Data.UnitObj(uid).Y, 0)

            ' Every subformation of every attacker adds its quantity. When the target belongs to
            ' another side, the quantity is also weighted by the ReconPts that side has in the
            ' attacker's hex.
            For z = 0 To TGame.Data.UnitObj(uid).SFCount
                value = TGame.Data.UnitObj(uid).SFList(z)
                attSfQtyEx = attSfQtyEx + TGame.Data.SFObj(value).Qty

                If flankZoneRet > -1 Then
                    attSfCmdrRtg = attSfCmdrRtg + TGame.Data.SFObj(value).Qty * TGame.Data.MapObj(0).HexObj(TGame.Data.UnitObj(uid).X, TGame.Data.UnitObj(uid).Y).ReconPts(flankZoneRet)
                End If

                tempdata1 = TGame.Data.SFObj(value).Type
                tempSfTotEx = TGame.Data.SFObj(value).Qty * TGame.Data.SFTypeObj(tempdata1).Ratio
                tempdata2 = TGame.Data.SFTypeObj(tempdata1).UnitGroup

                look = True

                ' For a ranged attack, a subformation whose art and direct ranges are both below
                ' the distance adds nothing to the group totals or frontage. For example, at
                ' distance 3 with ranges 2 and 1 it is left out.
                If game.EditObj.OrderType = 11 Then
                    If game.Data.SFTypeObj(tempdata1).ArtRange < dist And game.Data.SFTypeObj(tempdata1).directRange < dist Then
                        look = False

                    End If
                End If

                If look = True Then
                    tempunitr(tempdata2) = tempunitr(tempdata2) + tempSfTotEx
                    sumFrontage += game.Data.SFTypeObj(tempdata1).Frontage * game.Data.SFObj(value).Qty
                End If

                'zone check
                value = TGame.HandyFunctionsObj.HexFacing(game.SelectX, game.SelectY, 0, TGame.Data.UnitObj(uid).X, TGame.Data.UnitObj(uid).Y)
                If value >= 1 And value <= 6 Then
                    unitsInZones(value) = 1
                End If


            Next
        Next

        ' Turns the weighted sum into a quantity-weighted average. Quantities 10 and 30 in hexes
        ' with ReconPts 40 and 20 give (400 + 600) / 40 = 25. With no quantity at all the result
        ' is 0.
        If attSfQtyEx > 0 Then
            attSfCmdrRtg = CInt(attSfCmdrRtg / attSfQtyEx)
        Else
            attSfCmdrRtg = 0
        End If


        If TGame.Data.UnitObj(uid).Regime = game.Data.Turn Or Not TGame.Data.FOWOn Or TGame.Data.Round = 0 Then
            c.x = 3
        Else
            c = game.HandyFunctionsObj.GetReconMinusHide(uid, TGame.Data.Turn, False)
        End If


        ' The target hex's existing stack load for the current side is added on top of the
        ' attackers' frontage: the artillery figure for ranged attacks, the regular one otherwise.
        If game.EditObj.OrderType = 11 Then 'ranged attack
            sumFrontage += game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).BattleStackArt(game.Data.Turn)
        Else
            sumFrontage += game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).BattleStack(game.Data.Turn)
        End If


        Dim canSeeAny As Boolean
        canSeeAny = False


        ' Defender totals come only from units in the target hex that the current side can see,
        ' and each subformation is judged by that unit's recon level.
        For XX = 0 To game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter
            uid = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitList(XX)
            If game.HandyFunctionsObj.CanWeSeeUnit(uid, game.Data.Turn) > 0 Then
                For tccount = 0 To game.Data.UnitObj(uid).SFCount
                    tempdata1 = game.Data.UnitObj(uid).SFList(tccount)
                    tempdata3 = game.Data.SFObj(tempdata1).Type
                    tempSfTotEx = game.Data.SFObj(tempdata1).Qty * game.Data.SFTypeObj(tempdata3).Ratio
                    tempdata2 = game.Data.SFTypeObj(tempdata3).UnitGroup
                    tempSfTotInc = game.Data.SFObj(tempdata1).Qty

                    c = game.HandyFunctionsObj.GetReconMinusHide(uid, game.Data.Turn, False)

                    ' A recon level above 1 lets the subformation count. At level 1 or below it
                    ' adds nothing and sets canSeeAny, which turns the defender figures into "?"
                    ' below.
                    If c.x > 1 Then

                        ' At level 2, for another side's unit with fog of war on, the quantity is
                        ' an estimate. With fraction = c.y / (RuleVar(56) - RuleVar(55)), the
                        ' multiplier is random between fraction and 2 - fraction. For fraction 0.5
                        ' and quantity 20 the estimate falls between 10 and 30, never below 1.
                        If c.x < 3 And game.Data.FOWOn = True And Not game.Data.UnitObj(uid).Regime = game.Data.Turn Then

                            If c.x = 2 Then
                                tempSfTotInc = game.Data.SFObj(tempdata1).Qty

                                game.HandyFunctionsObj.RandomizeForUnit(uid, tccount)

                                fraction = c.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))


                                ReconRand = (1 - fraction) * 2!

                                Dim ReconRand2 As Single = Rnd() * ReconRand + fraction
                                tempSfTotInc = CInt(ReconRand2 * tempSfTotInc)
                                If tempSfTotInc < 1 Then tempSfTotInc = 1
                                tempSfTotEx = tempSfTotInc * game.Data.SFTypeObj(tempdata3).Ratio
                                Randomize()
                            End If

                        End If

                        tempunitr2(tempdata2) = tempunitr2(tempdata2) + tempSfTotEx


                        ' Defender frontage uses the same quantity as the group total, so an
                        ' estimated quantity also changes the stack figure.
                        defSumFrontage += game.Data.SFTypeObj(tempdata3).Frontage * tempSfTotInc

                    Else

                        canSeeAny = True
                    End If

                Next
            End If
        Next

        ' A row is added for each unit group where either side has a positive total; its label is
        ' TempString(400 + group).
        covTemp = 0
        For i = 0 To 99
            If tempunitr(i) > 0 Or tempunitr2(i) > 0 Then
                covTemp += 1
                ' A group with no counted defenders while some defender subformation was too
                ' poorly seen shows "?" instead of 0.
                If tempunitr2(i) = 0 And canSeeAny = True Then
                    tempUnitList.add(game.Data.TempString(400 + i), -1, Trim(Str(tempunitr(i))), "?")
                Else
                    tempUnitList.add(game.Data.TempString(400 + i), -1, Trim(Str(tempunitr(i))), Trim(Str(tempunitr2(i))))
                End If

            End If
        Next

        ' With no group on either side, one row for group 0 is still added so the table is not
        ' empty.
        If covTemp = 0 Then

            i = 0
            tempUnitList.add(game.Data.TempString(400 + i), -1, Trim(Str(tempunitr(i))), "?")
        End If

        tccount = 0

        For i = 1 To 6
            If unitsInZones(i) > 0 Then tccount += 1
        Next

        ' The attacker's stack limit is RuleVar(31) times the number of directions attackers come
        ' from, so two directions give twice RuleVar(31). The defender's limit is RuleVar(30), and
        ' a ranged attack uses RuleVar(834) instead.
        h = CInt(game.Data.RuleVar(31) * tccount)
        dist = CInt(game.Data.RuleVar(30))

        If game.EditObj.OrderType = 11 Then

            h = CInt(game.Data.RuleVar(834))

        End If

        If canSeeAny = True Then
            tempUnitList.add("Stack Points", -1, Trim(Str(sumFrontage)) & " / " & Trim(Str(h)), "? / " & Trim(Str(dist)))
        Else

            tempUnitList.add("Stack Points", -1, Trim(Str(sumFrontage)) & " / " & Trim(Str(h)), Trim(Str(defSumFrontage)) & " / " & Trim(Str(dist)))
        End If
        ' The attacker column shows the effective recon of the target hex's MaxRecon, and the
        ' defender column shows the effective recon of the averaged attSfCmdrRtg, each out of
        ' RuleVar(56).
        tempUnitList.add("Recon Points", -1, Trim(Str(game.HandyFunctionsObj.GetEffectiveRecon(game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).MaxRecon))) & " / " & Trim(Str(CInt(game.Data.RuleVar(56)))), Trim(Str(game.HandyFunctionsObj.GetEffectiveRecon(attSfCmdrRtg))) & " / " & Trim(Str(CInt(game.Data.RuleVar(56)))))

        startX = 842
        startY = 30

        DrawBlock(g, startX, startY, 371, 212, 0, 0, 0, 255)
        DrawRectangle(g, startX, startY, 371, 212, 255, 255, 255, 255, 1)

        DrawBlock(g, startX + 120, startY - 20, 137, 39, 0, 0, 0, 255)
        DrawRectangle(g, startX + 120, startY - 20, 137, 39, 255, 255, 255, 255, 1)
        text1 = "Combat Totals"
        sizeText = g.MeasureString(text1, game.marcFont4)
        DrawTextColouredMarc(g, text1, game.marcFont4, startX + 120 + 70 - sizeText.Width / 2, startY - 10, Color.White)

        defenInView = -1


        ' The table is sized to show covTemp + 1 = 8 rows.
        covTemp = 7

        tempSubPart = New ListSubPartClass(tempUnitList, covTemp + 1, 330, -1, TGame, False, "", False, False, , True, 200, False, OwnBitmap, startX + 20, startY + 25, True, game.marcFont4, 20)

        Dim bm4 As Bitmap
        bm4 = tempSubPart.Paint()
        DrawSimple(g, bm4, startX + 20, startY + 25)

        Dim tempString As String

        ' The four-way choice (Probe, Recon, Attack, All-Out) appears when RuleVar(482) is
        ' positive, at least one attacker is chosen, and the order type is neither 11 nor 13.
        ' Otherwise a single ATTACK button is added.
        If game.Data.RuleVar(482) > 0 And game.EditObj.TempUnitList.counter > -1 And game.EditObj.OrderType <> 11 And game.EditObj.OrderType <> 13 Then
            okid = AddSubPart(New TextButtonPartClass("Probe", 70, "Probe option. Hitpoints +150%, Att -66%, Max combat rounds = 2, Retreat always at 10% loss.", OwnBitmap, 468, 656, , True, 65, 13, game.marcFont4, , , ""), 468, 656, 70, 65, 1)
            ok1id = AddSubPart(New TextButtonPartClass("Recon", 70, "Recon-In-Force option. Hitpoints +66%, Att -50%, Max combat rounds = 4, Retreat always at 25% losses.", OwnBitmap, 548, 656, , True, 65, 13, game.marcFont4, , , "In Force", game.marcFont4), 548, 656, 70, 65, 1)
            ok2id = AddSubPart(New TextButtonPartClass("Attack", 110, "Regular Attack. Retreat always at 50% losses. No combat round maximum. Click to start an attack [Space]", OwnBitmap, 628, 656, , True, 65, 13, game.marcFont2, , , ""), 628, 656, 110, 65, 1)
            ok3id = AddSubPart(New TextButtonPartClass("All-Out", 70, "All-Out Attack option. Hitpoints -50%, Attack + 66%, Retreat only at 75% or more.", OwnBitmap, 748, 656, , True, 65, 13, game.marcFont4, , , "Attack", game.marcFont4), 748, 656, 70, 65, 1)

        ElseIf game.EditObj.TempUnitList.counter > -1 Then
            okid = AddSubPart(New TextButtonPartClass("ATTACK", 350, "Click to start the attack [Space]", OwnBitmap, 468, 656, , True, 65, 13, game.marcFont1, , , ""), 468, 656, 350, 65, 1)
        Else

            ' With no attackers chosen, this button's tooltip tells the player to select some.
            ' Clicking it does nothing, because the click handler requires at least one attacker.
            okid = AddSubPart(New TextButtonPartClass("ATTACK", 350, "Select some attackers in order to be able to attack [Space]", OwnBitmap, 468, 656, True, True, 65, 13, game.marcFont4, , , ""), 468, 656, 350, 65, 1)
        End If
        cancelid = AddSubPart(New TextButtonPartClass("Cancel", 160, "Click to return to main screen [Esc]", OwnBitmap, 670, 112, , False, 65, 13, game.marcFont4, , , ""), 670, 112, 160, 65, 1)
        switchId = AddSubPart(New TextButtonPartClass("Switch", 160, "Switch between Regular Attack and Ranged Attack preperation", OwnBitmap, 450, 112, , False, 65, 13, game.marcFont4, , , ""), 450, 112, 160, 65, 1)

        mapButId = AddSubPart(New TextButtonPartClass("Map", 80, "Select elgible Units on the Map instead.", OwnBitmap, 450, 182, , False, 55, 13, game.marcFont4, , , ""), 450, 182, 80, 55, 1)
        g.Dispose()


    End Sub


    ''' <summary>
    ''' Esc (27) leaves without attacking. Space (32) confirms the attack when at least one attacker
    ''' is chosen. Any exception is swallowed and an empty result returned.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass
        Dim returvalue As New WindowReturnClass
        Dim i As Integer

        Try
            ' Unlike the Cancel button, Esc keeps TempUnitList and the current selection as they
            ' are and only resets the order type and display settings.
            If nr = 27 Then

                'back
                BreakOff()

                ' The order type goes back to udsUnitOrderMode, even when that value is 0.
                game.EditObj.OrderType = game.EditObj.udsUnitOrderMode

                For i = 0 To game.Data.UnitCounter
                    game.Data.UnitObj(i).tempCanAttack = False
                Next


                game.EditObj.HideUnit = oldMode1
                game.EditObj.SpreadUnit = oldMode2


                game.EditObj.TempPossibleUnitList = Nothing

                returvalue.AddCommand(6, 0)
                returvalue.SetFlag(True)
                Return returvalue


            ElseIf nr = 32 Then
                'ok
                BreakOff()


                ' Space always starts a plain attack (option 0), the same as the single ATTACK
                ' button.
                game.EditObj.attackTypeOption = 0

                ' With no attackers chosen, Space only stops the thread and the window stays open.
                If game.EditObj.TempUnitList.counter > -1 Then

                    For i = 0 To game.Data.UnitCounter
                        game.Data.UnitObj(i).tempCanAttack = False
                    Next


                    game.EditObj.HideUnit = oldMode1
                    game.EditObj.SpreadUnit = oldMode2


                    game.EditObj.TempPossibleUnitList = Nothing

                    ' Both the target and the order position are set to the attacked hex before
                    ' handing back command 6.
                    game.EditObj.TargetX = game.SelectX
                    game.EditObj.TargetY = game.SelectY

                    game.EditObj.OrderX = game.SelectX
                    game.EditObj.OrderY = game.SelectY

                    returvalue.AddCommand(6, 0)
                    returvalue.SetFlag(True)
                    Return returvalue
                End If


            End If
        Catch

        End Try
        Return returvalue
    End Function

    ''' <summary>
    ''' Checks three kinds of target in order: neighbour hexes of the mini-map (picking a unit in
    ''' the hex), unit cells in the panels, then buttons. The first hit that changes something
    ''' returns at once.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass

        Dim tempTarget As Coordinate
        Dim i As Integer
        Dim tempi As Integer

        Dim returvalue As New WindowReturnClass


        Dim subPartNr As Integer
        Dim attackZoom As Integer
        Dim pos As Integer
        Dim co As Coordinate
        Dim x2, y2 As Integer
        Dim hexX, hexY As Integer
        Dim uid As Integer
        Dim tccount As Integer

        pos = -1
        subPartNr = -1
        ' 574,302 is where View placed the target hex: 438 + 136 and 150 + 152.
        hexX = 574
        hexY = 302

        tempTarget.x = game.SelectX
        tempTarget.y = game.SelectY
        tempTarget.onmap = True

        ' Only the six neighbours are tested, never the target hex itself. Their boxes overlap at
        ' the corners (up and right-up share x 680 to 701, y 254 to 301), and the lower direction
        ' number is tested first.
        For i = 1 To 6
            co = game.HandyFunctionsObj.HexNeighbour(game.SelectX, game.SelectY, 0, i)

            If co.onmap = True Then
                x2 = hexX
                y2 = hexY

                If i = 1 Then 'up
                    y2 = y2 - 96
                ElseIf i = 2 Then 'right up
                    x2 = x2 + 106
                    y2 = y2 - 48
                ElseIf i = 3 Then 'right down
                    x2 = x2 + 106
                    y2 = y2 + 48
                ElseIf i = 4 Then 'down
                    y2 = y2 + 96
                ElseIf i = 5 Then 'left down
                    x2 = x2 - 106
                    y2 = y2 + 48
                ElseIf i = 6 Then 'left up
                    x2 = x2 - 106
                    y2 = y2 - 48
                End If

                If x >= x2 And x < x2 + 128 And y >= y2 And y < y2 + 96 Then

                    ' Zoom is forced to 1 for the lookup and restored afterwards, so
                    ' ClickOnHexGivesUnit takes the click offset within the 128 by 96 tile drawn
                    ' in View.
                    attackZoom = game.EditObj.Zoom
                    game.EditObj.Zoom = 1
                    pos = game.HandyFunctionsObj.ClickOnHexGivesUnit(co.x, co.y, game.EditObj.MapSelected, False, b, x - x2, y - y2)
                    game.EditObj.Zoom = attackZoom
                    If pos > -1 Then
                        ' A unit that is already an attacker is removed, so clicking it again
                        ' toggles it off.
                        If game.EditObj.TempUnitList.CheckIfPresent(pos) Then
                            BreakOff()

                            game.EditObj.TempUnitList.remove(pos)

                            View()
                            returvalue.SetFlag(True)
                            Return returvalue

                        ElseIf pos > -1 Then


                            'verify that unit is allowed to attack
                            If game.Data.RuleVar(307) <= game.HandyFunctionsObj.GetPowerPtsAbsolute(pos) Then

                                ' A unit not yet chosen must pass the same power-point test as in
                                ' Setup and be in the eligible list; otherwise pos becomes -1 and
                                ' nothing is added.
                                If Me.EL.CheckIfPresent(pos) Then

                                Else
                                    pos = -1
                                End If
                            Else
                                pos = -1
                            End If


                        End If

                        If pos > -1 Then


                            BreakOff()
                            game.EditObj.TempUnitList.add(pos)

                            View()

                            returvalue.SetFlag(True)
                            Return returvalue

                        End If


                    End If

                End If

            End If

        Next

        ' Unit cells carry 10000 plus the unit number, so data 10042 means unit 42. Only units of
        ' the side whose turn it is are toggled; enemy cells fall through to the button check.
        For tempi = 0 To MouseCounter

            If MouseData(tempi) > 0 And x > MouseRect(tempi).X And x < MouseRect(tempi).X + MouseRect(tempi).Width And y > MouseRect(tempi).Y And y < MouseRect(tempi).Y + MouseRect(tempi).Height Then
                If MouseData(tempi) >= 0 Then

                    uid = MouseData(tempi) - 10000


                    If game.Data.UnitObj(uid).Regime = game.Data.Turn Then

                        BreakOff()


                        If game.EditObj.TempUnitList.CheckIfPresent(uid) = False Then
                            game.EditObj.TempUnitList.add(uid)
                        Else
                            game.EditObj.TempUnitList.remove(uid)
                        End If
                        View()

                        returvalue.SetFlag(True)
                        Return returvalue

                    End If
                End If
            End If


        Next

        ' Button hits are checked against the sub-part rectangles, with edges excluded as in the
        ' tooltip test.
        If SubPartCounter > -1 Then

            For i = 0 To SubPartCounter

                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                    tempi = SubPartID(i)

                    ' All attack buttons share one path. okid leaves attackTypeOption at 0, and
                    ' ok1id to ok3id set it to 1 to 3.
                    If tempi = okid Or tempi = ok1id Or tempi = ok2id Or tempi = ok3id Or tempi = ok4id Then


                        game.EditObj.attackTypeOption = 0

                        ' Without attackers the click is ignored, and the loop goes on to the
                        ' remaining sub-parts.
                        If game.EditObj.TempUnitList.counter > -1 Then

                            For tccount = 0 To game.Data.UnitCounter
                                game.Data.UnitObj(tccount).tempCanAttack = False
                            Next


                            game.EditObj.HideUnit = oldMode1
                            game.EditObj.SpreadUnit = oldMode2

                            game.EditObj.TargetX = game.SelectX
                            game.EditObj.TargetY = game.SelectY

                            game.EditObj.OrderX = game.SelectX
                            game.EditObj.OrderY = game.SelectY


                            If SubPartID(i) = ok1id Then
                                game.EditObj.attackTypeOption = 1
                            End If
                            If SubPartID(i) = ok2id Then
                                game.EditObj.attackTypeOption = 2
                            End If
                            If SubPartID(i) = ok3id Then
                                game.EditObj.attackTypeOption = 3
                            End If
                            If SubPartID(i) = ok4id Then
                                game.EditObj.attackTypeOption = 4
                            End If


                            game.EditObj.TempPossibleUnitList = Nothing

                            returvalue.AddCommand(6, 0)
                            returvalue.SetFlag(True)
                            Return returvalue

                        End If


                    ElseIf tempi = switchId Then

                        ' The thread is stopped before the order type changes, so no preview for
                        ' the old mode arrives afterwards.
                        BreakOff()
                        ' Only types 2 and 11 swap; any other order type stays as it is, although
                        ' Setup and View still run.
                        If game.EditObj.OrderType = 2 Then
                            game.EditObj.OrderType = 11
                        ElseIf game.EditObj.OrderType = 11 Then
                            game.EditObj.OrderType = 2
                        End If

                        ' Setup recomputes eligibility for the new type and drops chosen attackers
                        ' that no longer qualify, before View redraws.
                        Setup()

                        View()

                        returvalue.SetFlag(True)
                        Return returvalue
                    ElseIf tempi = mapButId Then

                        ' Hands selection over to the map: eligible units are marked
                        ' TempUnitSelectable and command 5,14 is returned. The eligible list and
                        ' chosen attackers are left in place.
                        game.EditObj.PopupValue = 30
                        game.EditObj.HideUnit = oldMode1
                        game.EditObj.SpreadUnit = oldMode2

                        For tccount = 0 To game.Data.UnitCounter
                            game.Data.UnitObj(tccount).TempUnitSelectable = False
                        Next

                        For tccount = 0 To Me.EL.counter
                            game.Data.UnitObj(EL.unr(tccount)).TempUnitSelectable = True
                        Next


                        returvalue.AddCommand(5, 14)

                        returvalue.SetFlag(True)
                        Return returvalue

                    ElseIf tempi = cancelid Then


                        'back
                        If game.EditObj.udsUnitOrderMode > 0 Then
                            game.EditObj.OrderType = game.EditObj.udsUnitOrderMode
                        Else
                            game.SelectX = oldSelectx
                            game.SelectY = oldSelecty
                        End If

                        For tccount = 0 To game.Data.UnitCounter
                            game.Data.UnitObj(tccount).tempCanAttack = False
                        Next

                        game.EditObj.HideUnit = oldMode1
                        game.EditObj.SpreadUnit = oldMode2

                        BreakOff()

                        ' A fresh list discards every attacker chosen in this window.
                        game.EditObj.TempUnitList = New UnitList
                        game.EditObj.TempPossibleUnitList = Nothing

                        returvalue.AddCommand(6, 0)
                        returvalue.SetFlag(True)
                        Return returvalue
                    End If

                End If
            Next

            ' Returned with the flag False when the click hit no button.
            returvalue.SetFlag(False)
            Return returvalue


        Else
            returvalue.SetFlag(False)
            Return returvalue

        End If


    End Function


End Class
