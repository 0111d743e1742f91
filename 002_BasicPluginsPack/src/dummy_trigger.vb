' A test trigger that stores its settings when started. Each time OnTimer runs, it raises its
' first event with no data. Its second event and its value field are declared but not used here,
' and Stopping does nothing.
Imports gfCore
Imports gfInterface
<System.ComponentModel.Description("Dummy Trigger")> _
<Group("testing")> _
Public Class dummy_trigger
    Inherits gfTrigger

    Private msModuleVar As String
    Private msModuleVar2 As String

    <System.ComponentModel.Description("Raised by default")> _
    Public on_dummy_trigger_event As New gfEventClass("on_dummy_trigger_event")
    <System.ComponentModel.Description("Raised by default")> _
    Public on_dummy_trigger_event2 As New gfEventClass("on_dummy_trigger_event2")

    <System.ComponentModel.Description("Dummy value.")> _
    Public dummy_trigger_value As New gfValueClass("dummy_trigger_value")

    Overloads Sub Start( _
                   <System.ComponentModel.Description("Dummy string setting")> _
                   ByVal Dummy_Setting1 As String, _
                   <System.ComponentModel.Description("Another setting")> _
                   Optional ByVal Dummy_Setting_Opt As String = "a default" _
                   )
        ' The settings are kept in private fields, but nothing in this class reads them
        ' afterwards.
        msModuleVar = Dummy_Setting1
        msModuleVar2 = Dummy_Setting_Opt
    End Sub

    Overrides Sub OnTimer()
        ' Nothing is passed as the event's data.
        Raise_Event(on_dummy_trigger_event, Nothing)
    End Sub

    Overrides Sub Stopping()
    End Sub

End Class
