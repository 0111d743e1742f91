' Shows one remote server as a block of tasks on a flowchart panel, and handles connecting to that
' server, loading its plug-ins and workload, editing the task list, and writing the list back to
' the server as XML. Connect starts Connect_async on a pool thread, and its callback then loads
' plug-ins and workload before ConnectComplete_async finishes on the form's thread. Events that
' must reach the form are passed through mfrmMainForm.Invoke by the Raise* helpers. malTasks holds
' the tasks in order for drawing, hit-testing and serialising. mhtElementQuickLookup maps element
' ids to elements so that server messages can make the matching element blink.
Imports gfInterface.gfData
Imports System.Xml
Imports System.Threading

Public NotInheritable Class uiServer
	Inherits uiElement

    ''' <summary>
    ''' Tasks in display order, which is also the order getXML writes them and the order
    ''' InitialiseUIWorkload numbers them from 1.
    ''' </summary>
    Private malTasks As ArrayList
    ''' <summary>
    ''' Stored at construction; the test-bed constructor passes Nothing.
    ''' </summary>
    Private mpanFlowchart As Panel
    ''' <summary>
    ''' Gives access to the shared plug-in manager and to RemoveServer; the test-bed constructor
    ''' leaves it unset.
    ''' </summary>
    Private moParentServerManager As uiServerConnectionManager

#Region "Constructor & Destructor"
    ' A normal windows server
	Public Sub New(ByRef oParentServerManager As Object, ByVal sServer As String, ByRef frmMainForm As frmMain, ByRef panFlowchart As Panel, ByVal sConnectionProtocol As String, ByVal bLocalServer As Boolean)
		' The server name becomes the element's Name, which labels every message and state-change
		' event raised below.
		MyBase.New(sServer, "", "", "")

        mbTimedOut = False
		mbConnectionReturned = False
        mbConnectionValid = False
        mbTimedOut = False
		moParentServerManager = oParentServerManager
		' The deadline is 20 seconds after construction, and Connect sets it anew for each attempt.
		mdConnectionTimesOut = Now.AddSeconds(20)
        msConnectionProtocol = sConnectionProtocol
        ' An empty protocol falls back to "tcp".
        If msConnectionProtocol = "" Then
            msConnectionProtocol = "tcp"
        End If
        mbLocalServer = bLocalServer

		' Creates the collections that every later method relies on, so it must run before any
		' task or lookup call.
		Me.shared_new(frmMainForm, panFlowchart)

        meConnectionStatus = eConnectionStatus.initialised
        meLastKnowServerStatus = gfInterface.eServerStatus.Unkown
	End Sub

    ' A faked up server for self test (LOCAL)
    Public Sub New(ByRef oSvrTaskMan As gfInterface.gfComInterface.igfServerInterface, ByRef frmMainForm As Form)
        MyBase.New("TestBed", "", "", "")
        mbTimedOut = False

        ' This path sets the remote server directly instead of building one in Connect, and it
        ' never sets the deadline or connection status beyond initialised.
        Me.shared_new(frmMainForm, Nothing)
        Me.moRemoteServer = oSvrTaskMan
    End Sub

	''' <summary>
	''' Shared by both constructors. The collections start empty, and the workload load refills them
	''' later.
	''' </summary>
	Private Sub shared_new(ByRef frmMainForm As Form, ByRef panFlowchart As Panel)
		mhtElementQuickLookup = New Hashtable
        malBlinkElements = New ArrayList
		malTasks = New ArrayList
		mpanFlowchart = panFlowchart
		mfrmMainForm = frmMainForm
		mbIsDirty = False
        meConnectionStatus = eConnectionStatus.initialised
	End Sub

#End Region

    Public Event gfMessage(ByVal sText As String, ByVal eMessageCode As gfInterface.egfMessageCodes)
    Public Event gfStatusMessage(ByVal sText As String)

    ''' <summary>
    ''' Matches the signature expected by Control.Invoke for the state-change relay below.
    ''' </summary>
    Private Delegate Function delgtRaiseStateChanged(ByVal sServer As String, ByVal eNewState As server_states) As Object

    ''' <summary>
    ''' Called from worker threads. Control.Invoke runs RaiseMessage_async on the thread that owns
    ''' the main form and waits for it, so gfMessage handlers always run on the UI thread. A call
    ''' from the UI thread itself runs directly.
    ''' </summary>
    Private Function RaiseMessage(ByVal sMessage As String, ByVal eMessageCode As gfInterface.egfMessageCodes)
        RaiseMessage = Nothing
        Dim objectParams(1) As Object
        Dim d As delgtRaiseMessage = New delgtRaiseMessage(AddressOf RaiseMessage_async)
        objectParams(0) = sMessage
        objectParams(1) = eMessageCode
        mfrmMainForm.Invoke(d, objectParams)
    End Function

    ''' <summary>
    ''' Runs on the form's thread and only re-raises the event.
    ''' </summary>
    Private Function RaiseMessage_async(ByVal sMessage As String, ByVal eMessageCode As gfInterface.egfMessageCodes)
        RaiseMessage_async = Nothing
        RaiseEvent gfMessage(sMessage, eMessageCode)
    End Function

    Private Function RaiseStateChanged(ByVal sServer As String, ByVal eNewState As server_states)
        RaiseStateChanged = Nothing
        Dim objectParams(1) As Object
        Dim d As delgtRaiseStateChanged = New delgtRaiseStateChanged(AddressOf RaiseStateChanged_async)
        objectParams(0) = sServer
        objectParams(1) = eNewState
        mfrmMainForm.Invoke(d, objectParams)
    End Function

    Private Function RaiseStateChanged_async(ByVal sServer As String, ByVal eNewState As server_states)
        RaiseStateChanged_async = Nothing
        RaiseEvent gfServerStateChanged(MyBase.Name, server_states.disconnected)
    End Function

    ''' <summary>
    ''' Same marshalling pattern as RaiseMessage, with a single argument, for status-bar text.
    ''' </summary>
    Private Function RaiseStatusMessage(ByVal sMessage As String)
        RaiseStatusMessage = Nothing
        Dim objectParams(0) As Object
        Dim d As delgtRaiseStatusMessage = New delgtRaiseStatusMessage(AddressOf RaiseStatusMessage_async)
        objectParams(0) = sMessage
        mfrmMainForm.Invoke(d, objectParams)
    End Function

    Private Function RaiseStatusMessage_async(ByVal sMessage As String)
        RaiseStatusMessage_async = Nothing
        RaiseEvent gfStatusMessage(sMessage)
    End Function
#Region "Connection Process"
	''' <summary>
	''' Deadline checked by ConnectionReturned; Connect resets it to 20 seconds ahead on each
	''' attempt.
	''' </summary>
	Private mdConnectionTimesOut As Date
    ''' <summary>
    ''' Kept so that BeginInvoke and its IAsyncResult stay referenced while the connect runs.
    ''' </summary>
    Private moDelegate As delgtConnect
    Private moAsyncResult As IAsyncResult
    ''' <summary>
    ''' Set by any failure in the connect chain. While it is non-null, IsConnectionValid is False
    ''' and the callback skips loading.
    ''' </summary>
    Private mexConnectionErr As Exception
	''' <summary>
	''' Becomes True on success only after plug-ins and workload have loaded, so polling code sees a
	''' finished connection and not just a reachable server.
	''' </summary>
	Private mbConnectionReturned As Boolean
    Private mbConnectionValid As Boolean
    Private mbTimedOut As Boolean
    Private msConnectionProtocol As String

    ''' <summary>
    ''' The timeout is enforced here and nowhere else. Past the deadline, the getter records a
    ''' timeout error and latches mbConnectionReturned, so the message is raised once and
    ''' IsConnectionValid stays False afterwards. For example, connected at 10:00:00 and polled at
    ''' 10:00:21 with no reply, it reports returned with an error. The getter calls RaiseMessage,
    ''' which blocks until the main form's thread is free.
    ''' </summary>
    Public ReadOnly Property ConnectionReturned() As Boolean
        Get
            If mbConnectionReturned Then
                Return True
            Else
				If Now > mdConnectionTimesOut Then
					mexConnectionErr = New Exception("Unable to connect to the server in a reasonable ammount of time.  Please check NORROFEN is running on this server.")
                    mbTimedOut = True
					mbConnectionReturned = True
					RaiseMessage("Timed-out connecting to " & MyBase.Name, gfInterface.egfMessageCodes.Failure)
				End If
                Return mbConnectionReturned
            End If
        End Get
    End Property


    ''' <summary>
    ''' All three must hold. Having a reply with no error is not enough, because meConnectionStatus
    ''' must also still be connected, and a later ServerClosed message or Disconnected event turns
    ''' that off.
    ''' </summary>
    Public ReadOnly Property IsConnectionValid() As Boolean
        Get
            Return (ConnectionReturned AndAlso (mexConnectionErr Is Nothing) AndAlso meConnectionStatus = eConnectionStatus.connected)
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when no failure has been recorded since the last Connect.
    ''' </summary>
    Public ReadOnly Property ConnectionError() As Exception
        Get
            Return mexConnectionErr
        End Get
    End Property

#Region "Connect and Disconnect"
    'Actually communicate with the desired server
    Public Function Connect() As Boolean

        ' Returns True as soon as the background attempt starts. A failure in this synchronous
        ' setup is caught and leaves the function returning False, with the error recorded and the
        ' connection marked as returned. The real result arrives later through ConnectionReturned
        ' and IsConnectionValid.
        Try
            Dim bReturnValue As Boolean
            bReturnValue = False

            ' Clears the previous attempt's result before starting. Otherwise an old error or a
            ' returned flag would make polling finish at once.
            mexConnectionErr = Nothing
			mbConnectionReturned = False
			mdConnectionTimesOut = Now.AddSeconds(20)

            meConnectionStatus = eConnectionStatus.connecting

            ' A new remote proxy is made on every attempt, so events from an earlier proxy no
            ' longer reach this object through WithEvents.
            moRemoteServer = New remoteNORROFENEngine(mbLocalServer, MyBase.Name)

            ' BeginInvoke runs Connect_async on a thread-pool thread. Connect_async_callback runs
            ' on the pool after it returns, including when it caught its own error.
            moDelegate = AddressOf Connect_async
            moAsyncResult = moDelegate.BeginInvoke(AddressOf Connect_async_callback, Nothing)

            Return True

        Catch ex As Exception
            mexConnectionErr = ex
            mbConnectionReturned = True
            RaiseEvent gfMessage("Could not connect to Server " & MyBase.Name & " because of the following error:" & vbNewLine & gfInterface.Utils.FormatError(mexConnectionErr), gfInterface.egfMessageCodes.Err)
        End Try

    End Function

   ''' <summary>
   ''' Runs on a pool thread. Its Boolean result is never read; success or failure is passed on
   ''' through mexConnectionErr and meConnectionStatus.
   ''' </summary>
   Private Function Connect_async() As Boolean
        Try
            Connect_async = False
			Call ui.SetThreadName(MyBase.Name & "Connecting")

            RaiseMessage("Trying to connect to " & Name, gfInterface.egfMessageCodes.Information_Low)
            ' A blocking remote call. Its returned server status is stored so the title bar can
            ' show it later without another round trip.
            meLastKnowServerStatus = moRemoteServer.Connect()
            ' Set before subscribing. If SubscribeForEvents throws, the catch sets
            ' could_not_connect again.
            meConnectionStatus = eConnectionStatus.connected
            RaiseMessage(Name & " responded", gfInterface.egfMessageCodes.Information_Low)

            ' The local host name identifies this client to the server for event callbacks.
            ' Messages then arrive in Handle_gfMessageEvent.
            moEventHandlerClient = New uiRemotingEventHandler(System.Net.Dns.GetHostName())
            RaiseMessage("Subscribing to messages from server " & Name, gfInterface.egfMessageCodes.Information_Low)
            moRemoteServer.SubscribeForEvents(moEventHandlerClient)


            mbConnectionValid = True

            ' Raised directly, so handlers of this event run on the pool thread, unlike the
            ' messages sent through RaiseMessage.
            RaiseEvent gfServerStateChanged(MyBase.Name, server_states.connected)


            Return True
        Catch ex As Exception
            ' The error is stored first so that the callback, which runs next, sees it and skips
            ' loading plug-ins and workload.
            mexConnectionErr = ex
            mbConnectionReturned = True
            meConnectionStatus = eConnectionStatus.could_not_connect
            RaiseMessage("Couldn't connect to " & MyBase.Name & " - " & mexConnectionErr.Message & vbNewLine & gfInterface.Utils.FormatError(mexConnectionErr), gfInterface.egfMessageCodes.Err)
            RaiseStateChanged(Name, server_states.disconnected)
        End Try
    End Function

    ''' <summary>
    ''' Runs after Connect_async on a pool thread. It does the slow loads off the UI thread, and
    ''' only the toolbox update is passed to the form.
    ''' </summary>
    Private Sub Connect_async_callback(ByVal ar As IAsyncResult)

        Try
            ' Nothing is done when the connect failed, because Connect_async has already reported
            ' the failure and set the flags.
            If mexConnectionErr Is Nothing Then
                RaiseMessage("Requesting plugins from " & Name, gfInterface.egfMessageCodes.Information_Low)
                InitialisePlugins()
                RaiseMessage("Requesting workload from " & Name, gfInterface.egfMessageCodes.Information_Low)
                InitialiseUIWorkload()
                ' Set only after both loads succeed. If they take longer than the 20-second
                ' deadline, a poll of ConnectionReturned in that window latches a timeout error
                ' first.
                mbConnectionReturned = True
                ' The toolbox belongs to the UI, so the last step is passed to the form's thread
                ' and waits for it to finish.
                mfrmMainForm.Invoke(New delgtConnectFinish(AddressOf ConnectComplete_async))
            End If
        Catch ex As Exception
            mexConnectionErr = ex
            mbConnectionReturned = True
            meConnectionStatus = eConnectionStatus.could_not_connect
            RaiseMessage("Couldn't connect to " & MyBase.Name & " - " & ex.Message & vbNewLine & gfInterface.Utils.FormatError(ex), gfInterface.egfMessageCodes.Err)
            RaiseStateChanged(Name, server_states.disconnected)
        End Try

    End Sub


    ''' <summary>
    ''' Runs on the form's thread, so events are raised directly here without Invoke.
    ''' </summary>
    Private Sub ConnectComplete_async()
        Try
            RaiseEvent gfMessage("Updating Toolbox", gfInterface.egfMessageCodes.Information_Low)
            ' Rebuilds the toolbox from the plug-in list that InitialisePlugins added for this
            ' server.
            moParentServerManager.PlugInManager.UpdateToolbox()
            RaiseEvent gfMessage("Updating Workload", gfInterface.egfMessageCodes.Information_Low)
            RaiseEvent gfMessage("Connection to " & MyBase.Name & " complete.", gfInterface.egfMessageCodes.Success)

            RaiseEvent gfServerStateChanged(MyBase.Name, server_states.connected)
        Catch ex As Exception
            mexConnectionErr = ex
            mbConnectionReturned = True
            meConnectionStatus = eConnectionStatus.could_not_connect
            RaiseEvent gfMessage("Couldn't finish connection to " & MyBase.Name & " - " & ex.Message & vbNewLine & gfInterface.Utils.FormatError(mexConnectionErr), gfInterface.egfMessageCodes.Err)

            RaiseEvent gfServerStateChanged(MyBase.Name, server_states.disconnected)
        End Try
    End Sub

    ''' <summary>
    ''' When the connection is invalid, the remote call is skipped and the user is told, unless
    ''' bHideError is set. The event client is cleared in both cases.
    ''' </summary>
    Public Function Disconnect(ByVal bHideError As Boolean) As Boolean
        Try
            If IsConnectionValid Then
                ' The event client is passed so the server can drop this subscription. The status
                ' change itself comes later through moRemoteServer_Disconnected.
                moRemoteServer.Disconnect(moEventHandlerClient)
            Else
                If Not bHideError Then
                    RaiseEvent gfMessage("Cannot disconnect " & MyBase.Name & " because it is not connected.", gfInterface.egfMessageCodes.INFORMATION)
                End If
            End If
            moEventHandlerClient = Nothing
        Catch ex As Exception
            ui.PresentError(ex, "Unable to disconnect from " & MyBase.Name, "")
        End Try

    End Function
    ''' <summary>
    ''' WithEvents links MessageReceived to Handle_gfMessageEvent, and the link moves to each new
    ''' client assigned in Connect_async.
    ''' </summary>
    Private WithEvents moEventHandlerClient As uiRemotingEventHandler

    ''' <summary>
    ''' WithEvents links Disconnected to moRemoteServer_Disconnected.
    ''' </summary>
    Private WithEvents moRemoteServer As remoteNORROFENEngine

	''' <summary>
	''' Marks the connection as disconnected, removes this server's plug-ins from the shared
	''' manager, and announces the change so listeners can update the toolbox and title.
	''' </summary>
	Private Sub moRemoteServer_Disconnected() Handles moRemoteServer.Disconnected
		Try


			RaiseEvent gfMessage("Disconnected " & MyBase.Name, gfInterface.egfMessageCodes.Information_Low)
			meConnectionStatus = eConnectionStatus.disconnected
            PlugInManager.RemoveServerPlugIns(MyBase.Name)
            RaiseEvent gfServerStateChanged(MyBase.Name, server_states.disconnected)
        Catch ex As Exception
            ui.PresentError(ex, "Unable to disconnect from " & Name, "")
        End Try
    End Sub


    'Terminate the thread if required
    Public Sub AbortOperation()
        ' Works on the async result of the most recent Connect call.
        moAsyncResult.AsyncWaitHandle.Close()
    End Sub

#End Region
#End Region

#Region "Asynchronous Events from the Server"
    ''' <summary>
    ''' Arrives on a remoting thread. State changes are applied and gfServerStateChanged is raised
    ''' on this thread; only the logged text is marshalled to the form. ServerStopped maps to
    ''' Not_Running, meaning the server is reachable but not running, while ServerClosed maps to Unkown.
    ''' </summary>
    Private Sub Handle_gfMessageEvent(ByVal message As String, ByVal guidID As Guid, ByVal eMessageCode As gfInterface.egfMessageCodes) Handles moEventHandlerClient.MessageReceived
		' Allow this to be executed inside the thread that created the
		' windows UI.
        Dim aobjParams() As Object = {message, guidID, eMessageCode}
        ' The three server lifecycle codes change the cached status before the message text is
        ' logged, so a title repaint caused by the event already shows the new state.
        Try
            If eMessageCode = gfInterface.egfMessageCodes.ServerClosed Then
                meConnectionStatus = eConnectionStatus.disconnected
                meLastKnowServerStatus = gfInterface.eServerStatus.Unkown
                RaiseEvent gfServerStateChanged(MyBase.Name, server_states.disconnected)
            ElseIf eMessageCode = gfInterface.egfMessageCodes.ServerStarted Then
                meLastKnowServerStatus = gfInterface.eServerStatus.Running
                RaiseEvent gfServerStateChanged(MyBase.Name, server_states.started)
            ElseIf eMessageCode = gfInterface.egfMessageCodes.ServerStopped Then
                meLastKnowServerStatus = gfInterface.eServerStatus.Not_Running
                RaiseEvent gfServerStateChanged(MyBase.Name, server_states.stopped)
            End If
            ' The form can be Nothing, as in the test-bed constructor. In that case the state
            ' changes above still apply, but no text is logged.
            If Not Me.mfrmMainForm Is Nothing Then
                Me.mfrmMainForm.Invoke(New delHandle_gfMessageEvent(AddressOf Handle_gfMessageEvent_async), aobjParams)
            End If
        Catch ex As Exception
            Me.RaiseError(ex)
        End Try
    End Sub
	Private Delegate Sub delHandle_gfMessageEvent(ByVal message As String, ByVal guidID As Guid, ByVal eMessageCode As gfInterface.egfMessageCodes)
	''' <summary>
	''' Runs on the form's thread, so it can safely touch the blink list that Blink walks on the
	''' same thread.
	''' </summary>
	Private Sub Handle_gfMessageEvent_async(ByVal message As String, ByVal guidID As Guid, ByVal eMessageCode As gfInterface.egfMessageCodes)

		Try
			Dim sThreadID As String				' Allow trigger to be identified
            Dim oElement As uiElement
            ' An empty Guid means a server-wide message with no source element, so no task number
            ' is added to the text.
            If guidID.Equals(System.Guid.Empty) Then
                sThreadID = ""
            Else
                oElement = Me.FindElementFromId(guidID)
                If Not oElement Is Nothing Then
                    oElement.StartBlink()
                    ' The element stays in malBlinkElements until its own Blink reports that it
                    ' has finished.
                    malBlinkElements.Add(oElement)
                    sThreadID = oElement.ParentTask.TaskId
                Else
                    sThreadID = ""
                End If
            End If
			' The line has the form name, task id, 12-hour time, then text. For example, server
			' "S1", task 3 and message "fired" give "S1 3: 02:15:07 fired". With no element there
			' are two spaces after the name.
			RaiseEvent gfMessage(Name & " " & sThreadID & ": " & Now.ToString("hh:mm:ss") & " " & message, eMessageCode)
		Catch ex As Exception
			Me.RaiseError(ex)
		End Try
	End Sub
