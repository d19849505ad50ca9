''' <summary>
''' The views of the top bar (EditObj.SetViewMode2; 0 = the plain map). The numbers are the top
''' bar's tab codes (its MouseData).
''' </summary>
Public Enum ViewEnum
    Brief = 1
    Stats = 2
    OOB = 3
    Reps = 4
    Cards = 5
    ScreenMap = 6
    MiniMap = 7
    Prefs = 8
    Diary = 9
    ManageScreenUnitDec = 11
    ManageScreenUnitDec2 = 12
    ManageScreenUnitDec3 = 13
End Enum
