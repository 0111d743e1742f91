' Declares the server state values and assembly-internal delegate signatures for connecting,
' disconnecting, and raising state, status and message notifications that carry a server name or a
' message code.
Imports gfInterface.gfComInterface
Imports gfInterface.gfInterface

Public Enum server_states
    connected
    disconnected
    stopped
    started
    tasks_changed
End Enum

Friend Delegate Sub delgtDisconnect(ByVal client As IClient)
Friend Delegate Function delgtConnect() As Boolean
Friend Delegate Sub delgtConnectFinish()

Friend Delegate Function delgtRaiseStateChanged( _
    ByVal sServer As String, _
    ByVal eNewState As server_states) As Object

Friend Delegate Function delgtRaiseStatusMessage(ByVal sMessage As String) As Object

Friend Delegate Function delgtRaiseMessage( _
    ByVal sMessage As String, _
    ByVal eMessageCode As gfInterface.egfMessageCodes) As Object
