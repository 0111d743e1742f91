Imports gfCore
Imports gfInterface
Imports Microsoft.visualBasic
Imports System.ComponentModel

''' <summary>
''' Action that reports the Schedule argument as an information message and lets processing
''' continue.
''' </summary>
<Description("Check current time against a schedule.  NYI"), Group("time")> Public Class check_schedule : Inherits gfAction
    '===========================================================================
    '=   Events
    '===========================================================================
    <Description("Raised if current time is allowed by the schedule")> Public on_time_ok As New gfEventClass("on_time_ok")
    <Description("Raised if current time is allowed by the schedule")> Public on_time_not_ok As New gfEventClass("on_time_not_ok")

    ''' <summary>
    ''' Schedule is passed straight into the information message without being parsed.
    ''' </summary>
    Public Function Execute(<Handler("client-WHEN"), Description("Schedule NYI")> ByVal Schedule As String) As eReturnCode
        ' The result stays Return_StopProcessingThis only if building or sending the log message
        ' throws; otherwise it becomes Return_KeepProcessing.
        Execute = eReturnCode.Return_StopProcessingThis
        Try
            Raise_Message(String.Format("{0} SCHEDULE {1}", ClassName, Schedule), egfMessageCodes.Information)
            Execute = eReturnCode.Return_KeepProcessing
        Catch ex As Exception
            Raise_Error(gfInterface.Utils.FormatError(ex))
        End Try
    End Function
End Class
