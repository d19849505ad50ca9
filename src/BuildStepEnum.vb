''' <summary>
''' The build steps the host runs to (re)build the screen for a view or a phase of the game.
''' </summary>
Public Enum BuildStepEnum
    StartupMenu = 1
    Loading = 2
    SetViewMode = 3
    SetViewModeAndInitiateWindows = 4
    SetHistoryMode = 5
    EndTurnStuff = 6
    DiaryInitiation = 10
    StatsWindowInitiation = 11
    OrderofbattleWindowInitiation = 12
    MessageWindowInitiation = 13
    CardsWindowInitiation = 14
    StrategicMapWindowInitiation = 15
    MiniMapWindowInitiation = 16
    PreferencesWindowInitiation = 17
    HelpWindowInitiation = 18
    ManagementWindowInitiation = 19
End Enum
