Imports gfUserInterface

''' <summary>Designing tasks and commanding a virtual server through the designer's menus.</summary>
<Collection("designer")>
Public Class DesignTests

    ' A window, its manager and a virtual server connected through it; a timer answers dialogs.
    Private Class Designer : Implements IDisposable
        ''' <summary>
        ''' Form is built by its field initializer, so the window and its Toolbox and panFlowchart
        ''' exist before the constructor hands them to the manager; Manager and Server are set only
        ''' in the constructor.
        ''' </summary>
        Public Form As New frmMain, Manager As uiServerConnectionManager, Server As uiServer
        ''' <summary>
        ''' Dialogs collects the title of each modal form the timer meets; Answer is typed into
        ''' every text box of such a form; Press names the button to click, with OK tried as well.
        ''' </summary>
        Public Dialogs As New List(Of String), Messages As New List(Of String), Answer As String = "", Press As String = "Yes"
        ''' <summary>
        ''' A Windows Forms timer keeps ticking inside the message loop a modal dialog runs, so a
        ''' dialog opened during PerformClick is answered within about 200 ms and the click returns.
        ''' </summary>
        Private WithEvents Closer As New Timer With {.Interval = 200, .Enabled = True}
        Public Sub New()
            ' Reading Handle creates the window handle at once, so the form exists as a window
            ' before the manager and the remote server use it.
            Dim h As IntPtr = Form.Handle
            Manager = New uiServerConnectionManager(Form, Form.Toolbox, Form.panFlowchart)
            ' Eight hex digits of a new GUID give each test its own server name, and Dispose later
            ' deletes workload files by that name.
            Dim sName As String = "design-" & Guid.NewGuid.ToString("N").Substring(0, 8)
            Manager.ConnectServer(sName, "tcp", True)
            Server = Manager.GetServerByName(sName)
            ' Each message is stored as the event value, a colon, then the text, so a check like
            ' "Err:Could not start server" matches on the prefix.
            AddHandler Server.gfMessage, Sub(s, e) Messages.Add(e.ToString & ":" & s)
            ' Construction fails unless the connection comes back within Pump's 30 s, and the
            ' current connection status is given as the failure message.
            Assert.True(Pump(Function() Server.IsConnectionValid AndAlso Server.ConnectionReturned), Server.ConnectionStatus)
        End Sub
        Private Sub Closer_Tick(sender As Object, e As EventArgs) Handles Closer.Tick
            ' ToList takes a snapshot of the modal forms first, because closing or clicking one
            ' changes Application.OpenForms while the loop runs.
            For Each f As Form In Application.OpenForms.Cast(Of Form).Where(Function(x) x.Modal).ToList
                Dialogs.Add(f.Text)
                For Each t In All(f).OfType(Of TextBox) : t.Text = Answer : Next
                ' Ampersands are removed so mnemonic captions such as "&Yes" match; the first
                ' matching button in All's order is clicked, and a dialog with no such button is
                ' just closed.
                Dim b = All(f).OfType(Of Button).FirstOrDefault(Function(x) {Press, "OK"}.Contains(x.Text.Replace("&", "")))
                If b Is Nothing Then f.Close() Else b.PerformClick()
            Next
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Stopping comes first and only when the last known status is "Running"; removal and
            ' channel unregistering follow before the form is disposed.
            If Server.LastKnowServerStatus = "Running" Then Server.StopServer()
            Manager.RemoveServer(Server)
            Manager.UnregisterRemotingEventsChannels()
            Closer.Dispose() : Form.Dispose()
            ' The trailing wildcard also matches files whose names extend "<name>-workload.xml",
            ' e.g. with an added extension.
            For Each s In IO.Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, Server.Name & "-workload.xml*") : IO.File.Delete(s) : Next
        End Sub
    End Class

    ''' <summary>
    ''' Waits on the UI thread by pumping messages with DoEvents, so timers and marshalled events
    ''' still run, then checks again; it gives up after 30 s and returns the last check, so the
    ''' caller can assert on it.
    ''' </summary>
    Private Shared Function Pump(bDone As Func(Of Boolean)) As Boolean
        Dim dtUntil As Date = Now.AddSeconds(30)
        Do Until bDone() OrElse Now > dtUntil
            Application.DoEvents() : Threading.Thread.Sleep(10)
        Loop
        Return bDone()
    End Function

    Private Shared Function All(c As Control) As IEnumerable(Of Control)
        ' Recursive and lazy: each child comes first, followed by all of its descendants, so
        ' nested controls are found at any depth.
        Return c.Controls.Cast(Of Control).SelectMany(Function(x) {x}.Concat(All(x)))
    End Function

    ' The first element of a type (and name) that frmMain's hit test finds.
    Private Shared Function Find(Of T As uiElement)(oServer As uiServer, Optional sName As String = Nothing) As T
        ' Positions are laid out from the origin, then a 4-pixel grid of 201 × 101 points is
        ' hit-tested row by row, so the element nearest the top left wins; without a match the
        ' function returns Nothing.
        oServer.CalculatePositions(New Point(0, 0))
        For y As Integer = 0 To 400 Step 4
            For x As Integer = 0 To 800 Step 4
                Dim o = TryCast(oServer.IsOver(New PointF(x, y), New uiDrawOptions), T)
                If o IsNot Nothing AndAlso (sName Is Nothing OrElse o.Name = sName) Then Return o
            Next
        Next
    End Function

    ' The menu frmMain shows for an element, or for a plug-in dropped on it.
    Private Shared Function Menu(d As Designer, oElement As uiElement, Optional sDropped As String = Nothing) As uiContextMenu
        ' The plug-in is looked up only when a dropped name is given; constructing the menu with a
        ' dropped plug-in is enough for some drops to take effect at once (see the bare calls with
        ' "every").
        Dim oPlugIn = If(sDropped Is Nothing, Nothing, d.Manager.PluginManager.GetPlugIn(sDropped))
        Return New uiContextMenu(oElement, oPlugIn, oElement.ParentServer, d.Form.panFlowchart, d.Form.ttMain, Nothing)
    End Function

    ' An enabled command, from a plug-in (by name) or from the clipboard.
    Private Shared Function Item(oMenu As Menu, eMode As eUiMenuCommand, Optional sPlugIn As String = Nothing, Optional sEvent As String = Nothing, Optional bClipboard As Boolean = False) As uiMenuItem
        ' Depth-first search: a match must be an enabled leaf uiMenuItem with the same mode and
        ' clipboard flag; the plug-in filter is skipped for clipboard items or when no plug-in
        ' name is given, and the event filter compares EventClass names.
        For Each m As MenuItem In oMenu.MenuItems
            Dim u = TryCast(m, uiMenuItem)
            If m.Enabled AndAlso u IsNot Nothing AndAlso m.MenuItems.Count = 0 AndAlso u.Mode = eMode AndAlso u.FromClipboard = bClipboard _
                AndAlso (bClipboard OrElse sPlugIn Is Nothing OrElse (u.PlugIn IsNot Nothing AndAlso u.PlugIn.Name = sPlugIn)) _
                AndAlso (sEvent Is Nothing OrElse u.EventClass.Name = sEvent) Then Return u
            ' Sub-items of a disabled item are never searched; when nothing matches, the function
            ' falls through and returns Nothing.
            If m.Enabled Then u = Item(m, eMode, sPlugIn, sEvent, bClipboard)
            If u IsNot Nothing AndAlso m.Enabled Then Return u
        Next
    End Function

    Private Shared Sub SetParam(oTool As uiTool, sName As String, oValue As Object)
        Dim al As New ArrayList
        ' AppendSettings fills the list with the tool's parameter handlers; First throws when no
        ' handler has that name, so a misspelt parameter fails the test.
        oTool.AppendSettings(al)
        al.Cast(Of uiParameterHandler).First(Function(p) p.Name = sName).Value = oValue
    End Sub

    Private Shared Function Actions(oServer As uiServer) As String()
        ' Takes the name attribute of every child of every on_event element, in document order,
        ' giving a flat list of actions across all tasks.
        Return XDocument.Parse(oServer.getXML).Descendants("on_event").Elements.Select(Function(x) x.@name).ToArray
    End Function

    ' every 1s -> choose "pdf" -> on_choice "pdf" -> copy_file, through the menus.
    Private Shared Sub BuildCopyTask(d As Designer, sFrom As String, sTo As String)
        ' Dropping "every" on the server creates a task at once; the returned menu is not needed.
        Menu(d, d.Server, "every")
        SetParam(Find(Of uiTrigger)(d.Server), "Run_When", "1s")
        ' Adds an on_timer handler holding the choose action under the trigger.
        Item(Menu(d, Find(Of uiTrigger)(d.Server)), eUiMenuCommand.New_Event_Handler, "choose", "on_timer").PerformClick()
        SetParam(Find(Of uiAction)(d.Server, "choose"), "Value", "pdf")
        d.Answer = "pdf" ' on_choice takes several values and asks which one
        Item(Menu(d, Find(Of uiAction)(d.Server, "choose")), eUiMenuCommand.New_Event_Handler, "copy_file", "on_choice").PerformClick()
        SetParam(Find(Of uiAction)(d.Server, "copy_file"), "From_File", sFrom)
        SetParam(Find(Of uiAction)(d.Server, "copy_file"), "To_File", sTo)
    End Sub

    <Fact>
    Public Sub DropsFromTheToolbox()
        Using d As New Designer
            ' An action alone cannot start a task, so the server refuses it.
            Assert.False(d.Server.CanDrop(True)) ' an action is refused on the server
            ' Text dragged over the chart is no toolbox item: refused, with no error shown.
            Dim iDialogs = d.Dialogs.Count
            ' OnDragOver is protected, so reflection calls it with plain text as the drag data, as
            ' if text from another program were dragged over the chart.
            GetType(Control).GetMethod("OnDragOver", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(d.Form.panFlowchart, {New DragEventArgs(New DataObject("text"), 0, 10, 10, DragDropEffects.All, DragDropEffects.All)})
            ' A dialog raised during the drag would have been counted by the timer, so equal
            ' counts mean no error was shown.
            Assert.Equal(iDialogs, d.Dialogs.Count)
            Menu(d, d.Server, "every") ' a trigger makes a task at once
            Assert.Equal(1, d.Server.TaskCount)
            Dim oTrigger = Find(Of uiTrigger)(d.Server)
            Assert.NotNull(Item(Menu(d, oTrigger, "every"), eUiMenuCommand.Replace))
            Item(Menu(d, oTrigger, "copy_file"), eUiMenuCommand.New_Event_Handler, "copy_file", "on_timer").PerformClick()
            Dim oAction = Find(Of uiAction)(d.Server, "copy_file")
            Item(Menu(d, oAction, "delete_file"), eUiMenuCommand.Insert_Before, "delete_file").PerformClick()
            Item(Menu(d, oAction, "move_file"), eUiMenuCommand.Insert_After, "move_file").PerformClick()
            Item(Menu(d, oAction, "choose"), eUiMenuCommand.Replace, "choose").PerformClick()
            ' Trace: the handler holds [copy_file]; Insert_Before gives [delete_file, copy_file];
            ' Insert_After gives [delete_file, copy_file, move_file]; Replace then swaps copy_file
            ' for choose.
            Assert.Equal({"delete_file", "choose", "move_file"}, Actions(d.Server))
            ' Removing and replacing report that they were done.
            Assert.True(Find(Of uiAction)(d.Server, "move_file").DoRemove(True))
            oAction = Find(Of uiAction)(d.Server, "choose")
            Assert.True(oAction.DoReplace(Item(Menu(d, oAction, "move_file"), eUiMenuCommand.Replace, "move_file"), Nothing, "Action", True))
            Assert.Equal({"delete_file", "move_file"}, Actions(d.Server))
            ' Replacing the event handler itself leaves only the dropped action in it.
            Item(Menu(d, Find(Of uiEventHandler)(d.Server), "copy_file"), eUiMenuCommand.Replace, "copy_file").PerformClick()
            Assert.Equal({"copy_file"}, Actions(d.Server))
            Assert.True(d.Server.IsDirty)
            ' A task inserted before or after the selected one.
            Dim oTask = Find(Of uiTask)(d.Server)
            d.Server.InsertTask(oTask, d.Manager.PluginManager.GetPlugIn("folder_stalls"), True)
            d.Server.InsertTask(oTask, d.Manager.PluginManager.GetPlugIn("file_arrives"), False)
            ' InsertTask with True puts the new task before the given one and with False after it,
            ' hence folder_stalls, every, file_arrives.
            Assert.Equal({"folder_stalls", "every", "file_arrives"}, XDocument.Parse(d.Server.getXML).Root.Elements.Select(Function(x) x.@name))
            ' Removing a task's trigger removes its whole task, taking the count from 3 to 2.
            Assert.True(Find(Of uiTrigger)(d.Server).DoRemove(True))
            Assert.Equal(2, d.Server.TaskCount)
        End Using
    End Sub

    <Fact>
    Public Sub MenusCopyCutAndPasteTheToolsFragment()
        Using d As New Designer
            BuildCopyTask(d, "a", "b")
            Dim oTask = XDocument.Parse(d.Server.getXML).Root.Element("trigger")
            ' The last on_event is the on_choice handler, whose value comes from the answer typed
            ' into the value dialog.
            Assert.Equal("pdf", oTask.Descendants("on_event").Last.@value)
            ' Copy of the trigger, then New Task from the clipboard: an equal task.
            Item(Menu(d, Find(Of uiTrigger)(d.Server)), eUiMenuCommand.Copy).PerformClick()
            Item(Menu(d, d.Server), eUiMenuCommand.New_Task, bClipboard:=True).PerformClick()
            Assert.Equal({oTask.ToString, oTask.ToString}, XDocument.Parse(d.Server.getXML).Root.Elements.Select(Function(x) x.ToString))
            ' Cut an action and paste it as a new event handler: the same task again.
            Item(Menu(d, Find(Of uiAction)(d.Server, "copy_file")), eUiMenuCommand.Cut).PerformClick()
            Assert.Equal({"choose", "choose", "copy_file"}, Actions(d.Server))
            ' Pasting the cut action as a new on_choice handler of the first choose rebuilds the
            ' first task exactly as built; the empty plug-in name is ignored for clipboard items.
            Item(Menu(d, Find(Of uiAction)(d.Server, "choose")), eUiMenuCommand.New_Event_Handler, "", "on_choice", True).PerformClick()
            Assert.Equal(oTask.ToString, XDocument.Parse(d.Server.getXML).Root.Elements.First.ToString)
            ' Inserted after the first copy_file, the pasted action gives the first task two
            ' copy_file actions.
            Item(Menu(d, Find(Of uiAction)(d.Server, "copy_file")), eUiMenuCommand.Insert_After, bClipboard:=True).PerformClick()
            Assert.Equal({"choose", "copy_file", "copy_file", "choose", "copy_file"}, Actions(d.Server))
            ' What is not a fragment is refused with a message.
            Clipboard.SetDataObject("<task/>", True)
            Dim iDialogs = d.Dialogs.Count
            ' The clipboard command is still found enabled for this text, so the refusal comes
            ' from running it: the task count stays 2 and one dialog is recorded.
            Item(Menu(d, d.Server), eUiMenuCommand.New_Task, bClipboard:=True).PerformClick()
            Assert.Equal(2, d.Server.TaskCount)
            Assert.Equal(iDialogs + 1, d.Dialogs.Count)
            Item(Menu(d, Find(Of uiTask)(d.Server)), eUiMenuCommand.Remove).PerformClick()
            Assert.Equal(1, d.Server.TaskCount)
            ' A task whose trigger this server lacks pastes with a message; its actions still list values.
            Item(Menu(d, Find(Of uiTrigger)(d.Server)), eUiMenuCommand.Copy).PerformClick()
            ' Renaming the trigger in the copied XML yields a task whose trigger plug-in does not
            ' exist.
            Clipboard.SetDataObject(Clipboard.GetText.Replace("""every""", """gone"""), True)
            Item(Menu(d, Find(Of uiTask)(d.Server)), eUiMenuCommand.Remove).PerformClick()
            Item(Menu(d, d.Server), eUiMenuCommand.New_Task, bClipboard:=True).PerformClick()
            Dim oChoose = Find(Of uiAction)(d.Server, "choose"), alValues As ArrayList = Nothing
            oChoose.GetAllowedValues(alValues, Nothing, oChoose, 0)
            ' alValues starts as Nothing, and Assert.Empty fails on Nothing, so the call must
            ' return a list, and here that list is empty.
            Assert.Empty(alValues)
        End Using
    End Sub

    <Fact>
    Public Sub ServerMenuRunsTheDesignAndItsMessagesBlink()
        Using d As New Designer
            ' GetTempFileName creates an empty file, so the copy has a real source.
            Dim sFrom = IO.Path.GetTempFileName, sTo = sFrom & ".copy"
            BuildCopyTask(d, sFrom, sTo)
            Dim sDesign = d.Server.getXML
            Item(Menu(d, d.Server), eUiMenuCommand.Update_Server).PerformClick()
            Assert.False(d.Server.IsDirty)
            ' A clean state after Update_Server means the design was sent; reading it back must
            ' give the same XML.
            Assert.Equal(sDesign, d.Server.getXML) ' the engine's workload loads back as designed
            Dim alBlinked As New List(Of uiElement) ' the drawn copy_file blinks when its message comes
            ' Collects each element that is repainted while blinked; the handler takes its
            ' argument ByRef to match the event.
            AddHandler d.Server.gfRepaintElement, Sub(ByRef o As uiElement) If o IsNot Nothing AndAlso o.IsBlinked Then alBlinked.Add(o)
            Item(Menu(d, d.Server), eUiMenuCommand.Start_).PerformClick()
            ' Success needs both the copied file and a blink of the drawn copy_file, within Pump's
            ' 30 s, with the trigger firing every second.
            Assert.True(Pump(Function() IO.File.Exists(sTo) AndAlso alBlinked.Contains(Find(Of uiAction)(d.Server, "copy_file"))))
            Assert.Equal("Running", d.Server.LastKnowServerStatus)
            Item(Menu(d, d.Server), eUiMenuCommand.Start_).PerformClick() ' fails: already running
            Assert.Contains(d.Messages, Function(s) s.StartsWith("Err:Could not start server"))
            Item(Menu(d, d.Server), eUiMenuCommand.Stop_).PerformClick()
            Assert.True(Pump(Function() d.Server.LastKnowServerStatus = "Not Running"))
            ' Start offers to update a changed design first; Cancel starts nothing.
            Item(Menu(d, Find(Of uiTask)(d.Server)), eUiMenuCommand.Remove).PerformClick()
            Assert.Equal(0, d.Server.TaskCount)
            ' The timer now clicks Cancel on the update prompt, so Start is abandoned.
            d.Press = "Cancel"
            Item(Menu(d, d.Server), eUiMenuCommand.Start_).PerformClick()
            Assert.Equal("Not Running", d.Server.Status)
            d.Press = "Yes" ' Revert To Server undoes the local change
            Item(Menu(d, d.Server), eUiMenuCommand.Revert_To_Server).PerformClick()
            Assert.Equal(1, d.Server.TaskCount)
            IO.File.Delete(sTo) : alBlinked.Clear()
            ' Restart runs the reverted design again, shown by a new copy and a new blink.
            Item(Menu(d, d.Server), eUiMenuCommand.Restart_).PerformClick()
            Assert.True(Pump(Function() IO.File.Exists(sTo) AndAlso alBlinked.Contains(Find(Of uiAction)(d.Server, "copy_file"))))
            IO.File.Delete(sFrom) : IO.File.Delete(sTo)
        End Using
    End Sub

    <Fact>
    Public Sub ConnectionsAndTheSavedConfig()
        Using d As New Designer
            Dim dtMade As Date = Now
            ' The saved configuration sits beside the executable and is named after the host.
            Dim sConfig = IO.Path.Combine(IO.Path.GetDirectoryName(Application.ExecutablePath), Net.Dns.GetHostName & "-config.xml")
            Assert.Contains(d.Server.Name, IO.File.ReadAllText(sConfig))
            Item(Menu(d, d.Server), eUiMenuCommand.Disconnect).PerformClick()
            Assert.True(Pump(Function() d.Server.ConnectionStatus = "disconnected"))
            Pump(Function() Now > dtMade.AddSeconds(21)) ' a reconnect later than the first connect's 20 s
            Item(Menu(d, d.Server), eUiMenuCommand.Connect).PerformClick()
            Assert.True(Pump(Function() d.Server.IsConnectionValid AndAlso d.Server.ConnectionReturned), d.Server.ConnectionStatus)
            ' Exclude drops the server from the saved configuration file.
            Item(Menu(d, d.Server), eUiMenuCommand.Exclude).PerformClick()
            Assert.DoesNotContain(d.Server.Name, IO.File.ReadAllText(sConfig))
        End Using
    End Sub

    <Fact>
    Public Sub PreferencesKeepTheFontWhenTheSizeIsRefused()
        Using d As New Designer, frm As New frmConfig With {.moParent = d.Form}
            frm.Show()
            ' A size that is not a number makes Apply show exactly one dialog, which the timer
            ' dismisses; the drawing font must still be set afterwards.
            frm.txtSize.Text = "big"
            frm.cmdApply.PerformClick()
            Assert.Single(d.Dialogs)
            Assert.NotNull(ui.drawFont)
        End Using
    End Sub

End Class
