' Logs the chosen value and raises on_choice with Value passed to Raise_Event, so that one step
' can route a workflow by a value such as a file extension.
Imports gfCore
Imports gfInterface
Imports System.ComponentModel

<Group("Workflow"), Description("Raise an event based on a value")> _
Public Class choose
    Inherits gfAction


    <Description("Raised for the chosen value"), ValueHint("{Value} parameter"), AllowMultiple()> Public on_choice As New gfEventClass("on_choice")

    Public Function Execute(<Description("This is the value that will be raised in the on_choice event.  Eg. {ext} to choose actions based on a file extension.")> ByVal Value As String) As eReturnCode

        Try
            Raise_Message(String.Format("{0} VALUE={1}", ClassName, Value), egfMessageCodes.Information)
            ' Raise_Event's result is not used, so on success the action returns
            ' Return_KeepProcessing whatever the handlers did.
            Raise_Event(on_choice, Value)

            Return eReturnCode.Return_KeepProcessing

        Catch ex As Exception
            Raise_Error(Utils.FormatError(ex))
        End Try
    End Function

End Class