#End Region
	Private mbIsDirty As Boolean
	''' <summary>
	''' True after any local task edit until the workload is reloaded from the server.
	''' </summary>
	Public ReadOnly Property IsDirty()
		Get
            Return mbIsDirty
		End Get
	End Property

#Region " Repaint & Errors"
	Public Event gfRepaintElement(ByRef oElement As uiElement)
    Public Sub RepaintElement(ByRef oElement As uiElement)

        RaiseEvent gfRepaintElement(oElement)

    End Sub

#End Region

	''' <summary>
	''' Passes the call straight to the remote server. The ByRef arguments return the server's
	''' messages, buffer and validity flag to the caller.
	''' </summary>
	Public Function GetSettingsGroupHTML(ByVal sToolName As String, ByRef oMessages As gfInterface.gfComInterface.SettingsGroupMessage, ByRef oBuffer As Object(), ByRef bValid As Boolean) As String
        Return moRemoteServer.GetSettingsGroupHTML(sToolName, oMessages, oBuffer, bValid)

	End Function
#Region "Status Messages"
    Private mbLocalServer As Boolean
    Public ReadOnly Property Local() As Boolean
        Get
            Return mbLocalServer
        End Get
    End Property
    Private mfrmMainForm As frmMain

	''' <summary>
	''' The client's view of the link, kept apart from meLastKnowServerStatus, which is the server's
	''' own running state.
	''' </summary>
	Public Enum eConnectionStatus
		initialised		' Haven't done anything as yet
		connecting		' In progress
        connected		' Got an active remote object
		could_not_connect
		disconnected
	End Enum
	Private meConnectionStatus As eConnectionStatus

	Public ReadOnly Property ConnectionStatus() As String
        Get
            ' Gives the enum name, with the full exception text appended after a dash when an
            ' error is recorded, for example "could_not_connect-System.Exception: ...".
            ConnectionStatus = gfInterface.Utils.GetEnumName(meConnectionStatus)
            If Not mexConnectionErr Is Nothing Then
                ConnectionStatus &= "-" & mexConnectionErr.ToString
            End If
        End Get
	End Property
    Private meLastKnowServerStatus As gfInterface.eServerStatus
	Public ReadOnly Property Status() As String
		Get
			' When connected, this makes a remote call on every read and refreshes the cached
			' status. Otherwise it shows the connection state without contacting the server.
			If meConnectionStatus = eConnectionStatus.connected Then
                meLastKnowServerStatus = moRemoteServer.GetStatus()
                Return LastKnowServerStatus
			Else
                Return ConnectionStatus
            End If
        End Get
    End Property

    ''' <summary>
    ''' Both the getter and the setter are remote calls, so they need a live remote server.
    ''' </summary>
    Public Property AutoStart() As Boolean
        Get
            Return moRemoteServer.GetAutoStart()
        End Get
        Set(ByVal value As Boolean)
            moRemoteServer.SetAutoStart(value)
        End Set
    End Property


