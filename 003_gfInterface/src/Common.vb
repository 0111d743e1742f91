''' <summary>
''' Shared enumerations for server lifecycle states and message or event codes, plus a structure
''' holding one name.
''' </summary>
Public Enum eServerStatus
    Not_Running
    Starting
    Running
    Stopping
    Unkown
End Enum
Public Enum egfMessageCodes
    Success
    Information_Low
    Information
    Warning
    Success_WithErrors
    Not_Processed
    Failure
    Task_Start
    Task_Finish
    ServerStopped
    ServerStarted
    ServerClosed
    Err
End Enum
Public Structure gfValue
    Public Name As String
End Structure
