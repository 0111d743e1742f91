Imports gfCore
Imports Microsoft.visualBasic
Imports System.ComponentModel
''' <summary>
''' A trigger whose whole behaviour is to raise on_timer whenever the inherited gfTrigger timer
''' calls OnTimer; when that happens depends only on the RunWhen string built in Start.
''' </summary>
<Description("Fires at a specified time"), Group("time")> Public Class at_time : Inherits gfTrigger
    '===========================================================================
    '=   Events
    '===========================================================================
    <Description("Raised at the specified time.")> Public on_timer As New gfEventClass("on_timer")


    ''' <summary>
    ''' Initialization for the trigger.
    ''' </summary>
    ''' <param name="Run_When"></param>
    ''' <remarks></remarks>
    Public Sub Start(<Description("When the trigger fires." & _
    "  One or more of: Mon,Tue,Wed,Thur,Fri,Sat,Sun followed by time (hh:nn).")> ByVal Run_When As String)
        ' The schedule text gets the AT keyword in front, so "Mon,Fri 09:30" becomes RunWhen "AT
        ' Mon,Fri 09:30".
        Me.RunWhen = "AT " & Run_When
    End Sub

    Public Overrides Sub OnTimer()
        Raise_Event(on_timer, Nothing)
    End Sub

    Public Overrides Sub Stopping()

    End Sub
End Class
