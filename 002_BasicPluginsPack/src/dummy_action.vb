' A test action in the "testing" group. When executed, it raises a low-priority information
' message with its class name and the given value, then returns Return_KeepProcessing. Its two
' events and its value field are declared but not used here.
Imports gfCore
Imports gfInterface
<System.ComponentModel.Description("Dummy Action")> _
<Group("testing")> _
Public Class dummy_action
    Inherits gfAction

    <System.ComponentModel.Description("Raised by default")> _
    Public on_dummy_action_event As New gfEventClass("on_dummy_action_event")
    <System.ComponentModel.Description("Raised by default")> _
    Public on_dummy_action_event2 As New gfEventClass("on_dummy_action_event2")

    <System.ComponentModel.Description("Dummy value.")> _
    Public dummy_action_value As New gfValueClass("dummy_action_value")


    Overloads Function Execute( _
                  <ComponentModel.Description("Value")> ByVal Value As String _
                  ) As gfAction.eReturnCode
        Try
            ' With Value "abc", the message reads "<ClassName> VALUE=abc".
            Raise_Message(String.Format("{0} VALUE={1}", ClassName, Value), egfMessageCodes.Information_Low)
            Return eReturnCode.Return_KeepProcessing
        Catch ex As Exception
            Raise_Error(FormatError(ex))
        End Try
    End Function

End Class