#End Region
	Public ReadOnly Property LastKnowServerStatus() As String
		Get
			' Underscores become spaces for display. For example, Not_Running is shown as "Not
			' Running".
			Return gfInterface.Utils.GetEnumName(meLastKnowServerStatus).Replace("_", " ")
		End Get
	End Property
#Region "Connect to server, initialise plug-ins and tasks"
    ''' <summary>
    ''' Fetches the plug-in description XML and files it under this server's name in the shared
    ''' manager, which ConnectComplete_async then uses to rebuild the toolbox.
    ''' </summary>
    Private Sub InitialisePlugins()
        RaiseStatusMessage("Loading Plugins from server " & Name)
        Dim sXml As String
        sXml = moRemoteServer.GetPluginsXML()
        moParentServerManager.PlugInManager.AppendPlugIns(Name, sXml)
    End Sub
	Private Overloads Sub InitialiseUIWorkload()

        RaiseStatusMessage("Loading Workload from server " & Name)

        Dim oDoc As System.Xml.XmlDocument
        Dim oBuffer As Object
        oBuffer = moRemoteServer.GetWorkloadXML
        ' An empty reply leaves oDoc as Nothing, which the overload below treats as a workload
        ' with no tasks.
        If Not oBuffer = "" Then
            oDoc = New System.Xml.XmlDocument
            ' With no resolver, LoadXml does not fetch external DTDs or entities named in the
            ' server's XML.
            oDoc.XmlResolver = Nothing
            oDoc.LoadXml(oBuffer)
        End If

        ' Replaces the whole task list, so any local unsaved edits are dropped here.
        InitialiseUIWorkload(oDoc)

        ' Tells listeners to redraw, since the task list and the dirty flag have both changed.
        RaiseEvent gfServerStateChanged(MyBase.Name, server_states.tasks_changed)

	End Sub
	''' <summary>
	''' Tasks are numbered 1, 2, 3 in document order of norrofen/trigger. Clearing the dirty flag is
	''' correct because the list now matches the server.
	''' </summary>
	Private Overloads Sub InitialiseUIWorkload(ByRef oDoc As XmlDocument)

        Dim iTask As Integer = 1
        Dim oTask As uiTask
        Dim oDiv As XmlNode
        Dim oDivs As XmlNodeList

		' Both collections are cleared before rebuilding, so stale elements cannot be found by id.
		' Each new uiTask is expected to register its elements through AddQuickLookupElement.
		malTasks.Clear()
		mhtElementQuickLookup.Clear()
		If Not oDoc Is Nothing Then
			oDivs = oDoc.SelectNodes("norrofen/trigger")
			For Each oDiv In oDivs
				oTask = New uiTask(Me, oDiv, iTask)
				malTasks.Add(oTask)
				iTask += 1
			Next
		End If

		' Not dirty
		mbIsDirty = False
	End Sub

