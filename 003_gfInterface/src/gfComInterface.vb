Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Messaging

''' <summary>
''' Defines the contract between remoting clients and the engine: a callback interface clients
''' implement, the operations the engine exposes, connection constants, a base class for client
''' callback objects and serializable messages describing settings-form input. A client builds its
''' connection address from gfRemotingSettings, subscribes an IClient implementation, and then
''' receives pushed messages through ReceiveMessage. SettingsGroupMessage collects control id and
''' value pairs for one tool and group; Add folds another message's first control value into it, so
''' several events can produce one combined form.
''' </summary>
Public Class gfComInterface
    ''' <summary>
    ''' Both constants are the same character; cmdDelim joins tool and group ids in HandlerGroup.
    ''' </summary>
    Public Const cmdChar As String = "%"
    Public Const cmdDelim As String = "%"
    ''' <summary>
    ''' Implemented by objects that receive messages pushed from the engine, each carrying text, an
    ''' identifying Guid and an egfMessageCodes value.
    ''' </summary>
    Public Interface IClient
        Property Name() As String
        Function ReceiveMessage(ByVal message As String, ByVal guidID As Guid, ByVal eMessageCode As egfMessageCodes) As Object
    End Interface

    '' these methods can be called remotely - ie to other computers
    Interface igfServerInterface
        Function StartServer() As Boolean
        Function StopServer() As Boolean
        Function RestartServer() As Boolean

        Function GetConfig() As String  ' retrieves the config in its present state as XML
        Function GetStatus() As eServerStatus ' gets the current status
        Function GetPluginsXML() As String
        ''' <summary>
        ''' The ByRef parameters let the implementation hand back updated messages, a buffer and a
        ''' validity flag along with the returned HTML.
        ''' </summary>
        Function GetSettingsGroupHTML(ByVal sToolName As String, ByRef oMessages As SettingsGroupMessage, _
                                      ByRef oBuffer() As Object, ByRef bValid As Boolean) As String
        Function GetWorkloadXML() As String ' gets the workload settings and connection settings
        Function UpdateWorkloadXML(ByVal sXML As String) As Boolean

        Sub ClientDisconnecting()

        Sub Start(Optional ByVal sServer As String = Nothing)
        Function SubscribeForEvents(ByRef client As IClient) As Boolean
        Sub FireEvent(ByVal message As String, ByVal guidID As Guid, ByVal eMessageCode As egfMessageCodes)

        Function Connect() As eServerStatus
        Function Disconnect(ByVal client As IClient) As Boolean

        Function GetAutoStart() As Boolean
        Sub SetAutoStart(ByVal bAutoStart As Boolean)

        Function GetLicenceStatus() As String ' returns the status string
        Function GetRegistrationNumber() As Double

        Sub SetReleaseCode(ByVal sReleaseCode As String) ' sets the license code

    End Interface

    Public Class gfRemotingSettings
        ''' <summary>
        ''' Port 0 in the other constants leaves the choice of port to the remoting channel, which
        ''' picks a free one.
        ''' </summary>
        Public Const engine_port As Integer = 59153
        Public Const client_events_port As Integer = 0
        Public Const engine_name As String = "NORROFENEngine"
        Public Const client_events_name As String = "NORROFENEngineEvents"
        Public Const remoting_over_http As Boolean = False
        Public Const any_free_port As Integer = 0


        Public Shared Function getClientToEngineConnectionString(ByVal sServer As String) As String
            Return String.Format("{0}://{1}:{2}/{3}" _
                                 , IIf(remoting_over_http, "http", "tcp") _
                                 , sServer, engine_port, engine_name)
        End Function

        Public Shared Function getEngineToClientConnectionString() As String
        End Function

    End Class
    ''' <summary>
    ''' remoting class that allows the client to send events to the server
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()> Public MustInherit Class RemotingEventsClient
        Inherits MarshalByRefObject
        Implements IClient

        Private msName As String


        ''' <summary>
        ''' Passes the base lease through Utils.EndlessLease before returning it, so the lease the
        ''' remoting runtime applies to this callback object is whatever that helper produces.
        ''' </summary>
        Public Overrides Function InitializeLifetimeService() As Object
            Dim lease As System.Runtime.Remoting.Lifetime.ILease = CType(MyBase.InitializeLifetimeService(), System.Runtime.Remoting.Lifetime.ILease)
            Return Utils.EndlessLease(lease)
        End Function

        ''' <summary>
        ''' Subclasses decide how each pushed message is handled; the return value goes back to the
        ''' engine's caller.
        ''' </summary>
        Public MustOverride Function ReceiveMessage(ByVal message As String, ByVal guidID As Guid, _
                                                    ByVal eMessageCode As egfMessageCodes) As Object Implements gfComInterface.IClient.ReceiveMessage

        Public Property Name() As String Implements gfComInterface.IClient.Name
            Get
                Return msName
            End Get
            Set(ByVal value As String)
                msName = value
            End Set
        End Property
    End Class
    ''' <summary>
    ''' One control's id and value; Value is rewritten in place when SettingsGroupMessage.Add merges
    ''' a later value for the same control.
    ''' </summary>
    <Serializable()> Public Class SettingsControlMessage
        Public ControlId As String
        Public Value As String

        Public Sub New(ByVal sControlId As String, ByVal sValue As String)
            ControlId = sControlId
            Value = sValue
        End Sub


    End Class
    <Serializable()> Public Class SettingsGroupMessage

        Public ToolId As String
        Public GroupId As String
        Public Request As String ' this is the event if many fire at ony to change somethign based on the other
        ''' <summary>
        ''' Holds SettingsControlMessage items; the constructor adds one, so a newly built message
        ''' is never empty.
        ''' </summary>
        Public malMessages As System.Collections.ArrayList

        ''' <summary>
        ''' Records the tool, group and request, then seeds the list with the control value that
        ''' triggered the message.
        ''' </summary>
        Public Sub New(ByVal sToolId As String, ByVal sGroupId As String, ByVal sControlId As String, _
                       ByVal sValue As String, ByVal sRequest As String)
            If malMessages Is Nothing Then
                malMessages = New System.Collections.ArrayList
                ToolId = sToolId
                GroupId = sGroupId
                Request = sRequest
            End If
            malMessages.Add(New SettingsControlMessage(sControlId, sValue))
        End Sub

        Public ReadOnly Property HandlerGroup() As String
            Get
                ' For ToolId "T1" and GroupId "G2" this returns "T1%G2".
                Return ToolId & cmdDelim & GroupId
            End Get
        End Property

        ''' <summary>
        ''' Only the first control of oMess is merged, and oMess must hold at least one, since
        ''' FirstControlMessage returns Nothing when its list is empty.
        ''' </summary>
        Public Sub Add(ByVal oMess As SettingsGroupMessage)
            ' adds the given message to this message - combinging values so form can be generated from the combo message
            Dim oMControl As SettingsControlMessage
            Dim oFirst As SettingsControlMessage = oMess.FirstControlMessage
            Dim bAdded As Boolean = False

            For Each oMControl In malMessages
                ' Every control with a matching id gets the value appended, e.g. existing "a"/"1"
                ' plus incoming "a"/"2" becomes "a"/"1,2".
                If oMControl.ControlId = oFirst.ControlId Then
                    'found the control - now add the value to it
                    'only ok for a single value
                    bAdded = True
                    oMControl.Value = oMControl.Value & "," & oFirst.Value
                End If

            Next
            ' An unmatched control is added as a new entry holding its own value.
            If Not bAdded Then
                malMessages.Add(New SettingsControlMessage(oFirst.ControlId, oFirst.Value))
            End If

        End Sub

        Public ReadOnly Property FirstControlMessage() As SettingsControlMessage
            Get
                ' The list holds SettingsControlMessage objects, so item 0 is returned as one; an
                ' empty list yields Nothing.
                If malMessages.Count > 0 Then Return malMessages.Item(0)
                Return Nothing
            End Get
        End Property


    End Class


End Class
