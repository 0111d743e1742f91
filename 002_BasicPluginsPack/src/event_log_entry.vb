' A trigger that listens to one Windows event log and raises on_entry_added for each entry written
' to it. Start opens the log by name and turns on event raising, and Stopping turns raising off
' and releases the log. OnTimer is empty because the work is driven by the EntryWritten handler.
Imports System.Diagnostics
Imports gfCore

<System.ComponentModel.Description("Watch an Event Log for events"), GroupAttribute("Machine")> Public Class event_log_entry

    Inherits gfTrigger

    Private WithEvents moLog As EventLog

    Public Enum eLogType
        Application
        [System]
        [Security]
    End Enum

    <System.ComponentModel.Description("Raised when a log file entry is made")> Public on_entry_added As New gfEventClass("on_entry_added")

    Public Sub Start(<SettingsFormat("DropDownValues=" & _
       "Application,System,Security"), System.ComponentModel.Description("The type of log: Application,System or Security")> ByVal Log_Type As String)

        moLog = New EventLog()
        ' The string is used directly as the log name, for example "Application".
        moLog.Log = Log_Type
        moLog.EnableRaisingEvents = True

    End Sub


    Public Overrides Sub OnTimer()


    End Sub

    Public Overrides Sub Stopping()
        ' Raising is switched off before disposing so no further EntryWritten calls arrive during
        ' teardown.
        moLog.EnableRaisingEvents = False
        moLog.Dispose()
        moLog = Nothing
    End Sub

    Private Sub moLog_EntryWritten(ByVal sender As Object, ByVal e As EntryWrittenEventArgs) Handles moLog.EntryWritten
        ' The entry text goes only to trace output; the raised event carries no data.
        System.Diagnostics.Trace.WriteLine(e.Entry.Message)
        Raise_Event(on_entry_added, Nothing)
    End Sub


End Class