#Region "Managing maintenance of FindElementFromId"
	''' <summary>
	''' Keys are Guid.ToString values, so lookups must use the same string form, as
	''' FindElementFromId does.
	''' </summary>
	Private mhtElementQuickLookup As Hashtable
	''' <summary>
	''' Elements with an empty id are skipped. A duplicate id keeps the first element registered.
	''' The return value is always Nothing.
	''' </summary>
	Public Function AddQuickLookupElement(ByRef oElement As uiElement)
        Dim sKey As String
        If Not oElement.ID.Equals(System.Guid.Empty) Then
            sKey = oElement.ID.ToString
            If Not mhtElementQuickLookup.Contains(sKey) Then
				mhtElementQuickLookup.Add(oElement.ID.ToString, oElement)
			End If
		End If
        Return Nothing
	End Function

#End Region
    ''' <summary>
    ''' The list index used is the new task id, limited to the list length. For example, with tasks
    ''' 1 to 3 the new id is 4 and the index is Min(4, 3) = 3, which appends. bInsert_Before is not
    ''' used.
    ''' </summary>
    Public Function AppendTask(ByVal oFragmentNode As XmlNode, ByVal bInsert_Before As Boolean) As uiTask
        Dim iPosition As Integer = GetNextTaskID()
        Dim oNewTask As New uiTask(Me, oFragmentNode, iPosition)
        malTasks.Insert(Math.Min(iPosition, malTasks.Count), oNewTask)

        MarkAsDirty()
        Return oNewTask

    End Function

	' Extra task
    Public Function InsertTask(ByRef oSelectedTask As uiTask, ByRef oDroppedPlugin As uiPlugInClass, ByVal bInsert_Before As Boolean) As uiTask
		' Create the task and associated trigger, action
		Dim oNewTask As New uiTask(Me, oDroppedPlugin, GetNextTaskID)
		' Places the task next to oSelectedTask using the index rules in GetInsertTaskIndex.
		malTasks.Insert(GetInsertTaskIndex(oSelectedTask, bInsert_Before), oNewTask)

        MarkAsDirty()
        Return oNewTask

	End Function
	''' <summary>
	''' One more than the highest id in the list, so ids stay unique after removals. For example,
	''' ids 1, 4 and 2 give 5, and an empty list gives 1.
	''' </summary>
	Private Function GetNextTaskID()
		' Get the next id
		Dim oTask As uiTask
		Dim iID As Integer = 0
		For Each oTask In malTasks
			If oTask.TaskId > iID Then iID = oTask.TaskId
		Next
		GetNextTaskID = iID + 1

	End Function
	''' <summary>
	''' With no selected task the index is the end of the list. Otherwise it is the selected task's
	''' index, plus one when inserting after it. For example, inserting after the task at index 2
	''' gives index 3.
	''' </summary>
	Private Function GetInsertTaskIndex(ByRef oSelectedTask As uiTask, ByVal bInsert_Before As Boolean) As Integer
		' Determine where to insert into the task list
		Dim iPosition As Integer
		If oSelectedTask Is Nothing Then
			iPosition = malTasks.Count
		Else
			iPosition = malTasks.IndexOf(oSelectedTask)
			If Not bInsert_Before Then ' After
				iPosition += 1
			End If
		End If
		Return iPosition

    End Function

    Public Sub RemoveTask(ByRef oSelectedTask As uiTask)

        ' The task is taken out of the list before being deleted, so painting and hit-testing stop
        ' seeing it at once.
        Me.malTasks.Remove(oSelectedTask)
        oSelectedTask.DeleteElement()
        MarkAsDirty()
    End Sub


    ''' <summary>
    ''' The task replaces its own trigger; the server only records that the list changed.
    ''' </summary>
    Public Sub ReplaceTrigger(ByRef oSelectedTrigger As uiTrigger, ByRef oDroppedPlugin As uiPlugInClass)

        oSelectedTrigger.ParentTask.ReplaceTrigger(oDroppedPlugin)
        MarkAsDirty()
    End Sub
    Public Sub ReplaceTrigger(ByRef oSelectedTrigger As uiTrigger, ByRef oXMLNode As Xml.XmlNode)

        oSelectedTrigger.ParentTask.ReplaceTrigger(oXMLNode)
        MarkAsDirty()
    End Sub


    ''' <summary>
    ''' Returns the parent manager's shared instance, so it fails on a server built without a
    ''' parent.
    ''' </summary>
    Public ReadOnly Property PlugInManager() As uiPlugInManager
        Get
            Return moParentServerManager.PluginManager
        End Get
    End Property

    Public ReadOnly Property TaskCount() As Integer
        Get
            Return malTasks.Count
        End Get
    End Property

#End Region

#Region "Painting the elements"
	''' <summary>
	''' Stacks tasks downward and grows the server box to hold them. For example, with a title bar
	''' height of 20 and an offset of (0,0), the first task starts at y = 30. If its box ends at y =
	''' 80, the next task starts at y = 90.
	''' </summary>
	Public Overrides Function CalculatePositions(ByVal ptOffset As Point) As RectangleF
		' Create an area for the server
		Dim ptEnd As Point
		Dim oTask As uiTask
		Dim rectAllTasks As RectangleF
        ' A minimum 200 by 50 box, so a server with no tasks still has a visible, clickable area.
        mrectServer = New RectangleF(ptOffset.X, ptOffset.Y, 200, 50)
        ' Calculate the end point
		ptOffset.Offset(0, ui.taskTitleBarHeight + 10)
		For Each oTask In malTasks
			rectAllTasks = oTask.CalculatePositions(ptOffset)
			ptEnd = New Point(ptOffset.X, CType(rectAllTasks.Bottom + 10, Int32))
			ptOffset = ptEnd
			mrectServer = RectangleF.Union(rectAllTasks, mrectServer)
		Next
		' Adds a 10-pixel margin on every side. As a result the title rectangle, taken from the
		' inflated top edge, starts 10 pixels above and left of ptOffset.
		mrectServer.Inflate(10, 10)
        ' Find the area for the header
        mrectServerTitle = New RectangleF(mrectServer.X, mrectServer.Y, mrectServer.Width, ui.taskTitleBarHeight)
		' Return the area
		CalculatePositions = mrectServer
	End Function

