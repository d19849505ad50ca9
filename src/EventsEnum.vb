''' <summary>
''' The moments at which scenario events are checked (EventRelatedObj.DoCheckEvents).
''' </summary>
Public Enum EventsEnum
    AfterTurn = 2
End Enum
