' Turns remotely delivered messages into a local MessageReceived event that UI code can handle.
Imports System.Runtime.CompilerServices
Imports gfInterface
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Runtime.Serialization.Formatters.Binary
Imports gfInterface.gfComInterface

<Serializable()> Public Class uiRemotingEventHandler
    Inherits RemotingEventsClient

    Public Event MessageReceived(ByVal message As String, ByVal guidID As System.Guid, ByVal eMessageCode As gfInterface.egfMessageCodes)
   
    ''' <summary>
    ''' Returns Nothing, since no result is ever assigned.
    ''' </summary>
    Public Overrides Function ReceiveMessage(ByVal message As String, ByVal guidID As Guid, ByVal eMessageCode As gfInterface.egfMessageCodes) As Object

        Try
            ui.SetThreadName("EventsListener")

            ' Handlers run synchronously on the thread that delivered the message, not necessarily
            ' the UI thread.
            RaiseEvent MessageReceived(message, guidID, eMessageCode)
        Catch ex As Exception
            ' Handler exceptions stop here; only their message is traced, so the remote caller
            ' never sees them.
            Trace.WriteLine(ex.Message)
        End Try
    End Function

    Public Sub New(ByVal sName As String)
        Name = sName
    End Sub

End Class