#End Region

    ''' <summary>
    ''' The root element matches the "norrofen" root that InitialiseUIWorkload reads.
    ''' </summary>
    Public Function getXML() As String

        ' The tasks are written in list order inside one root element, so a reload numbers them 1
        ' to n in the same order.
        Dim oXMLout As XmlTextWriter = gfInterface.Utils.GetInMemoryXMLWriter
        Dim oTask As uiTask
		'Start at the first trigger element
        oXMLout.WriteStartElement("norrofen")
        For Each oTask In malTasks
            oTask.writeXML(oXMLout)
        Next

        oXMLout.WriteEndElement()
        getXML = gfInterface.Utils.ConvertXmlTextWriterToString(oXMLout)
    End Function

    Public Overrides Function IsOver(ByVal ptPosition As PointF, ByRef oDrawOptions As uiDrawOptions) As uiElement
        ' Nice efficient scan of the tasks' rect coords
        Dim oChildElement As uiElement
        ' Outside the server box nothing is returned. Inside it, a hit on a task or its children
        ' wins over the server itself.
        If oDrawOptions.IsPointInside(ptPosition, mrectServer) Then
            ' Something inside the task area
            For Each oTask As uiTask In malTasks
                oChildElement = oTask.IsOver(ptPosition, oDrawOptions)
                If Not oChildElement Is Nothing Then
                    Return oChildElement
                End If
            Next
            Return Me
        End If
    End Function
    Public Function IsOverServer(ByVal ptPosition As PointF, ByRef oDrawOptions As uiDrawOptions) As Boolean
        ' Nice efficient scan of the tasks' rect coords
        Return oDrawOptions.IsPointInside(ptPosition, mrectServer)
    End Function

    ''' <summary>
    ''' Lowers iMinDistance, which the caller sets, when a closer task is found, so calls across
    ''' several servers keep the overall nearest task.
    ''' </summary>
    Public Sub FindNearestTask(ByVal ptPosition As PointF, ByRef oDrawOptions As uiDrawOptions, ByRef iMinDistance As Integer, ByRef oNearestTask As uiTask)
        ' Find nearest task
        ' Nothing so look for the nearest
        Dim iNewDistance As Integer
        Dim oTask As uiTask
        For Each oTask In malTasks
            iNewDistance = oTask.DistanceToMe(ptPosition, oDrawOptions)
            If iNewDistance < iMinDistance Then
                iMinDistance = iNewDistance
                oNearestTask = oTask
            End If
        Next
		' After the loop oTask is the last task. A pointer below it clears the result, so AddTask
		' appends to the end instead of inserting before a task.
		If Not oTask Is Nothing Then
			If oTask.IsPointerAfter(ptPosition, oDrawOptions) Then
				oNearestTask = Nothing
			End If
		End If

	End Sub

	''' <summary>
	''' An O(1) lookup in the table that AddQuickLookupElement fills while the workload is built. It
	''' returns Nothing for ids not registered since the last reload.
	''' </summary>
	Private Function FindElementFromId(ByRef guidID As Guid) As uiElement
		' The new quicker way
		Dim sID As String = guidID.ToString
		If mhtElementQuickLookup.Contains(sID) Then
			Return mhtElementQuickLookup(sID)
		Else
			Return Nothing
		End If
	End Function

#Region "Blinking Elements"
    ''' <summary>
    ''' Errors are reported as messages and not rethrown, so a failure in a UI callback does not
    ''' escape to the remoting or paint caller.
    ''' </summary>
    Private Sub RaiseError(ByVal ex As Exception)

        RaiseEvent gfMessage(gfInterface.Utils.FormatError(ex), gfInterface.egfMessageCodes.Err)
    End Sub
    Private malBlinkElements As ArrayList
    Public Overrides Function Blink(ByVal panFlowchart As Panel) As Boolean

        Dim iCtr As Integer
        Dim oElement As uiElement
        Dim bBlinking As Boolean
        Try
            ' Walks backwards so that removing a finished element does not shift the indices still
            ' to be visited.
            For iCtr = Me.malBlinkElements.Count - 1 To 0 Step -1
                oElement = CType(Me.malBlinkElements(iCtr), uiElement)
                bBlinking = oElement.Blink(panFlowchart)
                If Not bBlinking Then
                    Me.malBlinkElements.Remove(oElement)
                End If
            Next

        Catch ex As Exception

            Me.RaiseError(ex)

        End Try
    End Function
#End Region

#Region "Handling events from the drawing"
    Public Sub UpdateServer()
        Dim bOK As Boolean
        Dim sWorkloadXml As String
        sWorkloadXml = getXML()
        ' Sends the full task list as XML. If the server rejects it, the local edits and the dirty
        ' flag are kept.
        bOK = moRemoteServer.UpdateWorkloadXML(sWorkloadXml)
        ' Reloading from the server after success makes the display match what the server stored
        ' and clears the dirty flag.
        If bOK Then
            ' It was OK so revert to Server Definition
            RevertToServerWorkload()
        End If


    End Sub

    Public Sub RevertToServerWorkload()
        InitialiseUIWorkload()

    End Sub

    ''' <summary>
    ''' Any failure is reported through RaiseMessage, which blocks until the form's thread handles
    ''' it.
    ''' </summary>
    Public Sub StopServer()
        If Not moRemoteServer.StopServer() Then
            RaiseMessage("Could not stop server " & MyBase.Name, gfInterface.egfMessageCodes.Err)
        End If
    End Sub

    ''' <summary>
    ''' Returns False only when the user cancels. Yes saves first. No continues, and in StartServer
    ''' the reload that follows then drops the unsaved edits.
    ''' </summary>
    Private Function IfDirtyPromptForSave(ByVal sOperation As String) As Boolean
        Dim vChoice As MsgBoxResult
        IfDirtyPromptForSave = True
        If IsDirty Then
            vChoice = MsgBox("Some tasks have changed.  Do you want to update the server before continuing?  (Otherwise your changes will be lost.)", vbYesNoCancel Or vbQuestion, sOperation)
            If vChoice = vbYes Then
                UpdateServer()
            ElseIf vChoice = vbNo Then
                ' Do nothing
            Else
                ' Stop
                Return False
            End If
        End If

    End Function

    Public Sub StartServer()

        ' Stops before any remote call when the user cancels the save prompt.
        If Not IfDirtyPromptForSave("Start Server") Then Exit Sub
        ' After a successful start the workload is reloaded, so the display shows what the server
        ' is running.
        If moRemoteServer.StartServer() Then
            ' Revert to server definition
            RevertToServerWorkload()
        Else
            RaiseMessage("Could not start server " & MyBase.Name, gfInterface.egfMessageCodes.Err)
        End If

    End Sub
    Public Sub RestartServer()
        If Not IfDirtyPromptForSave("Restart Server") Then Exit Sub
        ' Unlike StartServer, no reload follows, so local tasks and the dirty flag stay as they
        ' were.
        If moRemoteServer.RestartServer() Then
            RaiseEvent gfServerStateChanged(MyBase.Name, server_states.started)
        Else
            RaiseMessage("Could not restart server " & MyBase.Name, gfInterface.egfMessageCodes.Err)
        End If

    End Sub

    ''' <summary>
    ''' The parent manager owns the list of servers and does the removal.
    ''' </summary>
    Public Sub ExcludeServer()
        ' Kill this server from memory and disk
        moParentServerManager.RemoveServer(Me)
    End Sub
