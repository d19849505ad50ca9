''' <summary>
''' A landscape type: name, sea/interior flags, artwork, recon hiding, defence bonus and move cost.
''' DefBonus and DefBonusMax are indexed by unit group, MoveCost by move type (0..99).
''' </summary>
Public Class LandscapeTypeClass
    Public Name As String = ""
    ''' <summary>
    ''' HexHeightMapData treats a hex of a type with this flag as sea and reads its HeightLevel as a
    ''' depth, so its level there is 9 minus that value.
    ''' </summary>
    Public IsSea As Boolean
    ''' <summary>
    ''' This only counts together with IsSea: when the height map is drawn for interior seas, a sea
    ''' type with this flag is taken as land.
    ''' </summary>
    Public Interior As Boolean
    Public BlackedOut As Boolean
    Public UsePreHexTexture As Boolean
    Public UsePreHexBorderTexture As Boolean
    Public UseSheet As Boolean
    Public PreHexTextureID As Integer = -1
    Public SheetSpriteID As Integer = -1
    Public HidePts As Integer
    Public Obstruction As Integer
    Public FuzzyOwnerAssured As Boolean
    Public BasicSpriteCounter As Integer = -1
    Public BasicPicID() As Integer = New Integer() {}
    Public SidewaysSPriteID1() As Integer = New Integer() {}
    Public SidewaysSPriteID2() As Integer = New Integer() {}
    Public SidewaysSPriteID3() As Integer = New Integer() {}
    Public NewGfxSkyEventPic As Integer = -1
    Public NewGfxSkyX As Integer
    Public NewGfxSkyY As Integer
    Public NewGfxBackgroundEventPic As Integer = -1
    Public NewGfxBackgroundX As Integer
    Public NewGfxBackgroundY As Integer
    Public NewGfxWeatherBackgroundEventPic As Integer = -1
    Public NewGfxWeatherBackgroundX As Integer
    Public NewGfxWeatherBackgroundY As Integer
    Public NewGfxForegroundEventPic As Integer = -1
    Public NewGfxForegroundX As Integer
    Public NewGfxForegroundY As Integer
    Public NewGfxWeatherForegroundEventPic As Integer = -1
    Public NewGfxWeatherForegroundX As Integer
    Public NewGfxWeatherForegroundY As Integer
    ''' <summary>
    ''' Declared with upper bound 99, so each of these three arrays has 100 slots, indices 0 to 99,
    ''' and an index of 100 or more throws.
    ''' </summary>
    Public DefBonus(99) As Single
    Public DefBonusMax(99) As Single
    Public MoveCost(99) As Integer
End Class
