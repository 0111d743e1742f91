' Logs the assignment, then sets a named value to the given string; the value handle is built from
' Value_Name at run time, so any name can be set.
Imports gfCore
Imports gfInterface
Imports System.ComponentModel

<Group("Workflow"), Description("Set a Value")> _
Public Class set_value
    Inherits gfAction

    Public Function Execute(<Description("Value Type to set")> ByVal Value_Name As String, <Description("Value")> ByVal Value As String) As eReturnCode
        Try
            Raise_Message(String.Format("{0} {1}={2}", ClassName, Value_Name, Value), egfMessageCodes.Information)

            Raise_SetValue(New gfValueClass(Value_Name), Value)

            Return eReturnCode.Return_KeepProcessing

        Catch ex As Exception
            Raise_Error(Utils.FormatError(ex))
        End Try
    End Function

End Class
