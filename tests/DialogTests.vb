Imports gfUserInterface

''' <summary>The designer's dialogs, through its own classes on a virtual server.</summary>
<Collection("designer")>
Public Class DialogTests
    Implements IDisposable

    ' One events channel per process: each designer connection manager registers it anew.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' ChannelServices.GetChannel returns Nothing when no channel of that name is registered,
        ' so calling Dispose when nothing was connected does no harm.
        Dim oOld As Runtime.Remoting.Channels.IChannel = Runtime.Remoting.Channels.ChannelServices.GetChannel("NORROFENEngineEvents")
        ' Freeing the name lets the next uiServerConnectionManager register its own channel. xUnit
        ' also calls Dispose after each test, so the next test class in the collection starts with
        ' no channel.
        If oOld IsNot Nothing Then Runtime.Remoting.Channels.ChannelServices.UnregisterChannel(oOld)
    End Sub

    ''' <summary>
    ''' Builds a virtual server the way the designer does and pumps messages until a Success message
    ''' or 30 seconds pass. The server is returned either way, so a connection that never finishes
    ''' only shows up in later assertions.
    ''' </summary>
    Private Function Connect(frm As frmMain) As uiServer
        ' Reading Handle forces the form's window to be created before connecting, so the Invoke
        ' has a window to post to.
        Dim hWnd As IntPtr = frm.Handle ' the connection finishes through Invoke on this window
        ' This must come before the connection manager is built, because building it registers the
        ' events channel and a leftover channel from an earlier test would clash.
        Dispose()
        Dim oServer As New uiServer(New uiServerConnectionManager(frm, frm.Toolbox, frm.panFlowchart), "dialog-test", frm, frm.panFlowchart, "tcp", True)
        Dim bComplete As Boolean = False
        ' The flag latches: once any Success code arrives it stays True, whatever codes follow.
        AddHandler oServer.gfMessage, Sub(sText, eCode) bComplete = bComplete OrElse eCode = egfMessageCodes.Success
        oServer.Connect()
        Dim dtUntil As Date = Now.AddSeconds(30)
        ' This waits only for success, so a connection that fails still costs the full 30 seconds.
        Do Until bComplete OrElse Now > dtUntil
            ' DoEvents runs the work posted through Invoke on this thread; sleeping here would
            ' block it and the connection would never complete.
            Application.DoEvents()
        Loop
        Return oServer
    End Function

    ''' <summary>Shows the tool's settings page; returns the page and the form's settings handler.</summary>
    Private Shared Function ShowPage(frm As frmToolProperties, oTool As uiTool, ByRef oSettings As ClientSettingsHandler) As mshtml.HTMLDocument
        frm.DisplayElement(oTool)
        ' The settings handler is a private field read by reflection. If moClientSettings is
        ' renamed, GetField returns Nothing and this line throws.
        oSettings = GetType(frmToolProperties).GetField("moClientSettings", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(frm)
        ' The page is the first AxWebBrowser on the form; its Document is converted to the mshtml
        ' type so elements can be found by id.
        Return frm.Controls.OfType(Of AxSHDocVw.AxWebBrowser).First.Document
    End Function

    ''' <summary>
    ''' Drives the every trigger's settings page: first an empty required interval is refused, then
    ''' a typed value passes validation and is saved on OK.
    ''' </summary>
    <Fact>
    Public Sub EveryIntervalPostedFromThePageIsValidatedAndSaved()
        Using frm As New frmMain, frmProps As New frmToolProperties
            Dim oServer As uiServer = Connect(frm)
            Dim oTask As New uiTask(oServer, oServer.PlugInManager.GetPlugIn("every"), 1)
            Dim oSettings As ClientSettingsHandler = Nothing
            Dim oDoc As mshtml.HTMLDocument = ShowPage(frmProps, oTask.Trigger, oSettings)
            Dim alParams As New ArrayList
            ' AppendSettings fills alParams with the trigger's settings, which ValidateParameters
            ' checks against what the page holds.
            oTask.Trigger.AppendSettings(alParams)

            ' An empty required value is refused: the error shows in its group, nothing is kept.
            Assert.False(PropertyUtils.ValidateParameters(oSettings, alParams, Nothing, Nothing))
            Assert.Contains("This setting is required.", oDoc.getElementById("0%").innerHTML)

            ' The value typed into the page is posted, decoded into its group and saved on OK.
            oDoc.body.innerHTML = oDoc.body.innerHTML.Replace("name='0%%Run_When' value=''", "name='0%%Run_When' value='7s'")
            ' PerformClick runs the OK handler on the edited markup. The form hiding and the saved
            ' "7s" together show validation passed.
            frmProps.cmdOK.PerformClick()
            Assert.False(frmProps.Visible)
            Assert.Equal("7s", oTask.Trigger("Run_When"))
        End Using
    End Sub

    ''' <summary>
    ''' Checks that the schedule group's interval and unit are joined into one Run_When value. It
    ''' also checks that the counter pickers fed from the engine's plug-in each refresh after a
    ''' choice and are saved together.
    ''' </summary>
    <Fact>
    Public Sub ScheduleGroupIsRewrittenAndEngineGroupPickersAreChosenAndSaved()
        Using frm As New frmMain, frmProps As New frmToolProperties
            Dim oServer As uiServer = Connect(frm)
            Dim oTask As New uiTask(oServer, oServer.PlugInManager.GetPlugIn("folder_stalls"), 1)
            Dim oSettings As ClientSettingsHandler = Nothing
            Dim oDoc As mshtml.HTMLDocument = ShowPage(frmProps, oTask.Trigger, oSettings)
            Dim oWhen As mshtml.HTMLSpanElement = oDoc.getElementById("2%client-WHEN")
            ' Sets the interval to 7 and selects the option whose value is n in the group's own
            ' markup.
            oWhen.innerHTML = oWhen.innerHTML.Replace("interval' value=''", "interval' value='7'").Replace("<option value='n'>", "<option value='n' selected>")
            oDoc.body.innerHTML = oDoc.body.innerHTML.Replace("Directory' value=''", "Directory' value='/tmp'").Replace("Extensions' value=''", "Extensions' value='txt'")
            frmProps.cmdOK.PerformClick()
            ' The picked 7 and n come back as one string with the EVERY keyword, "EVERY 7n".
            Assert.Equal("EVERY 7n", oTask.Trigger("Run_When"))
            ' Another group comes from the engine's plug-in: the counter pickers. Each choice the user
            ' edits into the page refreshes the group from the plug-in; OK keeps the three.
            Dim oPC As New uiTask(oServer, oServer.PlugInManager.GetPlugIn("performance_counter_changes"), 2)
            ' The same properties form is reused; ShowPage replaces oSettings with the handler for
            ' the new element.
            oDoc = ShowPage(frmProps, oPC.Trigger, oSettings)
            Assert.Contains("<select name='0%PC%category'", oDoc.getElementById("0%PC").innerHTML)
            Dim alParams As New ArrayList
            oPC.Trigger.AppendSettings(alParams)
            ' These edits go through the first TextBox inside the browser control, not through the
            ' Document as above.
            Dim txtPage As TextBox = frmProps.Controls.OfType(Of AxSHDocVw.AxWebBrowser).First.Controls.OfType(Of TextBox).First
            ' Each choice must already be offered before it is selected. Selecting it and
            ' validating is what brings the next picker's options into the page.
            For Each sChoice As String In {"Processor", "_Total", "% Processor Time"}
                Assert.Contains("<option value='" & sChoice & "'>", txtPage.Text)
                txtPage.Text = txtPage.Text.Replace("<option value='" & sChoice & "'>", "<option value='" & sChoice & "' selected>")
                ' False is expected on each pass because the value and interval fields stay empty
                ' until the edit below.
                Assert.False(PropertyUtils.ValidateParameters(oSettings, alParams, Nothing, Nothing))
            Next
            txtPage.Text = txtPage.Text.Replace("PC%value' value=''", "PC%value' value='50'").Replace("WHEN%interval' value=''", "WHEN%interval' value='5'")
            frmProps.cmdOK.PerformClick()
            Assert.False(frmProps.Visible)
            ' Assert.Equal compares the arrays element by element, so the order Category,
            ' Instance, Counter matters.
            Assert.Equal({"Processor", "_Total", "% Processor Time"}, {oPC.Trigger("Category"), oPC.Trigger("Instance"), oPC.Trigger("Counter")})
        End Using
    End Sub

    <Fact>
    Public Sub ServerPropertiesCancelReturnsCancel()
        Using frm As New frmMain, frmProps As New frmServerProperties
            frmProps.DisplayElement(Connect(frm))
            frmProps.cmdCancel.PerformClick()
            Assert.Equal(DialogResult.Cancel, frmProps.DialogResult)
        End Using
    End Sub

    <Fact>
    Public Sub ToolboxHelperWritesEveryPlugIn()
        Using frm As New frmMain
            Dim oServer As uiServer = Connect(frm)
            Dim sDir As String = IO.Path.Combine(IO.Path.GetTempPath, "dialog-test-docs")
            oServer.PlugInManager.WriteToHTML(IO.Path.Combine(sDir, "plugins.htm"), False)
            Dim sPage As String = IO.File.ReadAllText(IO.Path.Combine(sDir, "plugins.htm"))
            Dim oPlugins As New Xml.XmlDocument
            oPlugins.LoadXml(oServer.PlugInManager.GetXML)
            Assert.NotEmpty(oPlugins.DocumentElement.ChildNodes)
            For Each oNode As Xml.XmlNode In oPlugins.DocumentElement.ChildNodes
                Dim sName As String = oNode.Attributes("name").Value
                Assert.Contains("<I>" & Utils.TidyString(sName) & "</I>", sPage)
                ' Images are named after the raw plug-in name, while the page text above uses the
                ' tidied name.
                Assert.True(IO.File.Exists(IO.Path.Combine(sDir, "images", "tools", sName & ".gif")), sName)
            Next
            ' The folder is deleted only when every assertion passed; a failing run leaves it in
            ' the temp path.
            IO.Directory.Delete(sDir, True)
        End Using
    End Sub

    <Fact>
    Public Sub ErrorReportCarriesEachSectionWhereWmiIsMissing()
        ' The report must still hold the message, the host name and the version on a machine where
        ' WMI is missing.
        Dim sReport As String = ExtendedErrorHandler.GenerateErrorReport(New InvalidOperationException("forced"))
        Assert.Contains("Message = forced", sReport)
        Assert.Contains("Computer Name = " & Net.Dns.GetHostName, sReport)
        Assert.Contains(" Version = " & ui.version, sReport)
    End Sub

End Class
