Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports ICSharpCode.SharpZipLib.Zip

''' <summary>
''' The scenario and game state: turn, rules (RuleVar), texts (TempString), slots, and the arrays
''' of every game object (XxxObj with XxxCounter = last index, -1 when empty). Saved and loaded
''' whole as JSON (serialize / LoadFromFile).
''' </summary>
Public Class DataClass
    Public Name As String = ""
    Public Turn As Integer
    Public Round As Integer
    Public Product As Integer
    Public FOWOn As Boolean
    Public UseAI As Integer
    Public PBEM As Boolean
    Public Winner As Integer = -1
    Public TurnString As String = ""
    Public AlternateRound As Integer = -1
    Public AlternateRound2 As Integer = -1
    Public StartData As Date
    Public DontShowAIMove As Boolean
    Public UncertaintyOn As Boolean
    Public LoadGame As String = ""
    Public MapWidth As Integer = -1

    Public RuleVar(999) As Single
    Public TempString(1999) As String
    Public TempVar(999) As Integer
    Public GameSlot(499) As Integer
    Public GameSlotName(499) As String
    Public GameSlotNato(499) As Integer
    Public GameSlotShow2(499) As Boolean
    Public GameSlotSmallGfx(499) As Integer
    Public RegimeSlotName(499) As String
    Public RegimeSlotNato(499) As Integer
    Public RegimeSlotShow(499) As Boolean
    Public RegimeSlotSmallGfx(499) As Integer
    Public transportMovementType(99) As Integer

    Public EventPicCounter As Integer = -1
    Public EventPicNr() As Integer = New Integer() {}
    Public SmallPicCounter As Integer = -1
    Public SmallPicNr() As Integer = New Integer() {}
    Public SmallPicName() As String = New String() {}
    Public SmallPicLibName() As String = New String() {}
    Public SmallPicLibId() As Integer = New Integer() {}
    Public ReinfCounter As Integer = -1
    Public ReinfName() As String = New String() {}
    Public ReinfRatio() As Integer = New Integer() {}

    Public MapCounter As Integer = -1
    Public MapObj() As MapClass = New MapClass() {}
    Public RegimeCounter As Integer = -1
    Public RegimeObj() As RegimeClass = New RegimeClass() {}
    Public PeopleCounter As Integer = -1
    Public PeopleObj() As PeopleClass = New PeopleClass() {}
    Public UnitCounter As Integer = -1
    Public UnitObj() As UnitClass = New UnitClass() {}
    Public SFCounter As Integer = -1
    Public SFObj() As SFClass = New SFClass() {}
    Public SFTypeCounter As Integer = -1
    Public SFTypeObj() As SFTypeClass = New SFTypeClass() {}
    Public HistoricalUnitCounter As Integer = -1
    Public HistoricalUnitObj() As HistoricalUnitClass = New HistoricalUnitClass() {}
    Public LocCounter As Integer = -1
    Public LocObj() As LocationClass = New LocationClass() {}
    Public LocTypeCounter As Integer = -1
    Public LocTypeObj() As LocationTypeClass = New LocationTypeClass() {}
    Public LandscapeTypeCounter As Integer = -1
    Public LandscapeTypeObj() As LandscapeTypeClass = New LandscapeTypeClass() {}
    Public RoadTypeCounter As Integer = -1
    Public RoadTypeObj() As RoadTypeClass = New RoadTypeClass() {}
    Public RiverTypeCounter As Integer = -1
    Public RiverTypeObj() As RiverTypeClass = New RiverTypeClass() {}
    Public BridgeCounter As Integer = -1
    Public BridgeObj() As BridgeClass = New BridgeClass() {}
    Public ActionCardCounter As Integer = -1
    Public ActionCardObj() As ActionCardClass = New ActionCardClass() {}
    Public StringListCounter As Integer = -1
    Public StringListObj() As StringListClass = New StringListClass() {}
    Public LibVarCounter As Integer = -1
    Public LibVarObj() As LibVarClass = New LibVarClass() {}
    Public ItemTypeCounter As Integer = -1
    Public ItemTypeObj() As ItemTypeClass = New ItemTypeClass() {}
    Public EventCounter As Integer = -1
    Public EventObj() As EventClass = New EventClass() {}

    ''' <summary>An empty DataClass, filled by the JSON reader.</summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' A fresh world: one map of mapWidth x mapHeight hexes of landscape type 0 ("Plain"), the
    ''' bridge rules BridgeObj(0), round 1. With withRegimes, two regimes (0 and 1) at war and turn 0;
    ''' without, no regime and turn -1 (no regime on turn).
    ''' </summary>
    Public Sub New(ByVal mapWidth As Integer, ByVal mapHeight As Integer, ByVal withRegimes As Boolean)
        For i As Integer = 0 To TempString.GetUpperBound(0)
            TempString(i) = ""
        Next
        For i As Integer = 0 To 499
            GameSlot(i) = -1
            GameSlotName(i) = ""
            RegimeSlotName(i) = ""
        Next
        Round = 1
        LandscapeTypeCounter = 0
        ReDim LandscapeTypeObj(0)
        LandscapeTypeObj(0) = New LandscapeTypeClass()
        LandscapeTypeObj(0).Name = "Plain"
        BridgeCounter = 0
        ReDim BridgeObj(0)
        BridgeObj(0) = New BridgeClass()
        MapCounter = 0
        ReDim MapObj(0)
        MapObj(0) = New MapClass(mapWidth, mapHeight, 1)
        Me.MapWidth = MapObj(0).MapWidth
        Turn = -1
        If withRegimes Then
            AddRegime()
            AddRegime()
            Turn = 0
        End If
    End Sub

    ''' <summary>Adds a regime (at war with all others) and sizes the per-regime hex values for it.</summary>
    Public Function AddRegime() As Integer
        RegimeCounter += 1
        ReDim Preserve RegimeObj(RegimeCounter)
        RegimeObj(RegimeCounter) = New RegimeClass()
        RegimeObj(RegimeCounter).id = RegimeCounter
        RegimeObj(RegimeCounter).Name = "Regime " & RegimeCounter.ToString()
        For r As Integer = 0 To RegimeCounter
            ReDim Preserve RegimeObj(r).RegimeRel(RegimeCounter)
        Next
        For m As Integer = 0 To MapCounter
            For x As Integer = 0 To MapObj(m).MapWidth
                For y As Integer = 0 To MapObj(m).MapHeight
                    MapObj(m).HexObj(x, y).SetRegimeCount(RegimeCounter + 1)
                Next
            Next
        Next
        Return RegimeCounter
    End Function

    ''' <summary>
    ''' Removes unit unr and its subformations. Every unit index held elsewhere (hex UnitList, HQ,
    ''' OnBoard, attachedTo, PassengerList, TransportList) and every SF index in SFList is fixed:
    ''' references to the removed unit become -1 (lists drop it), higher indexes move down by one.
    ''' </summary>
    Public Sub RemoveUnit(ByVal unr As Integer)
        If unr < 0 Or unr > UnitCounter Then Exit Sub
        Dim u As UnitClass = UnitObj(unr)
        For i As Integer = u.SFCount To 0 Step -1
            RemoveSF(unr, u.SFList(i))
        Next
        For m As Integer = 0 To MapCounter
            For x As Integer = 0 To MapObj(m).MapWidth
                For y As Integer = 0 To MapObj(m).MapHeight
                    Dim h As HexClass = MapObj(m).HexObj(x, y)
                    h.UnitCounter = ShiftList(h.UnitList, h.UnitCounter, unr)
                Next
            Next
        Next
        For i As Integer = unr To UnitCounter - 1
            UnitObj(i) = UnitObj(i + 1)
        Next
        UnitCounter -= 1
        ReDim Preserve UnitObj(UnitCounter)
        For i As Integer = 0 To UnitCounter
            Dim o As UnitClass = UnitObj(i)
            o.HQ = ShiftIndex(o.HQ, unr)
            o.OnBoard = ShiftIndex(o.OnBoard, unr)
            o.attachedTo = ShiftIndex(o.attachedTo, unr)
            o.PassengerCounter = ShiftList(o.PassengerList, o.PassengerCounter, unr)
            o.TransportCounter = ShiftList(o.TransportList, o.TransportCounter, unr)
        Next
    End Sub

    ''' <summary>Takes subformation sf out of unit unr and out of SFObj, fixing the SF indexes of all units.</summary>
    Public Sub RemoveSF(ByVal unr As Integer, ByVal sf As Integer)
        Dim u As UnitClass = UnitObj(unr)
        u.SFCount = ShiftList(u.SFList, u.SFCount, sf)
        For i As Integer = sf To SFCounter - 1
            SFObj(i) = SFObj(i + 1)
        Next
        SFCounter -= 1
        ReDim Preserve SFObj(SFCounter)
        For i As Integer = 0 To UnitCounter
            If i <> unr Then UnitObj(i).SFCount = ShiftList(UnitObj(i).SFList, UnitObj(i).SFCount, sf)
        Next
    End Sub

    ' An index after entry removed is taken out: -1 if it was that entry, one lower if above it.
    Private Shared Function ShiftIndex(ByVal value As Integer, ByVal removed As Integer) As Integer
        If value = removed Then Return -1
        If value > removed Then Return value - 1
        Return value
    End Function

    ' Drops removed from list(0..counter), lowers the indexes above it; returns the new counter.
    Private Shared Function ShiftList(ByRef list() As Integer, ByVal counter As Integer, ByVal removed As Integer) As Integer
        Dim n As Integer = -1
        For i As Integer = 0 To counter
            If list(i) <> removed Then
                n += 1
                If list(i) > removed Then
                    list(n) = list(i) - 1
                Else
                    list(n) = list(i)
                End If
            End If
        Next
        If n = -1 Then list = New Integer() {} Else ReDim Preserve list(n)
        Return n
    End Function

    ''' <summary>Index of the library variable called name in the library libName; -1 when none.</summary>
    Public Function FindLibVar(ByVal name As String, ByVal libName As String) As Integer
        For i As Integer = 0 To LibVarCounter
            If LibVarObj(i).Name = name And LibVarObj(i).LibName = libName Then Return i
        Next
        Return -1
    End Function

    ''' <summary>Index of the small picture with id nr in the library libName; -1 when none.</summary>
    Public Function FindSmallPic(ByVal nr As Integer, ByVal libName As String) As Integer
        For i As Integer = 0 To SmallPicCounter
            If SmallPicLibId(i) = nr And SmallPicLibName(i) = libName Then Return i
        Next
        Return -1
    End Function

    ''' <summary>Writes the whole game to file as indented JSON (arrays of plain values on one line).</summary>
    Public Sub serialize(ByVal file As String)
        Dim sb As New StringBuilder()
        Using sw As New StringWriter(sb)
            Using jw As New JsonTextWriter(sw)
                jw.Formatting = Formatting.Indented
                MakeSerializer().Serialize(jw, Me)
            End Using
        End Using
        Dim json As String = PlainArray.Replace(sb.ToString(), AddressOf JoinPlainArray)
        Dim dir As String = Path.GetDirectoryName(file.Replace("\", "/"))
        If Len(dir) > 0 Then Directory.CreateDirectory(dir)
        System.IO.File.WriteAllText(file, json, New UTF8Encoding(False))
    End Sub

    Private Const PlainValue As String = "(?:-?\d[\d.eE+\-]*|true|false|null|""(?:[^""\\]|\\.)*"")"
    ' A string literal (kept as it is) or an array of plain values.
    Private Shared ReadOnly PlainArray As New Regex("""(?:[^""\\]|\\.)*""|\[\s*(?:" & PlainValue & "(?:\s*,\s*" & PlainValue & ")*)?\s*\]")
    Private Shared ReadOnly PlainItem As New Regex(PlainValue)

    Private Shared Function JoinPlainArray(ByVal m As Match) As String
        If m.Value.StartsWith("""") Then Return m.Value
        Dim itemsCounter As Integer = -1
        Dim items() As String = New String() {}
        For Each v As Match In PlainItem.Matches(m.Value)
            itemsCounter += 1
            ReDim Preserve items(itemsCounter)
            items(itemsCounter) = v.Value
        Next
        Return "[" & String.Join(", ", items) & "]"
    End Function

    ''' <summary>Reads a game written by serialize, or a zip holding one (the first .json entry, else the first file).</summary>
    Public Shared Function LoadFromFile(ByVal path As String) As DataClass
        Dim bytes() As Byte = File.ReadAllBytes(path)
        Dim text As String
        If bytes.Length >= 2 AndAlso bytes(0) = AscW("P"c) AndAlso bytes(1) = AscW("K"c) Then
            text = Nothing
            Using ms As New MemoryStream(bytes)
                Using zf As New ZipFile(ms)
                    Dim chosen As ZipEntry = Nothing
                    For Each e As ZipEntry In zf
                        If e.IsFile Then
                            If chosen Is Nothing Then chosen = e
                            If e.Name.ToLower().EndsWith(".json") Then
                                chosen = e
                                Exit For
                            End If
                        End If
                    Next
                    If chosen Is Nothing Then Throw New InvalidDataException("No file in zip " & path)
                    Using sr As New StreamReader(zf.GetInputStream(chosen), Encoding.UTF8)
                        text = sr.ReadToEnd()
                    End Using
                End Using
            End Using
        Else
            text = Encoding.UTF8.GetString(bytes)
        End If
        If text.Length > 0 AndAlso text(0) = ChrW(&HFEFF) Then text = text.Substring(1)
        Using sr As New StringReader(text)
            Using jr As New JsonTextReader(sr)
                Return MakeSerializer().Deserialize(Of DataClass)(jr)
            End Using
        End Using
    End Function

    Private Shared Function MakeSerializer() As JsonSerializer
        Dim settings As New JsonSerializerSettings()
        settings.ObjectCreationHandling = ObjectCreationHandling.Replace
        settings.MissingMemberHandling = MissingMemberHandling.Ignore
        Return JsonSerializer.Create(settings)
    End Function
End Class
