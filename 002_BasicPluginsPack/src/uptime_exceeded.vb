Imports gfCore
Imports gfInterface
Imports Microsoft.VisualBasic
Imports System.ComponentModel
''' <summary>
''' Trigger that polls the machine's uptime at a fixed interval, publishes it in whole hours as the
''' uptime Value, and raises exceeded on each poll while it stays above the threshold.
''' </summary>
<Group("machine"), Description("Triggers when the server has been running for longer than a specified time")> Public Class uptime_exceeded : Inherits gfCore.gfTrigger
    '===========================================================================
    '=   Events
    '===========================================================================
    <Description("Raised if the uptime has threshold has been exceeded")> Public exceeded As New gfEventClass("exceeded")

    '===========================================================================
    '=   Values
    '===========================================================================
    <Description("The server uptime (in hours)")> Public uptime As New gfValueClass("uptime")

    Private mlThreshold As Long
    Public Function Start(<Units("seconds"), Description("How often to check uptime")> Optional ByVal Run_Every As Integer = 10, <Description("Uptime threshold"), Units("hours")> Optional ByVal Uptime_Threshold As Integer = 10) As eReturnCode
        'Nb. This function starts the timer
        Start = eReturnCode.Started_OK
        Try
            ' Run_Every seconds becomes a schedule such as "EVERY 10s" with the defaults.
            Me.RunWhen = "EVERY " & Run_Every & "s"
            mlThreshold = Uptime_Threshold
            Raise_Message(String.Format("{0} {1}", ClassName, Uptime_Threshold), egfMessageCodes.Information)
        Catch ex As Exception
            ' A failure here is only logged; Start still returns Started_OK.
            Raise_Message(gfInterface.Utils.FormatError(ex), egfMessageCodes.Err)
        End Try

    End Function

    Public Overrides Sub OnTimer()
        ' Int drops the fraction, so with a threshold of 10, an uptime of 10.9 hours gives 10 and
        ' does not fire, while 11.0 hours fires.
        Dim up As Long = Int(WMIServices.GetUpTime().TotalHours)
        Raise_SetValue(uptime, up, False, False)
        If up > mlThreshold Then
            Raise_Event(exceeded, Nothing)
        End If
    End Sub

    Public Overrides Sub Stopping()

    End Sub
End Class
