Imports System.IO
Imports System.Reflection

''' <summary>
''' The interface state of the play screen: selection, orders, popups and their answers, view
''' modes, tooltips, battle options and the shared per-hex work matrices. New EditClass(path) reads
''' user settings ("name=value" per line, a public field of this class each) from path when it exists.
''' </summary>
Public Class EditClass
    ''' <summary>
    ''' Type of MyDelegate: a callback taking no arguments and returning nothing.
    ''' </summary>
    Public Delegate Sub AfterPopUpRefresh()

    ' Selection and map
    Public MapSelected As Integer = 0
    ''' <summary>
    ''' Like the other -1 defaults, these start unset; as Integer fields they can also be preset by
    ''' a settings line.
    ''' </summary>
    Public UnitSelected As Integer = -1
    Public OldUnit As Integer = -1
    Public SFSelected As Integer = -1
    Public Zoom As Integer = 1
    Public HideUnit As Integer = 1
    Public SpreadUnit As Boolean
    Public HexRasterOn As Boolean
    Public HideDetail As Boolean
    Public HideAS As Boolean
    Public MapPopupMode As Boolean
    Public LayerSupplyOn As Boolean
    Public LayerSupplyHQ As Integer = -1
    Public ShowSameHistorical As Boolean
    Public ShowUnderHQ As Boolean
    Public PrefMinimalistCounter As Boolean
    ''' <summary>
    ''' These matrix fields start as one-slot arrays (upper bound 0); this class does not fill them.
    ''' </summary>
    Public HisOwner() As MapMatrix2 = New MapMatrix2(0) {}
    Public LeftDown As Boolean
    Public RightDown As Boolean

    ' Orders
    Public OrderType As Integer = 0
    Public OrderUnit As Integer = -1
    Public OrderTarget As Integer = -1
    Public OrderX As Integer = -1
    Public OrderY As Integer = -1
    Public OrderMap As Integer = 0
    Public OrderBombMode As Integer
    Public TargetX As Integer = -1
    Public TargetY As Integer = -1
    Public TargetMap As Integer = 0
    Public udsUnitOrderMode As Integer
    Public attackTypeOption As Integer
    Public TempUnitList As UnitList
    Public TempPossibleUnitList As UnitList
    Public TempCoordList As New CoordList
    Public TempCoordListLastMove As CoordList
    Public TempValue() As MapMatrix2 = New MapMatrix2(0) {}
    Public TempValue2() As MapMatrix2 = New MapMatrix2(0) {}
    Public TempValueSpecial() As MapMatrix2 = New MapMatrix2(0) {}
    Public TempValueSpecial2() As MapMatrix2 = New MapMatrix2(0) {}
    Public TempLos() As MapMatrix2 = New MapMatrix2(0) {}
    Public TempCameFrom() As MapMatrix2Coordinate = New MapMatrix2Coordinate(0) {}
    Public TempAttack() As MapMatrix2Plus6 = New MapMatrix2Plus6(0) {}
    Public OddsCalcStarted As Boolean
    Public OddsCalcFinished As Boolean

    ' Cards and areas
    Public HandCard As Integer = -1
    Public DoCardSlot As Integer = -1
    ''' <summary>
    ''' EventRelatedClass.DoCheckSpecificEvent passes AreaX and AreaY as the event's target hex, so
    ''' they fill %X and %Y in its message lines.
    ''' </summary>
    Public AreaX As Integer = -1
    Public AreaY As Integer = -1
    Public AreaMap As Integer = -1
    Public AreaSlot As Integer = -1
    Public AreaValue As Integer
    Public SkippedPreSelectPopup As Boolean
    Public Dc4_temp_cardtab_cache As Boolean
    ''' <summary>
    ''' When a card's pre-event finds no target, MarkTargets sets this to the event's Feedback, the
    ''' short form to its first 12 characters and the colour to opaque red; the colour starts fully
    ''' transparent.
    ''' </summary>
    Public Dc4_Card_Select_Feedback As String = ""
    Public dc4_card_select_feedback_short As String = ""
    Public dc4_card_select_feedback_Color As Color = Color.FromArgb(0, 0, 0, 0)

    ' Popups
    Public PopupValue As Integer
    Public MyDelegate As AfterPopUpRefresh
    Public form3windowClass As WindowClass
    Public FromMessage As Integer = -1
    Public QuestionText As String = ""
    Public AnswerCount As Integer
    ''' <summary>
    ''' Ten slots each, indexes 0 to 9.
    ''' </summary>
    Public AnswerText(9) As String
    Public AnswerTextMouseOver(9) As String
    Public AnswerChosen As Integer
    Public warningshown As Boolean
    Public dc4_temp_warning1done As Boolean
    Public dc4_temp_warning2done As Boolean
    Public udsReturnFromPopup As Boolean
    ''' <summary>
    ''' RunEvent overwrites UDSpopupText only with non-empty text but always overwrites
    ''' UDSbottomText, even with an empty string.
    ''' </summary>
    Public UDSpopupText As String = ""
    Public UDSpushedPopupText As String = ""
    Public UDSbottomText As String = ""
    Public interfaceCue As Integer
    Public DoQuit As Boolean
    Public ShowInitialMenu As Boolean
    Public helpAlreadyOpened As Boolean

    ' Views
    Public rightSideBarMode As Integer = 1
    Public SetViewMode As Integer
    Public SetViewMode2 As Integer
    Public SetViewMode4 As Integer
    Public SetViewModeExtraNr As Integer
    Public SetSubViewMode As Integer
    Public SubformationListMode As Boolean
    Public Dc4_RightWindow_Expand1 As Boolean
    Public Dc4_RightWindow_Expand2 As Boolean
    Public Dc4_RightWindow_Expand3 As Boolean
    Public Dc4_RightWindow_Expand4 As Boolean
    Public Dc4_RightWindow_Expand5 As Boolean
    Public Dc4_RightWindow_Expand6 As Boolean
    Public Dc4_RightWindow_Expand7 As Boolean
    Public resourceVpCacheSet As Boolean
    Public dc4_last_supply_x As Integer = -1

    ' Tooltips
    Public TipButton As Boolean
    Public TipTitle As String = ""
    Public TipText As String = ""

    ' Battle
    Public BattleTimerActive As Boolean
    Public BattleTimer As DateTime
    Public BattleTimerInterceptFire As Boolean
    Public BattleAnimNr As Integer
    Public CombatTextual As Boolean
    Public CombatNumbers As Boolean
    Public CombatSim As Boolean
    Public AutoCombat As Boolean
    Public quickInterceptCombat As Boolean
    Public CombatOneSentence As String = ""
    Public CombatOneSentenceCustom As String = ""
    ''' <summary>
    ''' Two entries each, indexes 0 and 1.
    ''' </summary>
    Public StartRdn(1) As Integer
    Public StartXp(1) As Integer
    Public StartMor(1) As Integer
    Public StartEntr(1) As Integer

    ' Turn, AI, tutorial and user settings
    Public AIMoving As Boolean
    Public dontShowAImoves As Boolean
    Public TutMode As Boolean
    Public TutOrder As Integer = -1
    ''' <summary>
    ''' Initialiser values are the defaults kept when the settings file is absent or omits a field.
    ''' </summary>
    Public SoundOn As Boolean = True
    ''' <summary>
    ''' As Boolean fields, these can be switched by lines such as "autosave=1" or "soundon=false".
    ''' </summary>
    Public useLeftRightClickMode As Boolean = True
    Public AutoSave As Boolean
    Public Screenshoton As Boolean

    ''' <summary>The default settings, then the "name=value" lines of settingsFile (when it exists).</summary>
    Public Sub New(ByVal settingsFile As String)
        ' A null, empty or missing path leaves every field at its initialiser.
        If String.IsNullOrEmpty(settingsFile) OrElse Not File.Exists(settingsFile) Then Exit Sub
        ' Lines apply in order, so a field named twice takes its last value; unknown names are
        ' skipped.
        For Each line As String In File.ReadAllLines(settingsFile)
            ' Only the first '=' splits, so "tiptitle=a=b" sets TipTitle to "a=b".
            Dim eq As Integer = line.IndexOf("="c)
            ' Lines without '=' or with nothing before it are ignored.
            If eq >= 1 Then
                ' Names are trimmed and match public instance fields ignoring case, so "soundon =
                ' 0" sets SoundOn.
                Dim f As FieldInfo = GetType(EditClass).GetField(line.Substring(0, eq).Trim(), BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                If Not IsNothing(f) Then
                    Dim v As String = line.Substring(eq + 1).Trim()
                    ' Fields of any other type, such as arrays, Color, DateTime or UnitList, are
                    ' left unchanged.
                    Select Case f.FieldType
                        ' Val reads the leading number: "zoom=2x" gives 2, an unreadable value 0.
                        Case GetType(Integer) : f.SetValue(Me, CInt(Val(v)))
                        Case GetType(Single) : f.SetValue(Me, CSng(Val(v)))
                        ' Only "true" in any case or exactly "1" gives True; anything else, such
                        ' as "yes", gives False.
                        Case GetType(Boolean) : f.SetValue(Me, v.ToLower() = "true" Or v = "1")
                        Case GetType(String) : f.SetValue(Me, v)
                    End Select
                End If
            End If
        Next
    End Sub
End Class
