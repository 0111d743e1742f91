Imports System.Security.Permissions
Imports System.Xml
Imports gfInterface
Imports gfInterface.gfComInterface
Imports gfInterface.Utils

''' <summary>
''' Fields shared by every remoting call: the subscribed clients, the running triggers, and the
''' workload document with the status that the start and stop methods move between Not_Running,
''' Starting, Running and Stopping.
''' </summary>
Public Class gfTaskManager
    Inherits MarshalByRefObject
    Implements gfInterface.gfComInterface.igfServerInterface

    ''' <summary>
    ''' Clients added by SubscribeForEvents, each told every message by FireEvent. Add does not
    ''' check for duplicates, so a client that subscribes twice gets each message twice until
    ''' Disconnect removes both copies.
    ''' </summary>
    Private m_Clients As New ArrayList
    ''' <summary>
    ''' Triggers built by CreateTaskList in workload order; DisposeTaskList empties the list as each
    ''' task is released.
    ''' </summary>
    Private moTaskList As New ArrayList
    Private moWorkloadXML As XmlDocument
    ''' <summary>
    ''' Write time of the workload file when it is loaded, or Now after a new or updated workload;
    ''' each trigger receives it when initialised.
    ''' </summary>
    Private mdWorkloadLastModified As DateTime
    Private msServerName As String
    Private muStatus As gfInterface.eServerStatus = gfInterface.eServerStatus.Not_Running

    Private moPluginManager As gfPluginManager
    ''' <summary>
    ''' When True, workload changes are kept in memory and never written to disk.
    ''' </summary>
    Private mbTestBed As Boolean
    Private mbAutoStart As Boolean

    Public Sub New()
        ' Raises the priority of the thread that constructs the object, not of any thread created
        ' later.
        System.Threading.Thread.CurrentThread().Priority = System.Threading.ThreadPriority.Highest
    End Sub
    ''' <summary>
    ''' msServerName is set first because WorkloadFilename builds the file path from it.
    ''' LoadWorkload also reads auto_start, which decides whether the tasks start now.
    ''' </summary>
    Public Sub Start(Optional ByVal sServer As String = Nothing) Implements igfServerInterface.Start
        If sServer Is Nothing Then
            msServerName = System.Net.Dns.GetHostName
        Else
            msServerName = sServer
        End If

        moPluginManager = New gfPluginManager
        LoadWorkload()
        If mbAutoStart Then
            StartServer()
        End If
    End Sub

    Public Sub Raise_Message(ByVal message As String, ByVal guidID As Guid, Optional ByVal eSeverity As gfInterface.egfMessageCodes = gfInterface.egfMessageCodes.Information)
        FireEvent(message, guidID, eSeverity)
    End Sub
    Public Sub Raise_Message(ByVal message As String, ByVal eSeverity As gfInterface.egfMessageCodes)
        ' Passing Nothing for the Guid gives Guid.Empty, since Nothing for a value type is its
        ' default.
        Raise_Message(message, Nothing, eSeverity)
    End Sub
    ''' <summary>
    ''' Built on first use so that methods called before Start still have a plugin manager.
    ''' </summary>
    Private ReadOnly Property PlugInManager() As gfPluginManager
        Get
            If moPluginManager Is Nothing Then
                moPluginManager = New gfPluginManager
            End If
            PlugInManager = moPluginManager
        End Get
    End Property
    ''' <summary>
    ''' Loaded on demand. If this runs before Start, msServerName is Nothing and the file looked for
    ''' is "-workload.xml" in the application folder.
    ''' </summary>
    Private ReadOnly Property Workload() As XmlDocument
        Get
            If moWorkloadXML Is Nothing Then
                LoadWorkload()
            End If
            Workload = moWorkloadXML
        End Get
    End Property
    ''' <summary>
    ''' The status is set to Stopping before disposal so that disposeTaskThread releases every task
    ''' on the first pass, without waiting for IsStopped.
    ''' </summary>
    Private Sub RequestStop()
        muStatus = eServerStatus.Stopping
        DisposeTaskList(30)
        muStatus = eServerStatus.Not_Running
    End Sub
    Public Function GetWorkloadXML() As String
        Return Workload.OuterXml
    End Function
    Public Function GetPluginsXML() As String
        Return PlugInManager.GetXML()

    End Function

    ''' <summary>
    ''' Returns True only if every task was released within lTimeOutSec seconds. It also returns
    ''' False if an exception occurred, because the result is set to False first.
    ''' </summary>
    Public Function DisposeTaskList(Optional ByVal lTimeOutSec As Long = 30) As Boolean
        Dim i As Integer
        Dim dTimeout As Date
        Dim objTask As gfTrigger

        Try
            DisposeTaskList = False
            ' Every task is asked to stop before any is waited for, so the tasks wind down in
            ' parallel.
            For Each objTask In moTaskList
                objTask.RequestStop()
                System.Windows.Forms.Application.DoEvents()
            Next objTask
            dTimeout = Now.AddSeconds(lTimeOutSec)

            Do
                ' The list is walked backwards so that removing index i does not shift the tasks
                ' still to be checked.
                For i = moTaskList.Count - 1 To 0 Step -1
                    objTask = moTaskList(i)
                    System.Windows.Forms.Application.DoEvents()
                    ' While the server is Running, a task is released only once it reports
                    ' IsStopped.
                    If disposeTaskThread(objTask) Then
                        moTaskList.Remove(objTask)
                        objTask = Nothing
                    End If
                    System.Windows.Forms.Application.DoEvents()
                Next i
            Loop Until moTaskList.Count = 0 Or Now > dTimeout

            DisposeTaskList = (moTaskList.Count = 0)
        Catch ex As Exception
            Raise_Message(FormatError(ex), egfMessageCodes.Err)
        End Try
    End Function
    Public Function GetStatus() As gfInterface.eServerStatus
        GetStatus = muStatus
    End Function
    ''' <summary>
    ''' Returns False, and leaves the running tasks untouched, if the server could not be stopped.
    ''' Returns True once the new workload is in place.
    ''' </summary>
    Public Function UpdateWorkloadXML(ByVal sXML As String) As Boolean
        Dim uPrevStatus As gfInterface.eServerStatus
        Dim oWorkloadXML As New XmlDocument
        UpdateWorkloadXML = False
        uPrevStatus = muStatus

        ' A document that does not parse throws here, before the server is stopped or its workload replaced.
        oWorkloadXML.LoadXml(sXML)
        ' A running server is stopped first so that its triggers are not left working from the old
        ' document.
        If muStatus = gfInterface.eServerStatus.Running Then
            If Not StopServer() Then Exit Function
        End If

        moWorkloadXML = oWorkloadXML
        ' The auto_start attribute always takes the current flag, overwriting whatever the
        ' incoming XML carried.
        addAttribute(moWorkloadXML.SelectSingleNode("/norrofen"), "auto_start", mbAutoStart)

        If Not mbTestBed Then
            If IO.File.Exists(WorkloadFilename) Then
                ' The previous file is renamed with a timestamp suffix down to fractions of a
                ' second, so each update keeps its predecessor under a distinct name.
                IO.File.Move(WorkloadFilename, WorkloadFilename & ".backup" & Now.ToString("dd-MMM-yyyy_HH-mm-ss-fffffff"))
            End If
            moWorkloadXML.Save(WorkloadFilename)
        End If
        mdWorkloadLastModified = Now
        ' The server is restarted unless it was Not_Running beforehand. For example, a stopped
        ' server gets the new workload saved but not started.
        If Not uPrevStatus = gfInterface.eServerStatus.Not_Running Then
            StartServer()
        End If
        UpdateWorkloadXML = True
    End Function
    ''' <summary>
    ''' Not being Running counts as success, so UpdateWorkloadXML and RestartServer go on. If the
    ''' tasks do not finish within 30 seconds, the status stays Running and the result is False.
    ''' </summary>
    Public Function StopServer() As Boolean
        StopServer = False
        If muStatus = gfInterface.eServerStatus.Running Then

            If DisposeTaskList(30) Then
                muStatus = gfInterface.eServerStatus.Not_Running
                StopServer = True
                Raise_Message("Server " & msServerName & " stopped.", gfInterface.egfMessageCodes.ServerStopped)
            End If

        Else
            Raise_Message("StopServer: Server is not running", gfInterface.egfMessageCodes.Warning)
            StopServer = True
        End If
    End Function
    ''' <summary>
    ''' The status moves to Running only through StartTaskList, after every trigger thread has
    ''' started.
    ''' </summary>
    Public Function StartServer() As Boolean
        StartServer = False

        If muStatus = gfInterface.eServerStatus.Running Then
            Raise_Message("StartServer: Server is already running", gfInterface.egfMessageCodes.Warning)
        Else
            muStatus = gfInterface.eServerStatus.Starting
            If CreateTaskList() Then
                StartServer = StartTaskList()
                Raise_Message("Server " & msServerName & " started.", gfInterface.egfMessageCodes.ServerStarted)
            Else
                ' Nothing was started: drop the tasks built so far, so the next start does not double them.
                moTaskList.Clear()
                muStatus = gfInterface.eServerStatus.Not_Running
            End If
        End If
    End Function
    Public Function RestartServer() As Boolean
        ' AndAlso skips the start when the stop fails, so a half-stopped task list is never
        ' doubled.
        Return StopServer() AndAlso StartServer()
    End Function
    ''' <summary>
    ''' The by-reference arguments go straight to the tool. An unknown tool name returns a plain
    ''' message in place of the settings markup.
    ''' </summary>
    Public Function GetSettingsGroupHTML(ByVal sToolName As String, ByRef oMessages As SettingsGroupMessage, ByRef oBuffer() As Object, ByRef bValid As Boolean) As String
        Dim oTool As gfTool
        oTool = PlugInManager.CreateTool(sToolName)
        If oTool IsNot Nothing Then
            Return oTool.HandleSettingsGroup(oMessages, oBuffer, bValid)
        Else
            Return "Could not find tool " & sToolName
        End If
    End Function
    Public Function UpdateToolbox() As Boolean

    End Function
    Private Sub LoadWorkload()
        Dim sFilename As String

        sFilename = WorkloadFilename
        'If a workload file exists load it otherwise create an empty workload
        moWorkloadXML = New XmlDocument
        ' With no file, the empty <norrofen/> root stands in and mbAutoStart keeps its current
        ' value.
        If IO.File.Exists(sFilename) Then
            moWorkloadXML.Load(sFilename)
            mdWorkloadLastModified = IO.File.GetLastWriteTime(sFilename)
            ' A missing auto_start attribute reads as False.
            mbAutoStart = safeGetBoolAttribute(moWorkloadXML.SelectSingleNode("/norrofen"), "auto_start", False)
        Else
            moWorkloadXML.LoadXml("<norrofen/>")
            mdWorkloadLastModified = Now
        End If

    End Sub
    Private ReadOnly Property WorkloadFilename() As String
        Get
            ' One file per server name in the application's base folder, e.g. server "alpha" uses
            ' alpha-workload.xml.
            Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, msServerName & "-workload.xml")
        End Get
    End Property

    Private Function CreateTaskList() As Boolean
        Dim oWorkload As XmlDocument
        Dim oTriggerNode As XmlNode
        Dim oTriggerList As XmlNodeList
        Dim objTask As gfTrigger
        Dim i As Integer
        Dim oPlugInManager As gfPluginManager
        oWorkload = Workload
        oPlugInManager = PlugInManager
        Try
            CreateTaskList = True

            ' Each trigger element directly under the root becomes one task.
            oTriggerList = oWorkload.SelectNodes("/norrofen/trigger")
            i = 1
            For Each oTriggerNode In oTriggerList
                ' Disabled triggers take no number. For example, with statuses "", "disabled" and
                ' "" the two enabled triggers get i = 1 and 2.
                If safeGetStrAttribute(oTriggerNode, "status", "") <> "disabled" Then
                    objTask = CreateTask(i, oTriggerNode, mdWorkloadLastModified, oPlugInManager)
                    If objTask IsNot Nothing Then
                        moTaskList.Insert(i - 1, objTask)
                    Else
                        ' A trigger that could not be built marks the whole list as failed, and
                        ' StartServer then clears it, but the loop still tries the remaining
                        ' triggers.
                        CreateTaskList = False
                    End If
                    i = i + 1
                End If
            Next oTriggerNode

        Catch ex As Exception
            Raise_Message(FormatError(ex), gfInterface.egfMessageCodes.Err)
            CreateTaskList = False
        End Try
    End Function

    ''' <summary>
    ''' The trigger type comes from the node's name attribute. The trigger is initialised with its
    ''' node, the workload time, the plugin manager and this server. Any exception is reported and
    ''' the function returns Nothing.
    ''' </summary>
    Private Function CreateTask(ByVal TaskId As Integer, ByRef oTask As XmlNode, ByVal dWorkloadLastModified As Date, ByRef oPlugInManager As gfPluginManager) As gfTrigger
        Dim oTrigger As gfTrigger
        Try
            oTrigger = oPlugInManager.CreateTrigger(safeGetStrAttribute(oTask, "name", ""))
            oTrigger.Initialise(oTask, dWorkloadLastModified, oPlugInManager, Me)
            CreateTask = oTrigger
        Catch ex As Exception
            Raise_Message(FormatError(ex), gfInterface.egfMessageCodes.Err)
        End Try
    End Function

    Private Function StartTaskList() As Boolean
        Dim objTask As gfTrigger
        Try
            StartTaskList = False

            ' If a thread fails to start, the exception skips the status change, and threads
            ' already started keep running.
            For Each objTask In moTaskList
                objTask.StartThread()
            Next objTask

            muStatus = gfInterface.eServerStatus.Running
            StartTaskList = True

        Catch ex As Exception
            Raise_Message(FormatError(ex), gfInterface.egfMessageCodes.Err)
        End Try
    End Function
    ''' <summary>
    ''' True means the task may be dropped from the list: either the server is no longer Running, or
    ''' the task reports that it has stopped.
    ''' </summary>
    Private Function disposeTaskThread(ByVal oTaskThread As gfTrigger) As Boolean

        Try

            disposeTaskThread = False

            If muStatus = gfInterface.eServerStatus.Running AndAlso oTaskThread.IsStopped = False Then

            Else
                disposeTaskThread = True
            End If

        Catch ex As Exception
            Raise_Message(FormatError(ex), gfInterface.egfMessageCodes.Err)
        End Try

    End Function
    ''' <summary>
    ''' The remoting interface members below only forward to the public methods above.
    ''' </summary>
    Public Function rem_StopServer() As Boolean Implements igfServerInterface.StopServer
        rem_StopServer = StopServer()
    End Function
    Public Function rem_StartServer() As Boolean Implements igfServerInterface.StartServer
        rem_StartServer = StartServer()
    End Function
    Public Function rem_RestartServer() As Boolean Implements igfServerInterface.RestartServer
        rem_RestartServer = RestartServer()
    End Function
    Public Function rem_GetStatus() As gfInterface.eServerStatus Implements igfServerInterface.GetStatus
        rem_GetStatus = GetStatus()
    End Function
    Public Function GetConfig() As String Implements igfServerInterface.GetConfig

    End Function
    Public Sub ClientDisconnecting() Implements igfServerInterface.ClientDisconnecting

    End Sub
    Public Function rem_GetPluginsXML() As String Implements igfServerInterface.GetPluginsXML
        Try
            rem_GetPluginsXML = GetPluginsXML()
        Catch ex As Exception
            Throw ex
        End Try

    End Function
    Private Function igfServerInterface_GetSettingsGroupHTML(ByVal sToolName As String, ByRef oMessages As SettingsGroupMessage, ByRef oBuffer() As Object, ByRef bValid As Boolean) As String Implements igfServerInterface.GetSettingsGroupHTML
        igfServerInterface_GetSettingsGroupHTML = GetSettingsGroupHTML(sToolName, oMessages, oBuffer, bValid)
    End Function

    Public Function rem_GetWorkloadXML() As String Implements igfServerInterface.GetWorkloadXML
        Return GetWorkloadXML()
    End Function
    Public Function rem_UpdateWorkloadXML(ByVal sXML As String) As Boolean Implements igfServerInterface.UpdateWorkloadXML
        Return UpdateWorkloadXML(sXML)
    End Function
    ''' <summary>
    ''' The base lease is passed through EndlessLease, and its result becomes this remoted object's
    ''' lifetime lease.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        Dim lease As System.Runtime.Remoting.Lifetime.ILease = CType(MyBase.InitializeLifetimeService(), System.Runtime.Remoting.Lifetime.ILease)
        Return EndlessLease(lease)
    End Function

#Region "COM INTERFACE"
    ''' <summary>
    ''' Reports the status only; clients are registered by SubscribeForEvents.
    ''' </summary>
    Public Function Connect() As gfInterface.eServerStatus Implements igfServerInterface.Connect
        Try
            Connect = muStatus
        Catch ex As Exception
            System.Diagnostics.EventLog.WriteEntry("Remote Server", ex.Message)
        End Try
    End Function
    Public Function Disconnect(ByVal client As gfInterface.gfComInterface.IClient) As Boolean Implements igfServerInterface.Disconnect
        ' Found by reference: ArrayList.Remove calls Equals on each remote client, which sends that
        ' client an ObjRef its events channel does not deserialize.
        For i As Integer = m_Clients.Count - 1 To 0 Step -1
            If m_Clients(i) Is client Then m_Clients.RemoveAt(i)
        Next
        ' The farewell is sent straight to the departing client, so it arrives even though that
        ' client is no longer in m_Clients.
        FireEventClient(client, "Engine Watcher removed.", Nothing, gfInterface.egfMessageCodes.Information)
        Return True
    End Function
    ''' <summary>
    ''' The message is echoed to the console and then sent to each subscribed client in turn. A
    ''' failure while dispatching to one client is logged and the loop continues with the next.
    ''' </summary>
    Public Sub FireEvent(ByVal message As String, ByVal guidID As System.Guid, ByVal eMessageCode As gfInterface.egfMessageCodes) Implements igfServerInterface.FireEvent
        Dim i As Integer
        Dim oClient As gfInterface.gfComInterface.IClient

        Try
            System.Console.WriteLine("MESSAGE: " & message)
            For i = 0 To m_Clients.Count - 1
                oClient = m_Clients(i)
                Try
                    FireEventClient(oClient, message, guidID, eMessageCode)
                Catch ex As Exception
                    System.Console.WriteLine("Fire Event ERROR:" & ex.Message)
                End Try
            Next

        Catch ex As Exception
            System.Diagnostics.EventLog.WriteEntry("Remote Server", ex.Message)
            System.Console.WriteLine("ERROR:" & ex.Message)
        End Try
    End Sub
    Delegate Sub delFireEventClient(ByRef oClient As gfInterface.gfComInterface.IClient, ByVal message As String, ByVal guidID As System.Guid, ByVal eMessageCode As gfInterface.egfMessageCodes)
    ''' <summary>
    ''' Hands the delivery to a thread-pool call through BeginInvoke and returns without waiting, so
    ''' a slow client does not hold up the others.
    ''' </summary>
    Private Function FireEventClient(ByRef oClient As gfInterface.gfComInterface.IClient, ByVal message As String, ByVal guidID As System.Guid, ByVal eMessageCode As gfInterface.egfMessageCodes)
        Dim objDelFireEventClient As New delFireEventClient(AddressOf asyncFireEventClient)
        ' No callback or state is passed, and the result is never collected.
        objDelFireEventClient.BeginInvoke(oClient, message, guidID, eMessageCode, Nothing, Nothing)
    End Function

    Private Sub asyncFireEventClient(ByRef oClient As gfInterface.gfComInterface.IClient, ByVal message As String, ByVal guidID As System.Guid, ByVal eMessageCode As gfInterface.egfMessageCodes)
        oClient.ReceiveMessage(message, guidID, eMessageCode)
    End Sub
    Public Function SubscribeForEvents(ByRef client As gfInterface.gfComInterface.IClient) As Boolean Implements igfServerInterface.SubscribeForEvents
        Try
            ' The client is stored before the greeting so that it also receives messages raised
            ' while subscribing.
            m_Clients.Add(client)
            FireEventClient(client, "Engine Watcher accepted.", Nothing, gfInterface.egfMessageCodes.Information)
            System.Console.WriteLine("New client registered " & client.Name)
            SubscribeForEvents = True
        Catch ex As Exception
            System.Diagnostics.EventLog.WriteEntry("Remote Server", ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Only announces the shutdown to clients; the task list is left as it is.
    ''' </summary>
    Public Sub CloseServer()
        Raise_Message("Server " & msServerName & " shutting down.", gfInterface.egfMessageCodes.ServerClosed)
    End Sub
    Public Function GetAutoStart() As Boolean Implements igfServerInterface.GetAutoStart
        Return mbAutoStart
    End Function
    Public Sub SetAutoStart(ByVal bAutoStart As Boolean) Implements igfServerInterface.SetAutoStart
        mbAutoStart = bAutoStart
        ' The flag is written to the root of the in-memory document, and Start reads it back from
        ' there through LoadWorkload.
        addAttribute(moWorkloadXML.SelectSingleNode("/norrofen"), "auto_start", mbAutoStart)
        ' Saved with the workload, where Start reads it.
        If Not mbTestBed Then moWorkloadXML.Save(WorkloadFilename)
    End Sub
    Public Function GetLicenceStatus() As String Implements igfServerInterface.GetLicenceStatus
        Return Nothing
    End Function
    Public Function GetRegistrationNumber() As Double Implements igfServerInterface.GetRegistrationNumber
        ' Nothing converts to 0 for a Double, so callers receive 0.
        Return Nothing
    End Function
    Public Sub SetReleaseCode(ByVal sReleaseCode As String) Implements igfServerInterface.SetReleaseCode
    End Sub

#End Region

End Class
