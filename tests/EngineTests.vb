Imports System.Runtime.Remoting

' The tests share the clipboard, the display and port 59153, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Starts the engine in this process once, as ServerStartup does, for the tests that talk to it.</summary>
Public Class EngineFixture
    ''' <summary>
    ''' xUnit builds this fixture once for the engine collection and hands the same engine to every
    ''' test in it, so workload and status carry over between those tests.
    ''' </summary>
    Public ReadOnly Engine As New NorrofenEngine.NORROFENEngine
    ''' <summary>
    ''' Filled from the ServerMessage event; the handler is attached before Run so the startup
    ''' message is captured.
    ''' </summary>
    Public ReadOnly Messages As New List(Of String)

    Public Sub New()
        ' The trailing * also matches the backup files, so the engine starts with no workload and
        ' no backups from earlier runs.
        For Each sFile As String In IO.Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*-workload.xml*")
            IO.File.Delete(sFile)
        Next
        AddHandler Engine.ServerMessage, Sub(s) Messages.Add(s)
        Engine.Run()
    End Sub

    ''' <summary>The engine's task manager as a client on this machine gets it.</summary>
    Public Function Client() As igfServerInterface
        ' Each call builds a new remoting proxy for localhost. Activator.GetObject makes no
        ' network call until a method is first used.
        Return CType(Activator.GetObject(GetType(igfServerInterface), gfRemotingSettings.getClientToEngineConnectionString("localhost")), igfServerInterface)
    End Function

    Public ReadOnly Property WorkloadFile() As String
        Get
            ' The test expects the engine to save its workload in its base directory, named after
            ' the host.
            Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Net.Dns.GetHostName & "-workload.xml")
        End Get
    End Property
End Class

''' <summary>An engine watcher as the designer subscribes one: it keeps what the engine sends.</summary>
Public Class MessageSink
    Inherits RemotingEventsClient
    ''' <summary>
    ''' A concurrent queue is used because remoting delivers messages on other threads while the
    ''' test thread reads them.
    ''' </summary>
    Public ReadOnly Received As New Concurrent.ConcurrentQueue(Of Tuple(Of String, Guid, egfMessageCodes))

    Public Overrides Function ReceiveMessage(ByVal message As String, ByVal guidID As Guid, ByVal eMessageCode As egfMessageCodes) As Object
        Received.Enqueue(Tuple.Create(message, guidID, eMessageCode))
        Return Nothing
    End Function

    ''' <summary>
    ''' Polls every 100 ms through PluginRig.WaitFor. Any scans the whole queue on each poll, so a
    ''' message that arrived before the call still counts.
    ''' </summary>
    Public Function WaitFor(ByVal fTest As Func(Of Tuple(Of String, Guid, egfMessageCodes), Boolean), Optional ByVal iSeconds As Integer = 10) As Boolean
        Return PluginRig.WaitFor(Function() Received.Any(fTest), iSeconds)
    End Function
End Class

''' <summary>
''' Ties the collection name "engine" to EngineFixture, so classes marked with that collection share
''' one engine.
''' </summary>
<CollectionDefinition("engine")>
Public Class EngineCollection
    Implements ICollectionFixture(Of EngineFixture)
End Class

