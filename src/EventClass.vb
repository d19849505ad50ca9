''' <summary>
''' A scenario event, run by EventRelatedObj by Id (a card's PreExecuteEvent / ExecuteEvent) or
''' after a turn (Trigger 2): the messages it posts, the texts it shows, the targets it marks for a
''' card (TargetMode) and the political points it gives.
''' </summary>
Public Class EventClass
    Public Id As Integer
    Public Name As String = ""
    ' 0 = run only by id, 2 = after a turn (EventsEnum.AfterTurn).
    Public Trigger As Integer
    ' AfterTurn events: only on this regime's turn; -1 = any.
    Public Regime As Integer = -1
    ' Message lines posted to the playing regime (%X %Y %UNIT replaced by the card's target).
    Public MessCounter As Integer = -1
    Public MessText() As String = New String() {}
    Public PopupText As String = ""
    Public BottomText As String = ""
    ' "KEY=value|KEY2=value", read by EventRelatedObj.CheckUDSKey.
    Public Keys As String = ""
    ' A card's pre-event marks: 0 none, 1 own hexes, 2 hostile hexes (map 0), 3 own units, 4 hostile units.
    Public TargetMode As Integer
    Public PPChange As Integer
    ' Why a card has no target (the first 12 characters are the short feedback).
    Public Feedback As String = ""
End Class
