' Wraps an igfServerInterface engine and exposes the same interface to the UI. The engine is
' either created in-process from the gfCore assembly or reached through a .NET Remoting proxy.
' Most calls run on a thread-pool thread through a delegate's BeginInvoke, while
' WaitForRemoteCallToComplete keeps the UI pumping messages until the call finishes or a timeout
' passes; a call that times out yields its return type's default value. Connect,
' ClientDisconnecting, GetRegistrationNumber, GetSettingsGroupHTML and Start call the engine
' directly and block. Disconnect does not wait at all and reports completion through the
' Disconnected event.
Imports gfInterface.gfComInterface

Class remoteNORROFENEngine

    Implements igfServerInterface

    ''' <summary>
    ''' Raised from Disconnect_async_callback, which runs on the thread-pool thread that finished
    ''' the disconnect, so handlers that touch controls must marshal back to the UI thread.
    ''' </summary>
    Public Event Disconnected()

    ''' <summary>
    ''' The engine that every member forwards to; it is set once in the constructor and never
    ''' replaced.
    ''' </summary>
    Private moRemoteServer As gfInterface.gfComInterface.igfServerInterface

    Public Sub New(ByVal bLocalServer As Boolean, ByVal sName As String)

        ' Local mode: CreateInstance loads the type by assembly and type name into this process
        ' and returns an ObjectHandle, which Unwrap turns into the object itself, and the engine
        ' is then started here with the given name. Remote mode only builds a proxy for the URL
        ' from the settings, and the server is not contacted until the first call made through it.
        If bLocalServer Then
            moRemoteServer = CType( _
               Activator.CreateInstance("gfCore", "gfCore.gfTaskManager").Unwrap(), _
               igfServerInterface)

            moRemoteServer.Start(sName)
        Else
            'sets the server name. Remoting calls will be directed here.
            moRemoteServer = DirectCast( _
               Activator.GetObject( _
                  GetType(igfServerInterface), _
                  gfRemotingSettings.getClientToEngineConnectionString(sName)), _
                  igfServerInterface)
        End If

    End Sub

    'call this if will wait for a remote call to return before timing out
    Private Function WaitForRemoteCallToComplete(ByVal oAsyncResult As IAsyncResult, Optional ByVal iTimeout As Integer = 15) As Boolean

        ' Polls instead of blocking on the wait handle so that Application.DoEvents keeps the
        ' window responsive. This also lets other UI events, including further calls into this
        ' class, run re-entrantly while waiting. Example: with the default of 15, a call that ends
        ' after 3 s returns True, and one still running at 15 s returns False.
        Dim bSuccess As Boolean = False

        Dim Timeout As Date = Now.AddSeconds(iTimeout)
        'end call when the server comes back
        Do Until oAsyncResult.IsCompleted Or Now > Timeout
            Application.DoEvents()
        Loop

        ' On timeout the wait handle is closed and False is returned, but the delegate keeps
        ' running on its pool thread.
        If Not oAsyncResult.IsCompleted Then
            oAsyncResult.AsyncWaitHandle.Close()
        Else
            bSuccess = True
        End If

        Return bSuccess

    End Function


    ''' <summary>
    ''' Forwarded synchronously with no timeout, as are Connect, GetRegistrationNumber,
    ''' GetSettingsGroupHTML and Start.
    ''' </summary>
    Public Sub ClientDisconnecting() Implements gfInterface.gfComInterface.igfServerInterface.ClientDisconnecting
        moRemoteServer.ClientDisconnecting()
    End Sub

    Public Function Connect() As gfInterface.eServerStatus Implements gfInterface.gfComInterface.igfServerInterface.Connect
        Return moRemoteServer.Connect()
    End Function

    ''' <summary>
    ''' Returns at once without waiting. The disconnect runs on a pool thread, and the callback
    ''' raises Disconnected when it ends, whether or not the engine call threw.
    ''' </summary>
    Public Function Disconnect(ByVal client As IClient) As Boolean Implements gfInterface.gfComInterface.igfServerInterface.Disconnect
        Dim RemDisconnect As New delgtDisconnect(AddressOf Disconnect_async)

        'end call when the server comes back
        RemDisconnect.BeginInvoke(client, AddressOf Disconnect_async_callback, Nothing)
    End Function

    Private Sub Disconnect_async(ByVal client As IClient)
        ' Names the worker thread so it can be told apart while the call is in flight; each _async
        ' helper does the same with its own label.
        ui.SetThreadName("Disconnecting")
        moRemoteServer.Disconnect(client)
    End Sub

    Private Sub Disconnect_async_callback(ByVal ar As IAsyncResult)

        RaiseEvent Disconnected()

    End Sub

    ''' <summary>
    ''' This pattern is shared by the waiting wrappers below. The _async helper is wrapped in a
    ''' delegate and started on a pool thread with no callback, then the wrapper waits up to 15 s.
    ''' EndInvoke is called only if the call completed, and it also rethrows any exception the
    ''' engine call raised.
    ''' </summary>
    Public Function StartServer() As Boolean Implements gfInterface.gfComInterface.igfServerInterface.StartServer
        Dim ar As IAsyncResult
        Dim RemStartServer As New delgtRemoteCall_ret_bool(AddressOf StartServer_async)

        'end call when the server comes back
        ar = RemStartServer.BeginInvoke(Nothing, Nothing)

        ' The engine's own result, or False when the call did not finish within the timeout.
        If WaitForRemoteCallToComplete(ar) Then Return RemStartServer.EndInvoke(ar)

    End Function

    Private Function StartServer_async() As Boolean
        ui.SetThreadName("Starting")

        Return moRemoteServer.StartServer()

    End Function

    Public Function StopServer() As Boolean Implements gfInterface.gfComInterface.igfServerInterface.StopServer
        Dim ar As IAsyncResult
        Dim RemStopServer As New delgtRemoteCall_ret_bool(AddressOf StopServer_async)

        'end call when the server comes back
        ar = RemStopServer.BeginInvoke(Nothing, Nothing)

        ' As with StartServer.
        If WaitForRemoteCallToComplete(ar) Then Return RemStopServer.EndInvoke(ar)

    End Function

    Private Function StopServer_async() As Boolean
        ui.SetThreadName("Stopping")

        Return moRemoteServer.StopServer()

    End Function

    Public Function RestartServer() As Boolean Implements gfInterface.gfComInterface.igfServerInterface.RestartServer
        Dim ar As IAsyncResult
        Dim RemRestartServer As New delgtRemoteCall_ret_bool(AddressOf RestartServer_async)

        'end call when the server comes back
        ar = RemRestartServer.BeginInvoke(Nothing, Nothing)

        ' As with StartServer.
        If WaitForRemoteCallToComplete(ar) Then Return RemRestartServer.EndInvoke(ar)

    End Function

    Private Function RestartServer_async() As Boolean
        ui.SetThreadName("Restarting")

        Return moRemoteServer.RestartServer()

    End Function


    ''' <summary>
    ''' Empty body: events fired through this wrapper are not passed on to the engine.
    ''' </summary>
    Public Sub FireEvent(ByVal message As String, ByVal guidID As System.Guid, ByVal eMessageCode As gfInterface.egfMessageCodes) Implements gfInterface.gfComInterface.igfServerInterface.FireEvent
    End Sub

    Public Function GetAutoStart() As Boolean Implements gfInterface.gfComInterface.igfServerInterface.GetAutoStart
        Dim ar As IAsyncResult
        Dim RemGetAutoStart As New delgtRemoteCall_ret_bool(AddressOf GetAutoStart_async)

        'end call when the server comes back
        ar = RemGetAutoStart.BeginInvoke(Nothing, Nothing)

        ' On timeout this returns False, the same value as an engine reporting auto-start off.
        If WaitForRemoteCallToComplete(ar) Then Return RemGetAutoStart.EndInvoke(ar)

    End Function

    Private Function GetAutoStart_async() As Boolean
        ui.SetThreadName("Getting AutoStart")
        Return moRemoteServer.GetAutoStart()
    End Function


    Public Function GetConfig() As String Implements gfInterface.gfComInterface.igfServerInterface.GetConfig
        Dim ar As IAsyncResult
        Dim RemGetConfig As New delgtRemoteCall_ret_string(AddressOf GetConfig_async)

        'end call when the server comes back
        ar = RemGetConfig.BeginInvoke(Nothing, Nothing)

        ' On timeout the result is Nothing rather than an empty string; the same holds for the
        ' other String wrappers.
        If WaitForRemoteCallToComplete(ar) Then Return RemGetConfig.EndInvoke(ar)

    End Function

    Private Function GetConfig_async() As String
        ui.SetThreadName("Getting GetConfig")
        Return moRemoteServer.GetConfig()
    End Function

    Public Function GetLicenceStatus() As String Implements gfInterface.gfComInterface.igfServerInterface.GetLicenceStatus

        Dim ar As IAsyncResult
        Dim RemRemote As New delgtRemoteCall_ret_string(AddressOf GetLicenceStatus_async)

        'end call when the server comes back
        ar = RemRemote.BeginInvoke(Nothing, Nothing)

        If WaitForRemoteCallToComplete(ar) Then Return RemRemote.EndInvoke(ar)

    End Function

    Private Function GetLicenceStatus_async() As String
        ui.SetThreadName("Getting LicenceStatus")
        Return moRemoteServer.GetLicenceStatus()
    End Function

    Public Function GetPluginsXML() As String Implements gfInterface.gfComInterface.igfServerInterface.GetPluginsXML

        Dim ar As IAsyncResult
        Dim RemGetPluginsXML As New delgtRemoteCall_ret_string(AddressOf GetPluginsXML_async)

        'end call when the server comes back
        ar = RemGetPluginsXML.BeginInvoke(Nothing, Nothing)

        If WaitForRemoteCallToComplete(ar) Then Return RemGetPluginsXML.EndInvoke(ar)

    End Function

    Private Function GetPluginsXML_async() As String
        ui.SetThreadName("Getting GetPluginsXML")
        Return moRemoteServer.GetPluginsXML()
    End Function

    Public Function GetRegistrationNumber() As Double Implements gfInterface.gfComInterface.igfServerInterface.GetRegistrationNumber
        Return moRemoteServer.GetRegistrationNumber()
    End Function

    ''' <summary>
    ''' The ByRef arguments pass straight through, so the engine's changes to oMessages, oBuffer and
    ''' bValid reach the caller.
    ''' </summary>
    Public Function GetSettingsGroupHTML(ByVal sToolName As String, ByRef oMessages As gfInterface.gfComInterface.SettingsGroupMessage, ByRef oBuffer() As Object, ByRef bValid As Boolean) As String Implements gfInterface.gfComInterface.igfServerInterface.GetSettingsGroupHTML
        Return moRemoteServer.GetSettingsGroupHTML(sToolName, oMessages, oBuffer, bValid)
    End Function

    Public Function GetStatus() As gfInterface.eServerStatus Implements gfInterface.gfComInterface.igfServerInterface.GetStatus

        Dim ar As IAsyncResult
        Dim RemGetStatus As New Func(Of gfInterface.eServerStatus)(AddressOf GetStatus_async)

        'end call when the server comes back
        ar = RemGetStatus.BeginInvoke(Nothing, Nothing)

        ' On timeout the enum's zero value is returned, which the caller cannot tell apart from a
        ' real status with that value.
        If WaitForRemoteCallToComplete(ar) Then Return RemGetStatus.EndInvoke(ar)

    End Function

    Private Function GetStatus_async() As gfInterface.eServerStatus
        ui.SetThreadName("Getting GetStatus")
        Return moRemoteServer.GetStatus()
    End Function

    Public Function GetWorkloadXML() As String Implements gfInterface.gfComInterface.igfServerInterface.GetWorkloadXML

        Dim ar As IAsyncResult
        Dim RemGetWorkloadXML As New delgtRemoteCall_ret_string(AddressOf GetWorkloadXML_async)

        'end call when the server comes back
        ar = RemGetWorkloadXML.BeginInvoke(Nothing, Nothing)

        If WaitForRemoteCallToComplete(ar) Then Return RemGetWorkloadXML.EndInvoke(ar)

    End Function

    Private Function GetWorkloadXML_async() As String
        ui.SetThreadName("GettingWorkload")
        Return moRemoteServer.GetWorkloadXML()
    End Function

    Public Sub SetAutoStart(ByVal bAutoStart As Boolean) Implements gfInterface.gfComInterface.igfServerInterface.SetAutoStart

        Dim ar As IAsyncResult
        Dim RemSetAutoStart As New delgtRemoteCall_bool(AddressOf SetAutoStart_async)

        'end call when the server comes back
        ar = RemSetAutoStart.BeginInvoke(bAutoStart, Nothing, Nothing)

        ' On timeout the caller gets no indication, and the pool thread may still apply the
        ' setting later.
        If WaitForRemoteCallToComplete(ar) Then RemSetAutoStart.EndInvoke(ar)

    End Sub


    Public Sub SetAutoStart_async(ByVal bAutoStart As Boolean)
        ui.SetThreadName("Setting AutoStart")
        moRemoteServer.SetAutoStart(bAutoStart)
    End Sub

    Public Sub SetReleaseCode(ByVal sReleaseCode As String) Implements gfInterface.gfComInterface.igfServerInterface.SetReleaseCode
        Dim ar As IAsyncResult
        Dim RemSetReleaseCode As New delgtRemoteCall_string(AddressOf SetReleaseCode_async)

        'end call when the server comes back
        ar = RemSetReleaseCode.BeginInvoke(sReleaseCode, Nothing, Nothing)

        If WaitForRemoteCallToComplete(ar) Then RemSetReleaseCode.EndInvoke(ar)

    End Sub


    Public Sub SetReleaseCode_async(ByVal sReleaseCode As String)
        ui.SetThreadName("Setting ReleaseCode")
        moRemoteServer.SetReleaseCode(sReleaseCode)
    End Sub


    Public Function UpdateWorkloadXML(ByVal sXML As String) As Boolean Implements gfInterface.gfComInterface.igfServerInterface.UpdateWorkloadXML

        Dim ar As IAsyncResult
        Dim RemUpdateWorkloadXML As New delgtRemoteCall_string_ret_bool(AddressOf UpdateWorkloadXML_async)

        'end call when the server comes back
        ar = RemUpdateWorkloadXML.BeginInvoke(sXML, Nothing, Nothing)

        ' If the wait times out, the function falls through and returns False.
        If WaitForRemoteCallToComplete(ar) Then
            Return RemUpdateWorkloadXML.EndInvoke(ar)
        End If

    End Function

    Public Function UpdateWorkloadXML_async(ByVal sXML As String) As Boolean
        ui.SetThreadName("Setting ReleaseCode")
        Return moRemoteServer.UpdateWorkloadXML(sXML)
    End Function

    ''' <summary>
    ''' client is ByRef so the engine can hand back a changed reference. EndInvoke(client, ar)
    ''' copies that value back, and on timeout client keeps whatever it held before.
    ''' </summary>
    Public Function SubscribeForEvents(ByRef client As IClient) As Boolean Implements gfInterface.gfComInterface.igfServerInterface.SubscribeForEvents
        Dim ar As IAsyncResult
        Dim RemSubscribeForEvents As New delgtRemoteCall_client_ret_bool(AddressOf SubscribeForEvents_async)

        'end call when the server comes back
        ar = RemSubscribeForEvents.BeginInvoke(client, Nothing, Nothing)

        If WaitForRemoteCallToComplete(ar) Then
            Return RemSubscribeForEvents.EndInvoke(client, ar)
        End If

    End Function

    Public Function SubscribeForEvents_async(ByRef client As IClient) As Boolean
        ui.SetThreadName("Setting ReleaseCode")
        Return moRemoteServer.SubscribeForEvents(client)
    End Function

    ''' <summary>
    ''' When the argument is omitted, Nothing is passed on to the engine unchanged.
    ''' </summary>
    Public Sub Start(Optional ByVal sServer As String = Nothing) Implements gfInterface.gfComInterface.igfServerInterface.Start
        moRemoteServer.Start(sServer)
    End Sub

End Class