<Collection("engine")>
Public Class EngineTests
    Private ReadOnly moFixture As EngineFixture

    ''' <summary>
    ''' xUnit passes in the shared fixture instance.
    ''' </summary>
    Public Sub New(ByVal oFixture As EngineFixture)
        moFixture = oFixture
    End Sub

    <Fact>
    Public Sub ClientConnectsAndReadsStatusAndWorkload()
        Assert.Contains("Engine running.", moFixture.Messages)
        Dim oServer As igfServerInterface = moFixture.Client()
        ' Connect returns the server status, which is Not_Running here because this test starts
        ' nothing.
        Assert.Equal(eServerStatus.Not_Running, oServer.Connect())
        Assert.StartsWith("<norrofen", oServer.GetWorkloadXML())
    End Sub

    ''' <summary>
    ''' Saving writes the workload file and a second save leaves a backup; start and stop move the
    ''' status and send matching messages. A bad document is refused while the server keeps its
    ''' workload.
    ''' </summary>
    <Fact>
    Public Sub UpdateWorkloadSavesKeepsBackupAndStartStopFollowStatus()
        Dim oServer As igfServerInterface = moFixture.Client()
        Dim oSink As New MessageSink
        ' The sink must be subscribed before the start so the ServerStarted message can be seen.
        Assert.True(oServer.SubscribeForEvents(oSink))
        ' A disabled trigger is skipped, so its unknown plug-in does not stop the start.
        Dim sWorkload As String = "<norrofen><trigger name='no_such_trigger' status='disabled' /></norrofen>"
        Assert.True(oServer.UpdateWorkloadXML(sWorkload))
        Assert.True(IO.File.Exists(moFixture.WorkloadFile))
        ' A second save with the file already present produces a backup; the glob accepts any
        ' suffix after .backup.
        Assert.True(oServer.UpdateWorkloadXML(sWorkload))
        Assert.NotEmpty(IO.Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*-workload.xml.backup*"))
        Assert.Contains("no_such_trigger", oServer.GetWorkloadXML())

        Assert.True(oServer.StartServer())
        Assert.Equal(eServerStatus.Running, oServer.GetStatus())
        Assert.True(oSink.WaitFor(Function(m) m.Item3 = egfMessageCodes.ServerStarted))
        ' A document that does not parse is refused; the server runs on with its workload.
        Assert.ThrowsAny(Of Exception)(Function() oServer.UpdateWorkloadXML("<norrofen>"))
        Assert.Equal(eServerStatus.Running, oServer.GetStatus())
        Assert.Contains("no_such_trigger", oServer.GetWorkloadXML())
        Assert.True(oServer.RestartServer())
        ' After a restart, Connect reports Running, not the Not_Running seen on a fresh engine.
        Assert.Equal(eServerStatus.Running, oServer.Connect())
        Assert.True(oServer.StopServer())
        Assert.Equal(eServerStatus.Not_Running, oServer.GetStatus())
        Assert.True(oSink.WaitFor(Function(m) m.Item3 = egfMessageCodes.ServerStopped))
        Assert.True(oServer.Disconnect(oSink))
    End Sub

    <Fact>
    Public Sub StartWithUnknownPluginFailsAndLeavesNothingRunning()
        Dim oServer As igfServerInterface = moFixture.Client()
        ' Without status='disabled' the trigger is not skipped, so the start must find its plug-in
        ' and fails.
        Assert.True(oServer.UpdateWorkloadXML("<norrofen><trigger name='no_such_trigger' /></norrofen>"))
        Assert.False(oServer.StartServer())
        Assert.Equal(eServerStatus.Not_Running, oServer.GetStatus())
        ' A second attempt fails the same way, so a failed start leaves nothing running that would
        ' change the result.
        Assert.False(oServer.StartServer())
        Assert.Equal(eServerStatus.Not_Running, oServer.GetStatus())
    End Sub

    ''' <summary>
    ''' Runs two every triggers, whose chains show an action's guid in its message and an on_error
    ''' chain running. StopServer must then return quickly while the hourly trigger waits.
    ''' </summary>
    <Fact>
    Public Sub TasksRunTheirChainsReportWithGuidsAndStopWhileSleeping()
        ' The N format gives 32 hex digits with no dashes, so each run gets its own folder name.
        Dim sDir As String = IO.Path.Combine(IO.Path.GetTempPath, "enginetest" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(sDir)
        IO.File.WriteAllText(IO.Path.Combine(sDir, "a.txt"), "a")
        Dim gCopy As Guid = Guid.NewGuid
        ' Builds a copy_file action with Overwrite True whose paths lie under sDir.
        Dim fCopy = Function(sFrom As String, sTo As String) <action name="copy_file"><param name="From_File"><%= IO.Path.Combine(sDir, sFrom) %></param>
                                                                  <param name="To_File"><%= IO.Path.Combine(sDir, sTo) %></param><param name="Overwrite">True</param></action>
        Dim xFailing As XElement = fCopy("missing.txt", "x.txt")
        ' Copying missing.txt fails, so error.txt can only appear if the on_error chain ran.
        xFailing.Add(<on_event name="on_error"><%= fCopy("a.txt", "error.txt") %></on_event>)
        Dim xCopy As XElement = fCopy("a.txt", "every.txt")
        ' The guid attribute is what ties the copy's message to gCopy in the check below.
        xCopy.@guid = gCopy.ToString
        ' The second trigger waits an hour, yet hourly.txt is expected within the wait below. Its
        ' chain is therefore expected to run soon after start.
        Dim xWorkload As XElement = <norrofen>
                                        <trigger name="every"><param name="Run_When">1s</param><on_event name="on_timer"><%= xCopy %><%= xFailing %></on_event></trigger>
                                        <trigger name="every"><param name="Run_When">1h</param><on_event name="on_timer"><%= fCopy("a.txt", "hourly.txt") %></on_event></trigger>
                                    </norrofen>
        Dim oServer As igfServerInterface = moFixture.Client()
        Dim oSink As New MessageSink
        oServer.SubscribeForEvents(oSink)
        Assert.True(oServer.UpdateWorkloadXML(xWorkload.ToString))
        Assert.True(oServer.StartServer())
        For Each sFile As String In {"every.txt", "error.txt", "hourly.txt"}
            Assert.True(PluginRig.WaitFor(Function() IO.File.Exists(IO.Path.Combine(sDir, sFile))), sFile)
        Next
        ' The message must carry gCopy and begin with the tool name copy_file.
        Assert.True(oSink.WaitFor(Function(m) m.Item2 = gCopy AndAlso m.Item1.StartsWith("copy_file")))
        Dim dStop As Date = Now
        Assert.True(oServer.StopServer())
        ' Stopping must take no more than 10 seconds even while the hourly trigger is asleep.
        Assert.InRange((Now - dStop).TotalSeconds, 0, 10)
        Assert.Equal(eServerStatus.Not_Running, oServer.GetStatus())
        oServer.Disconnect(oSink)
    End Sub

    <Fact>
    Public Sub SettingsGroupOfToolWithHandlerAnswersItsPickers()
        Dim oMessages As New SettingsGroupMessage("performance_counter_changes", "PC", "category", "Processor", "change")
        Dim aBuffer() As Object = {"", "", "", "GT", "0", "5s", "0s"}
        Dim sHTML As String = moFixture.Client().GetSettingsGroupHTML("performance_counter_changes", oMessages, aBuffer, True)
        Assert.Contains("<option value='Processor' SELECTED", sHTML)
        Assert.Contains("performance_counter_changes%PC%instance", sHTML)
    End Sub

    ''' <summary>Runs a remoting call, failing the test if it does not answer within its limit.</summary>
    Private Shared Function Within(Of T)(ByVal fCall As Func(Of T), Optional ByVal iSeconds As Integer = 30) As T
        ' Task.Run puts the remote call on the thread pool so a stuck call fails the test instead
        ' of hanging it. A timed-out task keeps running in the background.
        Dim oCall As Threading.Tasks.Task(Of T) = Threading.Tasks.Task.Run(fCall)
        Assert.True(oCall.Wait(TimeSpan.FromSeconds(iSeconds)), "the engine did not answer")
        ' Result rethrows any exception from the call wrapped in an AggregateException.
        Return oCall.Result
    End Function

    <Fact>
    Public Sub CallsAndMessagesKeepFlowingForAWholeSession()
        Dim oServer As igfServerInterface = moFixture.Client()
        ' Count forces the lazy Select, making 150 GetStatus calls that together must finish
        ' within 60 seconds.
        Within(Function() Enumerable.Range(1, 150).Select(Function(i) oServer.GetStatus()).Count(), 60)
        Dim oSink As New MessageSink
        Assert.True(Within(Function() oServer.SubscribeForEvents(oSink)))
        Dim xChain As New XElement("on_event", New XAttribute("name", "on_timer"),
                                   Enumerable.Range(1, 150).Select(Function(i) <action name="dummy_action"><param name="Value"><%= i %></param></action>))
        Assert.True(Within(Function() oServer.UpdateWorkloadXML(<norrofen><trigger name="every"><param name="Run_When">1h</param><%= xChain %></trigger></norrofen>.ToString)))
        Assert.True(Within(Function() oServer.StartServer()))
        ' Distinct counts each message text once. Reaching 150 means each of the 150 dummy_action
        ' values produced its own message, and repeats are not counted twice.
        Assert.True(PluginRig.WaitFor(Function() oSink.Received.Where(Function(m) m.Item1.Contains(" VALUE=")).Select(Function(m) m.Item1).Distinct.Count = 150, 60))
        Assert.True(Within(Function() oServer.StopServer(), 10))
        Within(Function() oServer.Disconnect(oSink))
    End Sub

    <Fact>
    Public Sub SettingsGroupOfUnknownToolAnswersNotFound()
        Dim oMessages As New SettingsGroupMessage("no_such_tool", "PC", "category", "", "change")
        Dim aBuffer() As Object = {""}
        Assert.Contains("Could not find tool", moFixture.Client().GetSettingsGroupHTML("no_such_tool", oMessages, aBuffer, False))
    End Sub

    <Fact>
    Public Sub SecondEngineReportsTheTakenPortAndEnds()
        ' Starts a second engine under mono while the fixture's engine holds the port; stdin and
        ' stdout are redirected so the test can close input and read output.
        Dim psi As New ProcessStartInfo("mono", IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "NorrofenEngine.exe")) With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Using oProcess As Process = Process.Start(psi)
            ' Closing stdin means the process gets end of input rather than waiting on the test.
            oProcess.StandardInput.Close()
            Dim bEnded As Boolean = oProcess.WaitForExit(30000)
            ' Kill keeps a hung process from outliving the test before the failed assertion.
            If Not bEnded Then oProcess.Kill()
            Assert.True(bEnded)
            Assert.Contains("ERROR:", oProcess.StandardOutput.ReadToEnd())
            Assert.Equal(1, oProcess.ExitCode)
        End Using
    End Sub
End Class

''' <summary>
''' This class is in no collection, but parallel runs are turned off for the whole assembly, so it
''' still runs alone.
''' </summary>
Public Class TaskManagerTests
    <Fact>
    Public Sub AutoStartWorkloadStartsTheServerOnStart()
        Dim sName As String = "autostart-test"
        ' The file is written before Start, under the name-workload.xml pattern, so Start(sName)
        ' loads it and auto-starts.
        IO.File.WriteAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, sName & "-workload.xml"), "<norrofen auto_start='True' />")
        Dim oManager As New gfCore.gfTaskManager
        oManager.Start(sName)
        Assert.True(oManager.GetAutoStart())
        Assert.Equal(eServerStatus.Running, oManager.GetStatus())
        oManager.SetAutoStart(False)
        Assert.Contains("auto_start=""False""", oManager.GetWorkloadXML())
        Assert.True(oManager.StopServer())
        ' The next start reads the setting back.
        Dim oNext As New gfCore.gfTaskManager
        oNext.Start(sName)
        Assert.False(oNext.GetAutoStart())
    End Sub

    <Fact>
    Public Sub TestModeLoadsTheOneToolOfAnAssembly()
        Dim sPack As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "plugins", "BasicPluginsPack.dll")
        Dim bIsTrigger As Boolean
        ' The second argument names one class in the assembly; the ByRef flag is set to whether
        ' that class is a trigger.
        Dim oManager As New gfCore.gfPluginManager(sPack, "BasicPluginsPack.copy_file", bIsTrigger)
        Assert.False(bIsTrigger)
        Assert.NotNull(oManager.CreateAction("copy_file"))
        Assert.Null(oManager.CreateAction("move_file"))
        ' Only the named action is loaded, yet dummy_trigger is still available.
        Assert.NotNull(oManager.CreateTrigger("dummy_trigger"))
        ' A manager testing a trigger has no actions.
        Assert.Null(New gfCore.gfPluginManager(sPack, "BasicPluginsPack.every", bIsTrigger).CreateTool("copy_file"))
        Assert.True(bIsTrigger)
        ' An action that takes its Execute from its base class is listed with its settings, and runs.
        Dim oInherited As New gfCore.gfPluginManager(GetType(counted_action).Assembly.Location, GetType(counted_action).FullName, bIsTrigger)
        ' The Count setting comes from Execute declared on the base class CountingAction.
        Assert.Contains("<param name=""Count""", oInherited.GetXML())
        Dim oDoc As New Xml.XmlDocument
        oDoc.LoadXml("<trigger name='dummy_trigger'><param name='Dummy_Setting1'>x</param><on_event name='on_dummy_trigger_event'><action name='counted_action'><param name='Count'>3</param></action></on_event></trigger>")
        Dim oTrigger As gfCore.gfTrigger = oInherited.CreateTrigger("dummy_trigger")
        oTrigger.Initialise(oDoc.DocumentElement, Now, oInherited, New gfCore.gfTaskManager)
        ' OnTimer fires the event, which runs counted_action with Count 3.
        oTrigger.OnTimer()
        ' Counted is Shared and never reset, so 3 holds only if nothing else ran counted_action
        ' earlier in this process.
        Assert.Equal(3, CountingAction.Counted)
    End Sub

    <Fact>
    Public Sub PathFromNodeIndexesSiblings()
        Dim oDoc As New Xml.XmlDocument
        oDoc.LoadXml("<norrofen xmlns:x='urn:x'><trigger/><trigger><param name='a' x:b='c'/></trigger></norrofen>")
        Dim oParam As Xml.XmlNode = oDoc.SelectSingleNode("//param")
        ' Each step carries a 1-based index among same-named siblings: the param sits under the
        ' second trigger, hence trigger[2].
        Assert.Equal("/norrofen[1]/trigger[2]/param[1]", gfCore.gfHelper.GetPathFromNode(oParam))
        Assert.Equal("/norrofen[1]/trigger[2]/param[1]/@name", gfCore.gfHelper.GetPathFromNode(oParam.Attributes("name")))
        Dim oNamespaces As New Xml.XmlNamespaceManager(oDoc.NameTable)
        oNamespaces.AddNamespace("x", "urn:x")
        ' A prefixed attribute keeps its prefix in the path, so resolving it needs a namespace
        ' manager that binds x. Assert.Same checks the path leads back to the same node.
        Assert.Same(oParam.Attributes("x:b"), oDoc.SelectSingleNode(gfCore.gfHelper.GetPathFromNode(oParam.Attributes("x:b")), oNamespaces))
    End Sub
End Class

''' <summary>An action whose Execute its base class declares, as plug-ins may share one.</summary>
Public MustInherit Class CountingAction
    Inherits gfCore.gfAction
    ''' <summary>
    ''' Shared across instances so the test can read the total after the trigger ran.
    ''' </summary>
    Public Shared Counted As Integer

    ''' <summary>
    ''' The parameter name Count matches the workload's param name, which is how the setting reaches
    ''' it.
    ''' </summary>
    Public Function Execute(ByVal Count As Integer) As eReturnCode
        Counted += Count
        Return eReturnCode.Return_KeepProcessing
    End Function
End Class

''' <summary>
''' Declares no members; its lowercase name is the action name the workload uses.
''' </summary>
Public Class counted_action
    Inherits CountingAction
End Class
