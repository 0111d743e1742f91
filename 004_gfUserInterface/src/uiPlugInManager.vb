' Keeps the catalogue of available plugins as two sorted lists, actions and triggers, keyed by
' plugin ID, and presents it in a toolbox, in context menus and as an HTML reference page. Plugin
' XML from each server comes in through AppendPlugIns, which routes action and trigger elements to
' AddAction and AddTrigger. A plugin offered by several servers is stored once and records each
' server that supplied it. The constructor clears the toolbox and gives it a fresh image list.
' UpdateToolbox, the menu builders and WriteToHTML then read both lists, and GetGroups supplies
' their sorted group names.
Imports System.Collections
Imports ToolboxControl
Imports gfInterface

Public NotInheritable Class uiPlugInManager

    ''' <summary>
    ''' Both lists map plugin ID to uiPlugInClass and enumerate in sorted key order. That order
    ''' fixes the order of menu items, toolbox items, images and HTML sections.
    ''' </summary>
    Private mhtTriggers As Collections.SortedList
    Private mhtActions As Collections.SortedList
    Private moToolBox As ToolboxControl.Toolbox
    ''' <summary>
    ''' Raw XML strings received by the string overload of AppendPlugIns, joined end to end in call
    ''' order.
    ''' </summary>
    Private msPluginXML As String

    Public Sub New(ByRef oToolBox As Toolbox)

        moToolBox = oToolBox
        ' Clearing the toolbox and assigning a new ImageList means the image indexes that
        ' UpdateToolbox adds later start at 0.
        moToolBox.Clear()

        moToolBox.ImageList = New ImageList
        moToolBox.ImageList.ImageSize = New Size(ui.iconWidth, ui.iconHeight)

        mhtTriggers = New Collections.SortedList
        mhtActions = New Collections.SortedList

    End Sub

    Public Sub AppendPlugIns(ByVal sServer As String, ByVal sPluginsXML As String)

        Dim oPluginsDoc As New Xml.XmlDocument
        oPluginsDoc.LoadXml(sPluginsXML)
        ' The raw text is recorded only after LoadXml has parsed it, so a string that fails to
        ' parse is not kept.
        Me.msPluginXML += sPluginsXML
        Me.AppendPlugIns(sServer, oPluginsDoc)

    End Sub

    Public ReadOnly Property GetXML() As String
        Get
            Return Me.msPluginXML
        End Get
    End Property

    Public Sub AppendPlugIns(ByVal sServer As String, ByRef oPluginsDoc As Xml.XmlDocument)

        Dim oChildNode As Xml.XmlNode
        Dim oPluginsNode As Xml.XmlNode = oPluginsDoc.SelectSingleNode("plugins")
        ' DoEvents lets the form process pending messages before the loop. The document needs a
        ' top-level plugins element, or there is no node whose children can be read.
        Application.DoEvents()

        For Each oChildNode In oPluginsNode.ChildNodes

            ' Only action and trigger children are used; any other element name is skipped.
            Select Case oChildNode.Name
                Case "action"
                    Me.AddAction(sServer, oChildNode)
                Case "trigger"
                    Me.AddTrigger(sServer, oChildNode)
            End Select

        Next

    End Sub

    ''' <summary>
    ''' Detaches the server from each plugin in both lists. The entries themselves stay in the
    ''' lists, so counts, menus and the toolbox do not shrink here.
    ''' </summary>
    Public Sub RemoveServerPlugIns(ByVal sServer As String)

        Dim item As DictionaryEntry
        Dim oEnum As IDictionaryEnumerator

        'actions
        oEnum = Me.mhtActions.GetEnumerator
        Do While oEnum.MoveNext
            item = oEnum.Current
            CType(item.Value, uiPlugInClass).RemoveServer(sServer)
        Loop

        'triggers
        oEnum = Me.mhtTriggers.GetEnumerator
        Do While oEnum.MoveNext
            item = oEnum.Current
            CType(item.Value, uiPlugInClass).RemoveServer(sServer)
        Loop


    End Sub

    Public ReadOnly Property TriggersCount() As Integer
        Get
            Return mhtTriggers.Count
        End Get
    End Property

    Public ReadOnly Property ActionsCount() As Integer
        Get
            Return mhtActions.Count
        End Get
    End Property

    Public Function GetImagesList() As ImageList

        'creates a complete images list

        Dim item As DictionaryEntry
        Dim oEnum As IDictionaryEnumerator
        Dim oImageList As New ImageList

        'actions
        oEnum = Me.mhtActions.GetEnumerator
        Do While oEnum.MoveNext
            item = oEnum.Current
            oImageList.Images.Add(CType(item.Value, uiPlugInClass).Image)
        Loop

        'triggers
        oEnum = Me.mhtTriggers.GetEnumerator
        Do While oEnum.MoveNext
            item = oEnum.Current
            oImageList.Images.Add(CType(item.Value, uiPlugInClass).Image)
        Loop

        Return oImageList

    End Function

    Private Sub AddAction(ByVal sServer As String, ByRef oChildNode As Xml.XmlNode)

        Dim oAction As uiPlugInClass
        Dim sID As String = uiPlugInClass.GetPluginIDFromNode(oChildNode)

        ' A plugin already stored under this ID is reused rather than parsed again, so one entry
        ' collects every server that offers it. If Add still fails on a duplicate key, the stored
        ' entry is used and the new one is dropped.
        If Not Me.mhtActions.Contains(sID) Then
            oAction = New uiPlugInClass(oChildNode)
            Try
                'We need to check that this doesn't exist
                'already. This occurs if two servers with the same plug-in installed
                'are selected.
                Me.mhtActions.Add(sID, oAction)
            Catch ex As Exception
                oAction = CType(Me.mhtActions(sID), uiPlugInClass)
                Trace.WriteLine("Plugin " & sID & " already exists.")
            End Try
        Else
            oAction = CType(Me.mhtActions(sID), uiPlugInClass)
        End If

        ' Runs for both a new and an existing entry, so the server is recorded either way.
        oAction.AddServer(sServer)

    End Sub

    Private Sub AddTrigger(ByVal sServer As String, ByRef oChildNode As Xml.XmlNode)

        Dim oTrigger As uiPlugInClass
        Dim sID As String = uiPlugInClass.GetPluginIDFromNode(oChildNode)

        ' Same pattern as AddAction, applied to the triggers list.
        If Not mhtTriggers.Contains(sID) Then
            oTrigger = New uiPlugInClass(oChildNode)
            Try
                'We need to check that this doesn't exist
                'already. This occurs if two servers with the same plug-in installed
                'are selected.
                Me.mhtTriggers.Add(sID, oTrigger)
            Catch ex As Exception
                oTrigger = CType(Me.mhtTriggers(sID), uiPlugInClass)
                Trace.WriteLine("Plugin " & sID & " already exists.")
            End Try
        Else
            oTrigger = CType(Me.mhtTriggers(sID), uiPlugInClass)
        End If
        oTrigger.AddServer(sServer)

    End Sub

    Public Function GetPlugIn(ByVal sName As String) As uiPlugInClass

        'searches both actions
        'and triggers for the passed name

        'maka all plug-in names lower case..
        sName = sName.ToLower

        Dim oPlugIn As uiPlugInClass
        Dim oFound As uiPlugInClass

        If Me.mhtActions.ContainsKey(sName) Then
            oFound = CType(mhtActions(sName), uiPlugInClass)
        ElseIf Me.mhtTriggers.ContainsKey(sName) Then
            oFound = CType(Me.mhtTriggers(sName), uiPlugInClass)
        End If

        ' A missing ID raises an exception whose message asks the user to check the server,
        ' instead of returning Nothing.
        If oFound Is Nothing Then
            Throw New Exception("Could not find plugin " & sName & vbCrLf & _
             "Please check this plugin is available on this server.")
        Else
            oPlugIn = oFound
        End If

        Return oPlugIn

    End Function

    Public Sub InitializeTriggersMenu(ByRef oContextMenu As ContextMenu, ByRef oParentMenu As MenuItem, ByRef oEventClass As uiEventClass, ByVal oEventHandler As uiEventHandler, ByRef eMenuCommand As eUiMenuCommand, ByVal bTopLevel As Boolean)

        Call Me.InitializeContextMenu(Me.mhtTriggers, oContextMenu, oParentMenu, oEventClass, oEventHandler, eMenuCommand, bTopLevel)

    End Sub

    Public Sub InitializeActionsMenu(ByRef oContextMenu As ContextMenu, ByRef oParentMenu As MenuItem, ByRef oEventClass As uiEventClass, ByVal oEventHandler As uiEventHandler, ByRef eMenuCommand As eUiMenuCommand, ByVal bTopLevel As Boolean)

        Call Me.InitializeContextMenu(Me.mhtActions, oContextMenu, oParentMenu, oEventClass, oEventHandler, eMenuCommand, bTopLevel)

    End Sub

    Private Sub InitializeContextMenu(ByRef oPlugins As Collections.SortedList, ByRef oContextMenu As ContextMenu, ByRef oParentMenu As MenuItem, ByRef oEventClass As uiEventClass, ByRef oEventHandler As uiEventHandler, ByRef eMenuCommand As eUiMenuCommand, ByVal bTopLevel As Boolean)

        'add a fake menu for paste objects
        Dim sGroup As String
        Dim htGroupMenus As New Hashtable
        Dim oMenu As MenuItem

        ' The two paste items, one for the clipboard and one for a file, carry no plugin and come
        ' first, above the group submenus.
        oParentMenu.MenuItems.Add(New uiMenuItem(oContextMenu, oEventClass, oEventHandler, eMenuCommand, eCommandSource.clipboard, bTopLevel, Nothing, ""))
        oParentMenu.MenuItems.Add(New uiMenuItem(oContextMenu, oEventClass, oEventHandler, eMenuCommand, eCommandSource.file, bTopLevel, Nothing, ""))

        'get list of ALL groups in use
        Dim alGroups As ArrayList = Me.GetGroups(CInt(oPlugins Is mhtActions))

        'add new submenu for plugin(s)
        For Each sGroup In alGroups
            ' The groups come from GetGroups(CInt(oPlugins Is mhtActions)). VB converts True to -1
            ' and False to 0, so the actions menu gets only action groups and the triggers menu
            ' only trigger groups. Each submenu is stored under its raw group name, while its
            ' caption is tidied.
            oMenu = New MenuItem(Utils.TidyString(sGroup))
            htGroupMenus.Add(sGroup, oMenu)
            oParentMenu.MenuItems.Add(oMenu)
        Next

        Dim oPlugIn As uiPlugInClass
        Dim item As DictionaryEntry
        Dim oEnum As IDictionaryEnumerator
        Dim oItem As uiMenuItem

        'Sort actions and triggers menus alphabetically
        oEnum = oPlugins.GetEnumerator
        Do While oEnum.MoveNext
            item = CType(oEnum.Current, DictionaryEntry)
            oPlugIn = CType(item.Value, uiPlugInClass)

            'Get the appropriate submenu
            oMenu = CType(htGroupMenus.Item(oPlugIn.Group), MenuItem)
            ' Each plugin goes into the submenu of its own group, looked up by raw group name. The
            ' groups were collected from this same list, so the lookup finds a submenu, and items
            ' appear in sorted ID order.
            oItem = New uiMenuItem(oContextMenu, oEventClass, oEventHandler, eMenuCommand, eCommandSource.plugin, bTopLevel, oPlugIn, oPlugIn.Description)
            oMenu.MenuItems.Add(oItem)
        Loop

    End Sub

    Public Sub UpdateToolbox()

        ' The whole toolbox build is skipped when there is no toolbox.
        If Not Me.moToolBox Is Nothing Then

            moToolBox.SelectionColor = ui.task_box_color
            moToolBox.ItemHooverColor = ui.task_box_color

            Dim sGroup As String
            ' Called with its default argument, GetGroups returns the groups of both lists, so a
            ' tab exists for every group, in sorted order, before items are placed.
            For Each sGroup In Me.GetGroups
                moToolBox.AddTab(sGroup)
            Next

            'add triggers to tab(s)
            Dim oEnum As IDictionaryEnumerator
            Dim item As DictionaryEntry
            Dim iIndex As Integer
            Dim sName As String
            Dim sColor As System.Drawing.Color
            Dim htPlugins As Collections.SortedList
            Dim iType As Integer
            Dim oPlugIn As uiPlugInClass
            Dim iTab As Integer
            Dim sPrefix As String

            ' Pass 1 adds triggers and pass 2 adds actions, each with its own text colour and
            ' description prefix.
            For iType = 1 To 2

                If iType = 1 Then
                    'Triggers
                    htPlugins = Me.mhtTriggers
                    sColor = ui.trigger_text_color
                    sPrefix = "Trigger "
                Else
                    'Actions
                    htPlugins = Me.mhtActions
                    sColor = ui.action_text_color
                    sPrefix = "Action "
                End If

                oEnum = htPlugins.GetEnumerator
                Do While oEnum.MoveNext

                    item = CType(oEnum.Current, DictionaryEntry)
                    oPlugIn = CType(item.Value, uiPlugInClass)
                    sName = oPlugIn.Name

                    ' Plugins whose name is already in the toolbox are skipped, so calling this
                    ' again after more AppendPlugIns adds only the new plugins and their images.
                    If Not moToolBox.ContainsItem(sName) Then
                        'add to image list
                        moToolBox.ImageList.Images.Add(oPlugIn.Image)
                        ' The new image is the last one in the list, so its index is Count - 1;
                        ' with 5 images already present, it is 5.
                        iIndex = moToolBox.ImageList.Images.Count - 1
                        'add to tab in tool box
                        sGroup = oPlugIn.Group
                        iTab = moToolBox.GetTabByName(sGroup)
                        ' A tab is added here if none exists for the group.
                        If iTab = -1 Then
                            iTab = moToolBox.AddTab(sGroup)
                        End If
                        moToolBox.AddItem(Utils.TidyString(oPlugIn.Name), sName, sPrefix & " " & oPlugIn.Description, iIndex, iTab, item.Value, sColor)
                    End If

                Loop

            Next

            ' The first tab is selected after filling.
            moToolBox.SelectedTabIndex = 0

        End If

        moToolBox.Invalidate()

    End Sub

    Public Sub WriteToHTML(ByVal sDest As String, ByVal bIncludeFile As Boolean)

        ' Output files sit beside sDest: the stylesheet as global.css and the icons under
        ' images\tools, which the page references by relative path.
        Dim sPath As String = IO.Path.GetDirectoryName(sDest)

        'copy css
        Dim sCSS As String = IO.Path.GetFullPath(IO.Path.Combine(IO.Path.GetDirectoryName(Application.ExecutablePath), "norrofen.css"))
        ' The stylesheet is copied from the executable's folder only if it exists there, and it
        ' overwrites any existing global.css.
        If IO.File.Exists(sCSS) Then
            Call IO.File.Copy(sCSS, IO.Path.Combine(sPath, "global.css"), True)
        End If

        'check image folders
        sPath = IO.Path.Combine(sPath, "images")
        If Not IO.Directory.Exists(sPath) Then
            IO.Directory.CreateDirectory(sPath)
        End If
        sPath = IO.Path.Combine(sPath, "tools")
        If Not IO.Directory.Exists(sPath) Then
            IO.Directory.CreateDirectory(sPath)
        End If

        ''get dest groups
        Dim alGroups As ArrayList = Me.GetGroups
        ' The writer opens only after the folders exist, and Finally closes it even if writing a
        ' group throws.
        Dim oWriter As New IO.StreamWriter(sDest)

        Try

            'create a page for each group
            If bIncludeFile = False Then
                oWriter.WriteLine("<HTML><HEADER>")
                oWriter.WriteLine("<title>NORROFEN PlugIns List</title>")
                oWriter.WriteLine("<link href='global.css' rel='stylesheet' type='text/css'/>")
                oWriter.WriteLine("</HEADER><BODY>")
                oWriter.WriteLine("<H1>NORROFEN PlugIns List</H1>")
            End If

            Dim sGroup As String
            For Each sGroup In alGroups
                oWriter.WriteLine("<H2>" & Utils.TidyString(sGroup) & " Tools</H2>")
                oWriter.WriteLine("<P>")
                ' Within each group, triggers are written before actions.
                WriteToHTML(Me.mhtTriggers, oWriter, sGroup, sPath)
                WriteToHTML(Me.mhtActions, oWriter, sGroup, sPath)
                oWriter.WriteLine("</P>")
            Next

            If bIncludeFile = False Then
                oWriter.WriteLine("</BODY></HTML>")
            End If

        Finally
            oWriter.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Writes one table for each plugin in the list whose group equals sGroup exactly. Other
    ''' plugins are skipped, so every group call scans the whole list.
    ''' </summary>
    Private Function WriteToHTML(ByRef htPlugIns As Collections.SortedList, ByRef oWriter As IO.StreamWriter, ByVal sGroup As String, ByVal sPath As String)

        'writes all the plugins for a particular group

        Dim oEnum As IDictionaryEnumerator = htPlugIns.GetEnumerator
        Dim item As DictionaryEntry
        Dim oBm As Bitmap
        Dim oParameter As uiParameterClass
        Dim oPlugIn As uiPlugInClass
        Dim sPath_local As String
        Dim oEvent As uiEventClass
        Dim oValue As uiValueClass

        Do While oEnum.MoveNext

            item = CType(oEnum.Current, DictionaryEntry)
            oPlugIn = CType(item.Value, uiPlugInClass)

            If oPlugIn.Group = sGroup Then

                ' The non-transparent image is saved as a GIF named after the plugin, matching the
                ' relative IMG path written below.
                oBm = oPlugIn.NonTransparentImage

                'save plugin icons as gifs
                sPath_local = sPath
                sPath_local = IO.Path.Combine(sPath_local, oPlugIn.Name & ".gif")
                oBm.Save(sPath_local, System.Drawing.Imaging.ImageFormat.Gif)

                'write plugin html
                oWriter.WriteLine("<TABLE class='plugin' width=100%>")

                oWriter.WriteLine("<TR>")
                oWriter.WriteLine("<TD colspan='2'>")
                oWriter.WriteLine("<H3><I>" & Utils.TidyString(oPlugIn.Name) & "</I> " & IIf(oPlugIn.IsAction, "Action", "Trigger") & "</H3>")
                oWriter.WriteLine("</TD>")
                oWriter.WriteLine("</TR>")

                oWriter.WriteLine("<TR>")
                oWriter.WriteLine("<TD width='50px' rowspan='2' valign='top'><IMG SRC='images\tools\" & oPlugIn.Name & ".gif'></TD>")
                oWriter.WriteLine("<TD>" & oPlugIn.Description & "</TD>")
                oWriter.WriteLine("</TR>")

                oWriter.WriteLine("<TR>")

                ' The settings table lists each parameter's tidied name, description, default and
                ' units. A missing default concatenates as empty text. Without parameters, a
                ' single cell says that no settings are required.
                If oPlugIn.Parameters.Count > 0 Then

                    'if we have parameters
                    oWriter.WriteLine("<TD><B>Settings:</B><BR>")
                    oWriter.WriteLine("<TABLE class='settings'  width=100%>")
                    oWriter.WriteLine("<TH align='left'>Name</TH>")
                    oWriter.WriteLine("<TH align='left'>Description</TH>")
                    oWriter.WriteLine("<TH align='left'>Default</TH>")
                    oWriter.WriteLine("<TH align='left'>Units</TH>")
                    oWriter.WriteLine("</TR>")

                    For Each oParameter In oPlugIn.Parameters
                        oWriter.WriteLine("<TR valign='top'>")
                        oWriter.WriteLine("<TD>" & Utils.TidyString(oParameter.Name) & "</TD>")
                        oWriter.WriteLine("<TD >" & oParameter.Description & "</TD>")
                        oWriter.WriteLine("<TD>" & (oParameter.DefaultValue) & "</TD>")
                        oWriter.WriteLine("<TD>" & oParameter.Units & "</TD>")
                        oWriter.WriteLine("</TR>")
                    Next

                    oWriter.WriteLine("</TABLE></TD>")

                Else
                    oWriter.WriteLine("<TD colspan='2'>Does not require any Settings.</TD>")
                End If

                oWriter.WriteLine("</TR>")

                oWriter.WriteLine("<TR>")
                oWriter.WriteLine("<TD></TD>")

                ' The events table shows Yes or No for AllowMultiple and IsException on each
                ' event.
                If oPlugIn.Events.Count = 0 Then
                    oWriter.WriteLine("<TD >Does not raise any Events.</TD>")
                Else
                    'if raises events
                    oWriter.WriteLine("<TD ><B>Events:</B><BR>")
                    oWriter.WriteLine("<TABLE class='parameters'  width=100%>")
                    oWriter.WriteLine("<TH align='left'>Name</TH>")
                    oWriter.WriteLine("<TH align='left'>Description</TH>")
                    oWriter.WriteLine("<TH align='left'>Multiple Choice</TH>")
                    oWriter.WriteLine("<TH align='left'>Exception Handler</TH>")
                    oWriter.WriteLine("</TR>")
                    For Each oEvent In oPlugIn.Events
                        oWriter.WriteLine("<TR valign='top'>")
                        oWriter.WriteLine("<TD>" & Utils.TidyString(oEvent.Name) & "</TD>")
                        oWriter.WriteLine("<TD >" & oEvent.Description & "</TD>")
                        oWriter.WriteLine("<TD>" & IIf(oEvent.AllowMultiple, "Yes", "No") & "</TD>")
                        oWriter.WriteLine("<TD>" & IIf(oEvent.IsException, "Yes", "No") & "</TD>")
                        oWriter.WriteLine("</TR>")
                    Next
                    oWriter.WriteLine("</TABLE></TD>")
                End If

                oWriter.WriteLine("</TR>")

                oWriter.WriteLine("<TR>")
                oWriter.WriteLine("<TD></TD>")
                ' Values are listed with their names in braces. When a plugin has none, the row
                ' holds only the empty first cell.
                If oPlugIn.Values.Count <> 0 Then

                    'if there are tokens
                    oWriter.WriteLine("<TD>Values:<BR>")
                    oWriter.WriteLine("<TABLE class='parameters'  width=100%>")
                    oWriter.WriteLine("<TH align='left'>Name</TH>")
                    oWriter.WriteLine("<TH align='left'>Description</TH>")
                    oWriter.WriteLine("</TR>")

                    For Each oValue In oPlugIn.Values
                        oWriter.WriteLine("<TR valign='top'>")
                        oWriter.WriteLine("<TD>{" & oValue.Name & "}</TD>")
                        oWriter.WriteLine("<TD >" & oValue.Description & "</TD>")
                        oWriter.WriteLine("</TR>")
                    Next

                    oWriter.WriteLine("</TABLE>")
                    oWriter.WriteLine("</TD>")

                End If

                oWriter.WriteLine("</TR>")

                oWriter.WriteLine("</TABLE>")

            End If

        Loop

    End Function

    ''' <summary>
    ''' iActions selects the source lists: a value below 0 includes actions, and any value but -1
    ''' includes triggers. So -2, the default, gives both, -1 (CInt(True)) gives actions only, and 0
    ''' (CInt(False)) gives triggers only. Duplicate names are dropped with Contains, and the list
    ''' is returned sorted.
    ''' </summary>
    Private Function GetGroups(Optional ByVal iActions As Integer = -2) As ArrayList
        'return an array of groups.
        'set iActions to vbtrue to include groups from actions
        Dim alGroups As New ArrayList
        Dim item As DictionaryEntry
        Dim oEnum As IDictionaryEnumerator
        Dim sGroup As String
        If iActions < 0 Then
            oEnum = Me.mhtActions.GetEnumerator
            Do While oEnum.MoveNext
                item = CType(oEnum.Current, DictionaryEntry)
                sGroup = CType(item.Value, uiPlugInClass).Group
                If Not alGroups.Contains(sGroup) Then alGroups.Add(sGroup)
            Loop
        End If
        If iActions <> -1 Then
            oEnum = mhtTriggers.GetEnumerator
            Do While oEnum.MoveNext
                item = CType(oEnum.Current, DictionaryEntry)
                sGroup = CType(item.Value, uiPlugInClass).Group
                If Not alGroups.Contains(sGroup) Then alGroups.Add(sGroup)
            Loop
        End If
        alGroups.Sort()
        Return alGroups
    End Function

End Class
