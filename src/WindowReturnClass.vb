''' <summary>
''' What a window hands back to the screen after a mouse, key or timer event: the redraw flag,
''' the list of host commands (kind, value) and two mouse-routing flags.
''' </summary>
Public Class WindowReturnClass
    ''' <summary>Command kinds besides the plain numbers 1..7 and WindowCommandEnum.</summary>
    Public Enum ECommand
        DoNextAfterUDS = 30
        DoNextAfterUDS_with_RefreshCurrentWindow = 31
    End Enum

    Public Flag As Boolean
    Public CommandCounter As Integer = -1
    Public Command() As Integer
    Public Value() As Integer
    ''' <summary>True: the click must not reach the windows under this one.</summary>
    Public NoMouseClickBelow As Boolean
    ''' <summary>True: the windows under this one get the mouse move too.</summary>
    Public allowOtherMouseOverWindow As Boolean

    Public Sub New()
        ReDim Command(0)
        ReDim Value(0)
    End Sub

    Public Sub AddCommand(ByVal kind As Integer, ByVal tValue As Integer)
        CommandCounter += 1
        ReDim Preserve Command(CommandCounter)
        ReDim Preserve Value(CommandCounter)
        Command(CommandCounter) = kind
        Value(CommandCounter) = tValue
    End Sub

    Public Sub SetFlag(ByVal tFlag As Boolean)
        Flag = tFlag
    End Sub
End Class
