''' <summary>
''' Holder of the UDScode enum: the follow-up the host runs after a window's action
''' (WindowReturnClass.ECommand.DoNextAfterUDS...).
''' </summary>
Public Class Enums
    Public Enum UDScode
        UDS_popup = 1
        UDS_popupShowWithClickHere = 2
        UDS_RestoreCurrentWindow = 3
        resetindexes = 4
        messageDOALLCONTENTS = 5
        messageUNITACTIONOK = 6
        messageSETVIEWEXTRAMODE = 7
        redrawOwnSubPartsParent = 8
    End Enum
End Class
