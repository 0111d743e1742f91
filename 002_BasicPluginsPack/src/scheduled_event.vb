Imports gfCore
Imports Microsoft.visualBasic
Imports System.ComponentModel
<Group("time"), Description("Fires according to a schedule.")> Public Class scheduled_event : Inherits gfTrigger
    '===========================================================================
    '=   Events
    '===========================================================================
    Public on_timer As New gfEventClass("on_timer")


    ''' <summary>
    ''' Initialization for the trigger.
    ''' </summary>
    ''' <param name="Run_When">
    ''' The days on which the trigger will be run.  To create a single schedule for Monday and Tuesday at 2pm, and Wednesday at 10am:
    ''' <code>client-WHEN Run_When "Mon,Tue" = "02:00 PM"; Run_When "Wed" = "10:00AM";</code>
    ''' </param>
    ''' <remarks></remarks>
    Public Sub Start(<Handler("client-WHEN"), Description("When the trigger will be fired.")> ByVal Run_When As String)
        Me.RunWhen = Run_When
    End Sub

    Public Overrides Sub OnTimer()
        Raise_Event(on_timer, Nothing)
    End Sub

    Public Overrides Sub Stopping()

    End Sub
End Class
