Imports System.Xml
Imports gfCore
Imports NORROFEN.Tests.PluginRig

''' <summary>A task manager and the plug-ins of plugins/ as the engine joins them, and a temp folder.</summary>
Public Class PluginRig
    Public ReadOnly Manager As New gfTaskManager
    Public ReadOnly Plugins As New gfPluginManager
    Public ReadOnly Sink As New MessageSink
    ''' <summary>
    ''' xUnit creates a new PluginTests, and so a new rig, for each test, so each test gets its own
    ''' folder and manager. The folders are not deleted.
    ''' </summary>
    Public ReadOnly Dir As String = IO.Path.Combine(IO.Path.GetTempPath, "plugtest" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        IO.Directory.CreateDirectory(Dir)
        ' The sink is subscribed after Start so plug-in errors reach it as messages that tests can
        ' wait for.
        Manager.Start("plugin-tests")
        Manager.SubscribeForEvents(Sink)
    End Sub

    Public Function P(ByVal sName As String) As String
        Return IO.Path.Combine(Dir, sName)
    End Function

    ''' <summary>Creates the trigger of a workload node and, as its thread does, binds and runs its Start.</summary>
    Public Function Trigger(ByVal x As XElement, Optional ByVal bStart As Boolean = True) As gfTrigger
        Dim oDoc As New XmlDocument
        ' The XElement is reparsed into an XmlDocument because Initialise takes an XmlNode.
        oDoc.LoadXml(x.ToString)
        Dim oTrigger As gfTrigger = Plugins.CreateTrigger(x.@name)
        oTrigger.Initialise(oDoc.DocumentElement, Now, Plugins, Manager)
        Dim aArgs() As Object = Nothing
        ' ProcessArgs matches the trigger's Parameters to its Execute method and fills aArgs.
        ' Execute is invoked only when that succeeds and bStart is True; otherwise the trigger is
        ' left initialised but not started.
        If bStart AndAlso gfHelper.ProcessArgs(oTrigger.Parameters, oTrigger.ExecuteMethodInfo, oTrigger.Values, aArgs) Then oTrigger.ExecuteMethodInfo.Invoke(oTrigger, aArgs)
        Return oTrigger
    End Function

    ''' <summary>A dummy_trigger whose event runs the given actions, ticked once.</summary>
    Public Function Run(ByVal ParamArray aActions() As XElement) As Hashtable
        Dim oTrigger As gfTrigger = Trigger(<trigger name="dummy_trigger"><param name="Dummy_Setting1">x</param><on_event name="on_dummy_trigger_event"><%= aActions %></on_event></trigger>)
        ' One tick fires on_dummy_trigger_event and runs the actions in order. The returned Values
        ' hold whatever they set.
        oTrigger.OnTimer()
        Return oTrigger.Values
    End Function

    ''' <summary>A trigger with the given settings whose event sets the value fired.</summary>
    Public Function Watch(ByVal sName As String, ByVal sEvent As String, ByVal ParamArray aParams() As String) As gfTrigger
        Dim x As XElement = Act(sName, aParams)
        ' Renaming the action element reuses Act's name and param handling to build a trigger.
        x.Name = "trigger"
        ' Every watcher sets fired to yes, so tests check Values("fired") to see whether the event
        ' ran.
        x.Add(<on_event name=<%= sEvent %>><%= Act("set_value", "Value_Name", "fired", "Value", "yes") %></on_event>)
        Return Trigger(x)
    End Function

    ''' <summary>
    ''' Takes params as name and value pairs; an odd count makes aParams(i + 1) go out of range.
    ''' </summary>
    Public Shared Function Act(ByVal sName As String, ByVal ParamArray aParams() As String) As XElement
        Dim x As XElement = <action name=<%= sName %>/>
        For i As Integer = 0 To aParams.Length - 1 Step 2
            x.Add(<param name=<%= aParams(i) %>><%= aParams(i + 1) %></param>)
        Next
        Return x
    End Function

    ''' <summary>
    ''' The test runs before the deadline check, so a condition already true returns at once.
    ''' Otherwise it polls every 100 ms until iSeconds pass.
    ''' </summary>
    Public Shared Function WaitFor(ByVal fTest As Func(Of Boolean), Optional ByVal iSeconds As Integer = 10) As Boolean
        Dim dEnd As Date = Now.AddSeconds(iSeconds)
        While Not fTest()
            If Now > dEnd Then Return False
            Threading.Thread.Sleep(100)
        End While
        Return True
    End Function
End Class

Public Class PluginTests
    Private ReadOnly R As New PluginRig

    <Fact>
    Public Sub CatalogueListsEveryPluginWithParamsAndEvents()
        Dim oDoc As New XmlDocument
        oDoc.LoadXml(R.Manager.GetPluginsXML())
        ' These counts are exact, so adding or removing a plug-in in plugins/ changes them.
        Assert.Equal(14, oDoc.SelectNodes("/plugins/trigger").Count)
        Assert.Equal(23, oDoc.SelectNodes("/plugins/action").Count)
        ' Every trigger and action must list at least one event element.
        Assert.Equal(0, oDoc.SelectNodes("/plugins/*[not(event)]").Count)
        Assert.NotNull(oDoc.SelectSingleNode("//trigger[@name='file_arrives']/param[@name='Level_Names']"))
        Assert.NotNull(oDoc.SelectSingleNode("//action[@name='calculate']/param[@type='gfInterface.gfValue']"))
    End Sub

    <Fact>
    Public Sub EveryRunsItsChainOnItsThreadAndTimesAreScheduled()
        IO.File.WriteAllText(R.P("a.txt"), "a")
        IO.File.WriteAllText(R.P("b.txt"), "b")
        ' bStart is False, so Start is not invoked here and the chain runs only once StartThread
        ' is called.
        Dim oTrigger As gfTrigger = R.Trigger(<trigger name="every"><param name="Run_When">1s</param><on_event name="on_timer">
                                                  <%= Act("check_schedule", "Schedule", "EVERY 1s") %>
                                                  <%= Act("set_value", "Value_Name", "Target", "Value", R.P("out")) %>
                                                  <%= Act("copy_file", "From_File", R.P("a.txt"), "To_File", "{target}/a.txt", "Overwrite", "true") %>
                                                  <%= Act("copy_file", "From_File", R.P("b.txt"), "To_File", "{TARGET}/b.txt", "Overwrite", "true") %>
                                              </on_event></trigger>, False)
        ' {target} and {TARGET} both resolve to the Target value, so value names match in any
        ' case.
        oTrigger.StartThread()
        Assert.True(WaitFor(Function() IO.File.Exists(R.P("out/b.txt"))))
        ' b.txt is copied after a.txt in the chain, so a.txt is already written when the stop is
        ' requested.
        oTrigger.RequestStop()
        Assert.Equal("a", IO.File.ReadAllText(R.P("out/a.txt")))
        For Each x As XElement In {<trigger name="at_time"><param name="Run_When">Mon,Tue,Wed,Thu,Fri,Sat,Sun 09:30</param></trigger>,
                                   <trigger name="scheduled_event"><param name="Run_When">AT 9:30</param></trigger>}
            ' Trigger(x) starts each trigger, and both Run_When forms must give a next run within
            ' a day.
            Assert.InRange(Utils.CalcNextRunTime(Now, R.Trigger(x).RunWhen), Now, Now.AddDays(1))
        Next
    End Sub

    <Fact>
    Public Sub FileArrivesMovesReadyFilesAndFolderStallsReports()
        ' in/sub/x.txt is at level 2 and should move. in/y.dat is not a .txt file.
        ' in/sub/deep/w.txt lies beyond Dir_Level_To 2 and should stay.
        IO.Directory.CreateDirectory(R.P("in/sub"))
        IO.File.WriteAllText(R.P("in/sub/x.txt"), "x")
        IO.File.WriteAllText(R.P("in/y.dat"), "y")
        IO.Directory.CreateDirectory(R.P("done"))
        IO.Directory.CreateDirectory(R.P("in/sub/deep"))
        ' in/done.txt shares its name with a file in the Not_In folder and is expected not to
        ' move. in/future.txt gets a time after Dated_Before.
        For Each sName As String In {"in/done.txt", "done/done.txt", "in/future.txt"}
            IO.File.WriteAllText(R.P(sName), "z")
        Next
        IO.File.SetLastWriteTime(R.P("in/future.txt"), Now.AddDays(2))
        Dim oArrives As gfTrigger = R.Trigger(<trigger name="file_arrives"><param name="Root_Directory"><%= R.P("in") %></param><param name="Extensions">*.txt</param><param name="Run_When">EVERY 1s</param>
                                                  <param name="Not_In"><%= R.P("done") %></param><param name="Dated_Before"><%= Now.AddDays(1).ToString("yyyy-MM-dd HH:mm") %></param><param name="Dir_Level_To">2</param>
                                                  <on_event name="for_each"><%= Act("move_file", "From_File", "{filepath}", "To_File", R.P("out/{filename}")) %></on_event>
                                                  <on_event name="excluded_file"><%= Act("set_value", "Value_Name", "excluded", "Value", "yes") %></on_event></trigger>)
        ' late.txt is created empty and grown a second later; it must still be moved.
        IO.File.Create(R.P("in/late.txt")).Close()
        IO.File.WriteAllText(R.P("in/sub/deep/w.txt"), "w")
        Threading.Thread.Sleep(1000)
        IO.File.WriteAllText(R.P("in/late.txt"), "grown after its Created event")
        ' Ticks are 1.1 seconds apart so each comes more than the 1 second of Run_When after the
        ' one before.
        For i As Integer = 1 To 2
            Threading.Thread.Sleep(1100)
            oArrives.OnTimer()
        Next
        oArrives.Stopping()
        Assert.True(IO.File.Exists(R.P("out/x.txt")))
        Assert.True(IO.File.Exists(R.P("out/late.txt")))
        Assert.False(IO.File.Exists(R.P("in/sub/x.txt")))
        Assert.False(IO.File.Exists(R.P("out/done.txt")))
        Assert.False(IO.File.Exists(R.P("out/future.txt")))
        Assert.False(IO.File.Exists(R.P("out/w.txt")))
        ' excluded_file fired for at least one of the files that were skipped.
        Assert.Equal("yes", oArrives.Values("excluded"))

        Dim oStalls As gfTrigger = R.Trigger(<trigger name="folder_stalls"><param name="Root_Directory"><%= R.P("out") %></param><param name="Extensions">txt</param><param name="Run_When">EVERY 1s</param>
                                                 <on_event name="directory_stalled"><%= Act("set_value", "Value_Name", "stalled", "Value", "{stalled_directories}") %></on_event></trigger>)
        ' The first tick only records the folder; nothing is reported stalled yet.
        oStalls.OnTimer()
        Assert.False(oStalls.Values.ContainsKey("stalled"))
        oStalls.OnTimer()
        ' With no change between the ticks, the second one reports the folder, and the text starts
        ' with its path and " - warning 0".
        Assert.StartsWith(R.P("out") & " - warning 0", oStalls.Values("stalled"))
    End Sub

    <Fact>
    Public Sub FileActionsCopyMoveListsReadAndDelete()
        IO.File.WriteAllText(R.P("a.txt"), "a")
        IO.File.WriteAllText(R.P("c.txt"), "c")
        ' Source and target lists are split on ";" and paired. nope.txt is missing, so
        ' on_source_missing stores it as current_source_file. The last move sends two sources into
        ' the folder z.
        Dim htValues As Hashtable = R.Run(Act("copy_file", "From_File", R.P("a.txt"), "To_File", R.P("x/b.txt")),
                                          <action name="move_file"><param name="From_File"><%= R.P("x/b.txt") & ";" & R.P("nope.txt") %></param><param name="To_File"><%= R.P("y/b.txt") & ";" & R.P("y/nope.txt") %></param>
                                              <on_event name="on_source_missing"><%= Act("set_value", "Value_Name", "missing", "Value", "{current_source_file}") %></on_event></action>,
                                          Act("get_file_information", "File", R.P("y/b.txt")),
                                          Act("delete_file", "From_File", R.P("a.txt") & ";" & R.P("gone.txt"), "Skip_Errors", "false"),
                                          Act("move_file", "From_File", R.P("y/b.txt") & ";" & R.P("c.txt"), "To_File", R.P("z")))
        Assert.Equal("a", IO.File.ReadAllText(R.P("z/b.txt")))
        Assert.Equal("c", IO.File.ReadAllText(R.P("z/c.txt")))
        ' z/b.txt exists, so the chain went on past the delete even though gone.txt was missing
        ' with Skip_Errors false.
        Assert.False(IO.File.Exists(R.P("a.txt")))
        Assert.Equal(R.P("nope.txt"), htValues("missing"))
    End Sub

    <Fact>
    Public Sub ValuesAreSetReadTestedAndChosen()
        ' Split on commas, "1,,3" gives a=1, an empty b and c=3. The empty b takes the second
        ' default, y, so {a}{b}{c} becomes 1y3.
        IO.File.WriteAllText(R.P("v.txt"), "1,,3")
        IO.File.WriteAllText(R.P("v.xml"), "<r><t>Hello</t></r>")
        ' {ext} matches the value named Ext, so choose takes the csv branch. That branch runs
        ' dummy_action and then stores the title Hello as chosen.
        Dim htValues As Hashtable = R.Run(Act("set_value", "Value_Name", "Ext", "Value", "csv"),
                                          Act("set_value_from_txt", "Value_Name", "a,b,c", "Filename", R.P("v.txt"), "Defaults", "x,y"),
                                          Act("set_value_from_xml", "Value_Name", "title", "Filename", R.P("v.xml"), "XPath", "/r/t"),
                                          <action name="test"><param name="Value1">{a}{b}{c}</param><param name="Operator">eq</param><param name="Value2">1y3</param>
                                              <on_event name="on_true"><%= Act("set_value", "Value_Name", "tested", "Value", "yes") %></on_event></action>,
                                          <action name="test"><param name="Value1"><%= R.P("*.xml") %></param><param name="Operator">fileexists</param><param name="Value2">-</param>
                                              <on_event name="on_true"><%= Act("set_value", "Value_Name", "found", "Value", "yes") %></on_event></action>,
                                          <action name="choose"><param name="Value">{ext}</param>
                                              <on_event name="on_choice" value="txt"><%= Act("set_value", "Value_Name", "chosen", "Value", "wrong") %></on_event>
                                              <on_event name="on_choice" value="csv"><%= Act("dummy_action", "Value", "{title}") %><%= Act("set_value", "Value_Name", "chosen", "Value", "{title}") %></on_event></action>)
        Assert.Equal("yes", htValues("tested"))
        Assert.Equal("yes", htValues("found"))
        Assert.Equal("Hello", htValues("chosen"))
    End Sub

    <Fact>
    Public Sub TextTemplatesKeepTheirBraces()
        ' The template needs three digits then a comma or the end. "id 123," matches; "4567" fails
        ' because 7 follows 456. The list grows from ":" to ":123;", and the {3} braces stay in
        ' the pattern.
        Dim htValues As Hashtable = R.Run(Act("set_value", "Value_Name", "list", "Value", ":"),
                                          <action name="extract_text_with_simple_template"><param name="Text">id 123, id 4567</param><param name="Match_Template">id (?&lt;Num&gt;\d{3})(,|$)</param>
                                              <on_event name="matches_found"><%= Act("set_value", "Value_Name", "list", "Value", "{list}{num};") %></on_event></action>,
                                          Act("convert_text_to_xml_with_simple_template", "Text", "name=Ann;name=Bob;", "Match_Template", "name={who};"))
        Assert.Equal(":123;", htValues("list"))
        ' "name={who};" matches twice, so the root's text joins Ann and Bob.
        Assert.Equal("AnnBob", CType(htValues("matched_xml"), XmlDocument).SelectSingleNode("root").InnerText)
    End Sub

    <Fact>
    Public Sub ProcessesAreStartedWatchedAndClosed()
        ' A random name keeps process lookups by name limited to this test's process.
        Dim sName As String = "nsl" & New Random().Next(100000, 999999)
        IO.File.Copy("/bin/sh", R.P(sName))
        Process.Start("chmod", "+x " & R.P(sName)).WaitForExit()
        ' The shell traps TERM: it sleeps 1 second, writes the closed file and exits. The file
        ' therefore shows close_application sent TERM and waited, rather than the process being
        ' killed outright.
        Dim sScript As String = "-c ""trap 'sleep 1; echo x > " & R.P("closed") & "; exit' TERM; while :; do sleep 0.2; done"""
        Dim iPid As Integer = R.Run(Act("start_application", "Application", R.P(sName), "Arguments", sScript))("new_process_id")
        ' application_starts is given the name with .exe added and is still expected to fire. A
        ' Maximum_Run_Time of 0 is exceeded once the process has run at all.
        Dim aWatch() As gfTrigger = {R.Watch("application_starts", "on_started", "Application_Name", sName & ".exe", "Run_Every", "1"),
                                     R.Watch("application_timesout", "on_timed_out", "Application_Name", sName, "Maximum_Run_Time", "0"),
                                     R.Watch("application_stops", "on_stopped", "Application_Name", sName)}
        ' The 1.1 second wait lets the process outlast Run_Every 1 and Maximum_Run_Time 0 before
        ' the ticks.
        Threading.Thread.Sleep(1100)
        For Each oTrigger As gfTrigger In aWatch
            oTrigger.OnTimer()
        Next
        Assert.Equal("yes", aWatch(0).Values("fired"))
        Assert.Equal("yes", aWatch(1).Values("fired"))
        ' Wait_For 5 covers the 1 second the trap sleeps before exiting.
        R.Run(Act("close_application", "Process_Id", iPid, "Wait_For", "5"))
        Assert.Empty(Process.GetProcessesByName(sName))
        Assert.True(IO.File.Exists(R.P("closed")))
        ' This watcher is made after the process ended and fires on its first tick.
        Dim oCloses As gfTrigger = R.Watch("application_closes", "on_closed", "Application_Name", sName)
        oCloses.OnTimer()
        Assert.Equal("yes", oCloses.Values("fired"))
    End Sub

    <Fact>
    Public Sub EventLogEntriesAndCounterChangesFire()
        ' Points Mono's event log at a local store in the temp folder so writing an entry needs no
        ' system log.
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & R.P("log"))
        Dim oLog As gfTrigger = R.Watch("event_log_entry", "on_entry_added", "Log_Type", "Application")
        If Not EventLog.SourceExists("plugtest") Then EventLog.CreateEventSource("plugtest", "Application")
        EventLog.WriteEntry("plugtest", "hello")
        Assert.True(WaitFor(Function() oLog.Values.ContainsKey("fired")))
        oLog.Stopping()
        Dim oCounter As gfTrigger = R.Watch("performance_counter_changes", "counter_fires", "Category", "Processor", "Instance", "_Total", "Counter", "% Processor Time", "Operator", "NOT", "Threshold", "0")
        ' The first tick takes a sample; the busy loop below spends processor time before the
        ' second tick compares against threshold 0.
        oCounter.OnTimer()
        Dim dBusy As Date = Now.AddMilliseconds(500)
        While Now < dBusy
        End While
        oCounter.OnTimer()
        Assert.Equal("yes", oCounter.Values("fired"))
    End Sub

    <Fact>
    Public Sub ClipboardIsPastedAndRead()
        Assert.Equal("clip text", R.Run(Act("paste_to_clipboard", "Value", "clip text"), Act("read_from_clipboard", "Value_Type", "Clip"))("Clip"))
    End Sub

    <Fact>
    Public Sub ImagesAreComparedAndSumsCalculated()
        IO.Directory.CreateDirectory(R.P("set"))
        Using oRed As New Drawing.Bitmap(2, 2), oBlue As New Drawing.Bitmap(2, 2)
            oRed.SetPixel(0, 0, Drawing.Color.Red)
            oBlue.SetPixel(0, 0, Drawing.Color.Blue)
            oRed.Save(R.P("red.png"), Drawing.Imaging.ImageFormat.Png)
            oBlue.Save(R.P("set/blue.png"), Drawing.Imaging.ImageFormat.Png)
            oRed.Save(R.P("set/red.png"), Drawing.Imaging.ImageFormat.Png)
        End Using
        IO.File.WriteAllText(R.P("set/notes.txt"), "no image")
        ' Puts the stubs folder ahead of PATH, so any program the plug-in starts by name is looked
        ' up there first.
        Environment.SetEnvironmentVariable("PATH", IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs")) & ":" & Environment.GetEnvironmentVariable("PATH"))
        ' The set holds blue.png, red.png and notes.txt. Only set/red.png should match, and
        ' notes.txt, not an image, must not stop the comparison.
        Dim htValues As Hashtable = R.Run(<action name="compare_images"><param name="Image_File"><%= R.P("red.png") %></param><param name="Compare_With"><%= R.P("set") %></param>
                                              <on_event name="on_match"><%= Act("set_value", "Value_Name", "matched", "Value", "{matched_file}") %></on_event></action>,
                                          Act("calculate", "Expression", "2*3+1", "Value_Name", "result"),
                                          Act("calculate", "Expression", "2*", "Value_Name", "wrong"))
        Assert.Equal(R.P("set/red.png"), htValues("matched"))
        ' 2*3+1 evaluates to 7, stored as a Single.
        Assert.Equal(7.0F, htValues("result"))
        ' "2*" does not parse, so no value is set.
        Assert.False(htValues.ContainsKey("wrong"))
        ' An expression calling System.Environment is refused: no value is stored and an Err
        ' message naming calculate is sent.
        Assert.False(R.Run(Act("calculate", "Expression", "System.Environment.GetEnvironmentVariables().Count", "Value_Name", "refused")).ContainsKey("refused"))
        Assert.True(R.Sink.WaitFor(Function(m) m.Item3 = egfMessageCodes.Err AndAlso m.Item1.Contains("calculate")))
    End Sub

    <Fact>
    Public Sub WindowsOnlyPluginsFailIntoTheirErrorPath()
        ' Both plug-ins are expected to fail here and report through their error path rather than
        ' throw out of Run.
        R.Run(Act("find_windows", "Application_Name", "*"))
        R.Run(Act("read_excel_file", "From_File", R.P("x.xls")))
        ' Three collect-and-wait rounds run pending finalizers of objects left by these runs
        ' before the sink is polled.
        For i As Integer = 1 To 3
            GC.Collect()
            GC.WaitForPendingFinalizers()
        Next
        Assert.True(R.Sink.WaitFor(Function(m) m.Item3 = egfMessageCodes.Err AndAlso m.Item1.Contains("find_windows.Execute")))
        Assert.True(R.Sink.WaitFor(Function(m) m.Item3 = egfMessageCodes.Err AndAlso m.Item1.Contains("Jet")))
    End Sub
End Class