#End Region

#Region "Change Elements"
    ''' <summary>
    ''' Carries server_states such as connected, disconnected, started, stopped and tasks_changed.
    ''' Handlers may run on either the form thread or a worker thread, depending on where the event
    ''' is raised.
    ''' </summary>
    Public Event gfServerStateChanged(ByVal sServer As String, ByVal eNewState As server_states)
    ''' <summary>
    ''' Raising tasks_changed lets listeners redraw the title, which adds " *" when IsDirty is set.
    ''' </summary>
    Public Sub SetDirty()
        mbIsDirty = True
        RaiseEvent gfServerStateChanged(MyBase.Name, server_states.tasks_changed)
    End Sub

#End Region


    ''' <summary>
    ''' Returns True only for a dragged item whose bAction is False.
    ''' </summary>
    Public Overrides Function CanDrop(ByVal bAction As Boolean) As Boolean
        ' Target should have bAction true
        Return Not bAction
    End Function

    Public Overrides Function CheckForChildren() As Boolean
        ' Server Can Drop tasks directly at the top
        Return False
    End Function

    ''' <summary>
    ''' During a drag-drop only New_Task is added and a trigger is added right away, and False is
    ''' returned. Otherwise the full server menu is built and True is returned.
    ''' </summary>
    Public Overrides Function CreateContextMenu(ByRef oMenu As uiContextMenu) As Boolean
        Dim oItem As uiMenuItem
        If oMenu.IsBeingDropped Then
            oItem = oMenu.AddMenuItem(eUiMenuCommand.New_Task, True)
            DoAddTrigger(oItem)
            Return False
        Else
            oMenu.AddMenuItem(eUiMenuCommand.Stop_, True)
            oMenu.AddMenuItem(eUiMenuCommand.Start_, True)
            oMenu.AddMenuItem(eUiMenuCommand.Restart_, True)
            oMenu.AddMenuItem("-", True)
            ' Connect is enabled in every state except connected, so a failed or dropped link can
            ' be retried. Disconnect is the reverse.
            oMenu.AddMenuItem(eUiMenuCommand.Connect, (meConnectionStatus <> eConnectionStatus.connected))
            oMenu.AddMenuItem(eUiMenuCommand.Disconnect, (meConnectionStatus = eConnectionStatus.connected))
            oMenu.AddMenuItem(eUiMenuCommand.Exclude, True)
            oMenu.AddMenuItem("-", True)
            ' Update and Revert are enabled only when there are unsaved local edits.
            oMenu.AddMenuItem(eUiMenuCommand.Update_Server, IsDirty)
            oMenu.AddMenuItem(eUiMenuCommand.Revert_To_Server, IsDirty)
            oMenu.AddMenuItem("-", True)
            oMenu.AddMenuItem(eUiMenuCommand.New_Task, True)
            oMenu.AddMenuItem("-", True)
            oMenu.AddMenuItem(eUiMenuCommand.Properties, True)
            Return True
        End If

    End Function

    ''' <summary>
    ''' Each menu choice maps to one public method here. Exclude and Properties go through the
    ''' parent objects.
    ''' </summary>
    Public Overrides Sub DoCommand(ByRef oMenuItem As uiMenuItem)
        Select Case oMenuItem.Mode
            Case eUiMenuCommand.Stop_ : StopServer()
            Case eUiMenuCommand.Start_ : StartServer()
            Case eUiMenuCommand.Restart_ : RestartServer()
            Case eUiMenuCommand.Connect : Connect()
            Case eUiMenuCommand.Disconnect : Disconnect(False)
            Case eUiMenuCommand.Exclude : moParentServerManager.RemoveServer(Me)
            Case eUiMenuCommand.Update_Server : UpdateServer()
            Case eUiMenuCommand.Revert_To_Server : RevertToServerWorkload()
            Case eUiMenuCommand.New_Task : DoAddTrigger(oMenuItem)
            Case eUiMenuCommand.Properties : Me.ParentServer.ShowProperties(Me)


        End Select
    End Sub
    Public Sub DoAddTrigger(ByRef oMenuItem As uiMenuItem)
        Dim oDoc As Xml.XmlDocument
        ' DoReplace decides whether to go on and fills oDoc when the new trigger comes from XML
        ' and not from a plug-in.
        If MyBase.DoReplace(oMenuItem, oDoc, "Trigger", True) Then
            If oMenuItem.FromPlugin Then
                AddTask(oMenuItem.PlugIn, oMenuItem.NearestTask)
            Else
                ' The task fragment is the first child of the returned document's root element.
                AddTask(oDoc.DocumentElement.FirstChild, oMenuItem.NearestTask)
            End If
        End If

    End Sub
    ''' <summary>
    ''' Builds a task from an XML fragment with the next free id, then places it using the shared
    ''' overload below.
    ''' </summary>
    Public Sub AddTask(ByRef oFragmentNode As XmlNode, ByVal oNearestTask As uiTask)
        AddTask(New uiTask(Me, oFragmentNode, GetNextTaskID), oNearestTask)
    End Sub
    Public Sub AddTask(ByRef oPlugin As uiPlugInClass, ByVal oNearestTask As uiTask)
        ' Non-trigger plug-ins are ignored, since every task has to start from a trigger.
        If oPlugin.IsTrigger Then
            AddTask(New uiTask(Me, oPlugin, GetNextTaskID), oNearestTask)
        End If
    End Sub
    Public Sub AddTask(ByRef oTask As uiTask, ByVal oNearestTask As uiTask)
        ' Edits are ignored while the connection is invalid, so local changes are only made to a
        ' workload that was loaded from a live server.
        If Me.IsConnectionValid Then
            If Not oNearestTask Is Nothing AndAlso oNearestTask.ParentServer Is oTask.ParentServer Then
                ' The new task goes before oNearestTask, and only when that task belongs to this
                ' same server. Otherwise it is appended.
                malTasks.Insert(malTasks.LastIndexOf(oNearestTask), oTask)
            Else
                malTasks.Add(oTask)
            End If
            MarkAsDirty()
        End If

    End Sub

    ''' <summary>
    ''' Passes the request to the main form, which owns the properties display.
    ''' </summary>
    Public Sub ShowProperties(ByRef oElement As uiElement)

        mfrmMainForm.ShowProperties(oElement)

    End Sub

    Private mrectServer, mrectServerTitle As RectangleF

