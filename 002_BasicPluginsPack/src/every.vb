Imports gfCore
Imports Microsoft.visualBasic
Imports System.ComponentModel
<Group("time"), Description("Fires at regular intervals")> Public Class every : Inherits gfTrigger
    '===========================================================================
    '=   Events
    '===========================================================================
    <Description("Raised at specified interval.")> Public on_timer As New gfEventClass("on_timer")

    ''' <summary>
    ''' An example of how to use a start function to initialize a timer trigger
    ''' </summary>
    ''' <param name="Run_When">The interval to fire on - this will vary depending on the unit specified.  Number followed by first letter of unit.
    ''' Nb Months are not supported. 
    ''' Eg. 5s (Every 5 seconds), 10n (Every 10 minutes), 4h (Every 4 hours), 5d (Every 5 days)
    ''' </param>
    ''' <remarks></remarks>
    Public Sub Start(<Description("How often the trigger fires. Eg. 5s (Every 5 seconds), 10n (Every 10 minutes), 4h (Every 4 hours), 5d (Every 5 days)")> ByVal Run_When As String)
        Me.RunWhen = "EVERY " & Run_When
    End Sub

    Public Overrides Sub OnTimer()
        Raise_Event(on_timer, Nothing)
    End Sub

    Public Overrides Sub Stopping()

    End Sub
End Class