#Region "Drawing the background elements"
    ''' <summary>
    ''' Each paint method skips deleted servers and servers whose box was never set by
    ''' CalculatePositions.
    ''' </summary>
    Public Overrides Sub PaintElementContainer(ByRef oCanvas As System.Drawing.Graphics, ByRef oSelected As uiElement, ByRef oHovered As uiElement)
        If Not IsDeleted() AndAlso Not mrectServer.Equals(RectangleF.Empty) Then
            oCanvas.FillRectangle(ui.server_box_brush, mrectServer)
            ' White lines on the left and top and dark grey lines on the bottom and right give the
            ' box a raised edge.
            Dim rectServerRect As Point() = New Point() {New Point(Me.mrectServer.Left, Me.mrectServer.Bottom), New Point(Me.mrectServer.Left, Me.mrectServer.Top), New Point(Me.mrectServer.Right, Me.mrectServer.Top)}
            oCanvas.DrawLines(System.Drawing.Pens.White, rectServerRect)
            Dim rectServerShadow As Point() = New Point() {New Point(Me.mrectServer.Left, Me.mrectServer.Bottom), New Point(Me.mrectServer.Right, Me.mrectServer.Bottom), New Point(Me.mrectServer.Right, Me.mrectServer.Top)}
            oCanvas.DrawLines(System.Drawing.Pens.DarkGray, rectServerShadow)
        End If

    End Sub

    ''' <summary>
    ''' Passes the background layer to each task in list order.
    ''' </summary>
    Public Overrides Sub PaintChildBackground(ByRef oCanvas As Graphics, ByRef oSelected As uiElement, ByRef oHovered As uiElement)
        If Not IsDeleted() AndAlso Not mrectServer.Equals(RectangleF.Empty) Then
            For Each oChild As uiTask In malTasks
                oChild.PaintBackground(oCanvas, oSelected, oHovered)
            Next
        End If

    End Sub

	''' <summary>
	''' Passes the container layer to each task in list order.
	''' </summary>
	Public Overrides Sub PaintChildContainer(ByRef oCanvas As Graphics, ByRef oSelected As uiElement, ByRef oHovered As uiElement)
        If Not IsDeleted() AndAlso Not mrectServer.Equals(RectangleF.Empty) Then
            ' Now the background with gradient
            For Each oChild As uiTask In malTasks
                oChild.PaintElementContainer(oCanvas, oSelected, oHovered)
            Next
        End If
	End Sub

    Public Overrides Sub PaintChildForeground(ByRef oCanvas As Graphics, ByRef oSelected As uiElement, ByRef oHovered As uiElement)
        If Not IsDeleted() AndAlso Not mrectServer.Equals(RectangleF.Empty) Then
            ' Line over the top with selection lines
            For Each oChild As uiTask In malTasks
                oChild.PaintForeground(oCanvas, oSelected, oHovered)
            Next
        End If

    End Sub
    ''' <summary>
    ''' The outline style follows the selection state: inactive border colour when idle, selected
    ''' colour when selected, and a dashed hover colour when hovered.
    ''' </summary>
    Public Overrides Sub PaintElementForeground(ByRef oCanvas As Graphics, ByRef oSelected As uiElement, ByRef oHovered As uiElement)
		If Not IsDeleted() AndAlso Not mrectServer.Equals(RectangleF.Empty) Then
			' Line over the top with selection lines
            Dim oPen As System.Drawing.Pen
            Select Case ui.GetSelectedMode(Me, oSelected, oHovered)
                Case ui.uiSelectionMode.none : oPen = New Pen(Color.FromKnownColor(KnownColor.InactiveBorder))
                Case ui.uiSelectionMode.selected : oPen = New Pen(ui.selected_text_color)
                Case ui.uiSelectionMode.hovering : oPen = New Pen(ui.hovered_text_color) : oPen.DashStyle = Drawing2D.DashStyle.Dash
            End Select
            oCanvas.DrawRectangle(oPen, gfInterface.Utils.convertRectangeFtoRectange(mrectServer))
        End If

    End Sub
    ''' <summary>
    ''' Draws a gradient bar across the title rectangle, then the server's title text over it.
    ''' </summary>
    Public Overrides Sub PaintElementBackground(ByRef oCanvas As Graphics, ByRef oSelected As uiElement, ByRef oHovered As uiElement)
        If Not IsDeleted() AndAlso Not mrectServerTitle.Equals(RectangleF.Empty) Then
            oCanvas.FillRectangle(New Drawing2D.LinearGradientBrush(mrectServerTitle, ui.server_bar_color, ui.server_bar_color_end, Drawing2D.LinearGradientMode.Horizontal), Me.mrectServerTitle)
            Dim sTitle As String
            ' sTitle starts as Nothing, which VB string concatenation treats as empty. For
            ' example, a local server "A" that is connected, running and dirty shows " VIRTUAL
            ' Server: A [Connected - Running] *".
            If Me.mbLocalServer Then sTitle &= " VIRTUAL"
            sTitle &= " Server: " & Name
            ' The initialised state adds no suffix.
            Select Case Me.meConnectionStatus
                Case eConnectionStatus.connecting : sTitle &= " [Connecting]"
                Case eConnectionStatus.could_not_connect : sTitle &= " [Not Available]"
                Case eConnectionStatus.disconnected : sTitle &= " [Disconnected]"
                Case eConnectionStatus.connected : sTitle &= " [Connected - " & Me.LastKnowServerStatus & "]"
            End Select
            If IsDirty Then
                sTitle &= " *"
            End If
            oCanvas.DrawString(sTitle, ui.drawFontBold, Brushes.White, Me.mrectServerTitle)
        End If


    End Sub
#End Region
    ''' <summary>
    ''' Deletes each task. The list itself is left as is, but the paint methods stop drawing once
    ''' the server is deleted.
    ''' </summary>
    Public Overrides Sub DeleteChildren()
        Try
            For Each oChild As uiTask In malTasks
                oChild.DeleteElement()
            Next

        Catch ex As Exception

            Me.RaiseError(ex)

        End Try


    End Sub
End Class
