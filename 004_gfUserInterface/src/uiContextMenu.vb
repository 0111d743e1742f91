' Builds the popup for a flowchart element, or for a plug-in being dropped on the workspace, and
' fills it by asking the selected element to add its own items through CreateContextMenu. The
' AddMenuItem overloads decide, command by command, between a single uiMenuItem and a submenu of
' triggers or actions, which the server's PlugInManager fills. Each uiMenuItem sends its Click to
' On_Click. On_Click hands the item back to the DoCommand of the same selected element, so that
' element both shapes the menu and carries out its commands.
Imports gfInterface.Utils
Public Class uiContextMenu
    Inherits ContextMenu

    Public Event ShowProperties(ByVal oSelected As uiElement)

    Private moSelectedElement As uiElement 'element that was right clicked to trigger popup
    ''' <summary>
    ''' Exposed through NearestTask, which each uiMenuItem of this menu reads back through its own
    ''' NearestTask property.
    ''' </summary>
    Private moNearestTask As uiTask
    Private moDroppedPlugin As uiPlugInClass 'plugin that we are dropping on the workspace
    ''' <summary>
    ''' Supplies the PlugInManager that fills the trigger and action submenus.
    ''' </summary>
    Private moServer As uiServer
    Private moPanFlowchart As Panel
    Private moTooltip As ToolTip

    ''' <summary>
    ''' The fields are assigned before CreateContextMenu runs because the AddMenuItem and
    ''' Create*Menu methods read the dropped plug-in, the server and the selection. With no selected
    ''' element the menu starts empty.
    ''' </summary>
    Public Sub New(ByRef oSelectedElement As uiElement, ByRef oDroppedPlugin As uiPlugInClass, ByRef oServer As uiServer, ByRef oPanFlowchart As Panel, ByRef oTooltip As ToolTip, ByRef oNearestTask As uiTask)
        MyBase.New()
        moSelectedElement = oSelectedElement
        moDroppedPlugin = oDroppedPlugin
        moServer = oServer
        moPanFlowchart = oPanFlowchart
        moTooltip = oTooltip
        moNearestTask = oNearestTask
        If oSelectedElement IsNot Nothing Then
            ' A False result clears the menu, including any items the element has already added.
            If Not oSelectedElement.CreateContextMenu(Me) Then MenuItems.Clear() 'nothing to show
        End If
    End Sub


    ''' <summary>
    ''' Any other selection, including none, falls through to False.
    ''' </summary>
    Public ReadOnly Property IsTrigger() As Boolean
        Get
            If TypeOf moSelectedElement Is uiTrigger Then Return True
        End Get
    End Property

    Public ReadOnly Property NearestTask() As uiTask
        Get
            NearestTask = moNearestTask
        End Get
    End Property

    ''' <summary>
    ''' Decides which plug-in list a list command shows. A dropped plug-in counts as a trigger when
    ''' it is not an action. With nothing dropped, only a selected uiServer counts, and every other
    ''' case returns False.
    ''' </summary>
    Public ReadOnly Property IsDroppedTrigger() As Boolean
        Get
            'if dropped plugin selected then use that otherwise fall back
            If moDroppedPlugin IsNot Nothing Then
                IsDroppedTrigger = Not moDroppedPlugin.IsAction
            Else 'if an existing server
                If TypeOf moSelectedElement Is uiServer Then IsDroppedTrigger = True
            End If
        End Get

    End Property

    Public ReadOnly Property IsBeingDropped() As Boolean
        Get
            IsBeingDropped = moDroppedPlugin IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property DroppedPlugIn() As uiPlugInClass
        Get
            Return moDroppedPlugin
        End Get
    End Property

    Public Sub AddToolTip(ByRef oMenuItem As MenuItem, ByVal sTooltip As String)
        'Not show Tool-tips as the cause problem when freeze up
    End Sub

    ''' <summary>
    ''' The parent item takes its caption from GetCaption, which here is the tidied command name.
    ''' PlugInManager then adds the trigger plug-ins beneath it, and the same item is returned for
    ''' the caller to place.
    ''' </summary>
    Public Function CreateTriggersMenu(ByRef oContextMenu As ContextMenu, ByRef oEventClass As uiEventClass, ByVal oEventHandler As uiEventHandler, ByVal eUiMenuCommand As eUiMenuCommand, ByVal bTopLevel As Boolean) As uiMenuItem
        CreateTriggersMenu = New uiMenuItem(Me, Nothing, Nothing, eUiMenuCommand, eCommandSource.plugin, bTopLevel, Nothing, "")
        moServer.PlugInManager.InitializeTriggersMenu(oContextMenu, CreateTriggersMenu, oEventClass, oEventHandler, eUiMenuCommand, bTopLevel)
    End Function

    Public Function CreateActionsMenu(ByRef oContextMenu As ContextMenu, ByRef oEventClass As uiEventClass, ByVal oEventHandler As uiEventHandler, ByVal eUiMenuCommand As eUiMenuCommand, ByVal bTopLevel As Boolean) As uiMenuItem
        CreateActionsMenu = New uiMenuItem(Me, Nothing, Nothing, eUiMenuCommand, eCommandSource.plugin, bTopLevel, Nothing, "")

        ' Only these three commands get a fixed caption. New_Event_Handler, New_Task and any other
        ' command keep the tidied enum name.
        Select Case eUiMenuCommand
            Case eUiMenuCommand.Replace
                CreateActionsMenu.Text = "Replace With"
            Case eUiMenuCommand.Insert_After
                CreateActionsMenu.Text = "Insert Action After"
            Case eUiMenuCommand.Insert_Before
                CreateActionsMenu.Text = "Insert Action Before"
        End Select

        ' A trigger selected at the top level gets the triggers list here. For example, Replace on
        ' a trigger offers other triggers rather than actions.
        If IsTrigger And bTopLevel Then
            moServer.PlugInManager.InitializeTriggersMenu(oContextMenu, CreateActionsMenu, oEventClass, oEventHandler, eUiMenuCommand, bTopLevel)
        Else
            moServer.PlugInManager.InitializeActionsMenu(oContextMenu, CreateActionsMenu, oEventClass, oEventHandler, eUiMenuCommand, bTopLevel)
        End If
    End Function

    ''' <summary>
    ''' Shorthand for the full overload, with no event class or handler, placed at the top level.
    ''' </summary>
    Public Function AddMenuItem(ByVal eUiMenuCommand As eUiMenuCommand, ByVal bEnabled As Boolean) As uiMenuItem
        Return AddMenuItem(Nothing, Nothing, Nothing, eUiMenuCommand, True, bEnabled)
    End Function

    Public Function AddMenuItem(ByRef oParentMenuItem As MenuItem, ByVal eUiMenuCommand As eUiMenuCommand, ByVal bEnabled As Boolean) As uiMenuItem
        Return AddMenuItem(oParentMenuItem, Nothing, Nothing, eUiMenuCommand, True, bEnabled)
    End Function

    ''' <summary>
    ''' Adds a plain captioned item to this menu only. Unlike a uiMenuItem it is not wired to
    ''' On_Click, so its Click has to be handled by whoever adds it.
    ''' </summary>
    Public Function AddMenuItem(ByVal sCaption As String, ByVal bEnabled As Boolean) As MenuItem
        Dim oMenuItem As MenuItem
        oMenuItem = New MenuItem(sCaption)
        oMenuItem.Enabled = bEnabled
        Me.MenuItems.Add(oMenuItem)
        Return oMenuItem
    End Function

    Public Function AddMenuItem(ByRef oEventClass As uiEventClass, ByVal oEventHandler As uiEventHandler, ByVal eUiMenuCommand As eUiMenuCommand, ByVal bTopLevel As Boolean, ByVal bEnabled As Boolean) As uiMenuItem
        Return AddMenuItem(Nothing, oEventClass, oEventHandler, eUiMenuCommand, bTopLevel, bEnabled)
    End Function
    ''' <summary>
    ''' Picks the kind of item for the command, adds it under the parent item or at this menu's top,
    ''' and then sets its enabled state.
    ''' </summary>
    Public Function AddMenuItem(ByRef oParentMenuItem As MenuItem, ByRef oEventClass As uiEventClass, ByVal oEventHandler As uiEventHandler, ByVal eUiMenuCommand As eUiMenuCommand, ByVal bTopLevel As Boolean, ByVal bEnabled As Boolean) As uiMenuItem
        Dim mnuContext As uiContextMenu
        Dim oMenuItem As uiMenuItem
        ' mnuContext is a freshly declared local and so is Nothing here, which makes it take this
        ' menu.
        If mnuContext Is Nothing Then
            mnuContext = Me
        Else
            oParentMenuItem.GetContextMenu()
        End If

        ' A dropped plug-in, or a command without a list, gives one plain item; otherwise the item
        ' is a submenu. For example, Replace on a selected server with nothing dropped makes
        ' IsDroppedTrigger True, so triggers are listed. Insert_After on a selection that is
        ' neither a server nor a trigger lists actions.
        If mnuContext.IsBeingDropped OrElse Not iMenu.OptionHasList(eUiMenuCommand) Then
            oMenuItem = New uiMenuItem(Me, oEventClass, oEventHandler, eUiMenuCommand, eCommandSource.plugin, bTopLevel, Nothing, "")
        ElseIf mnuContext.IsDroppedTrigger Then
            oMenuItem = mnuContext.CreateTriggersMenu(mnuContext, oEventClass, oEventHandler, eUiMenuCommand, bTopLevel)
        Else
            oMenuItem = mnuContext.CreateActionsMenu(mnuContext, oEventClass, oEventHandler, eUiMenuCommand, bTopLevel)
        End If

        If oParentMenuItem Is Nothing Then
            MenuItems.Add(oMenuItem)
        Else
            oParentMenuItem.MenuItems.Add(oMenuItem)
        End If
        oMenuItem.Enabled = bEnabled
        AddMenuItem = oMenuItem
    End Function

    ''' <summary>
    ''' DoEvents processes pending window messages before the command runs. Any exception, including
    ''' a failed cast from a plain MenuItem, is shown through ui.PresentError instead of leaving the
    ''' handler.
    ''' </summary>
    Public Sub On_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Application.DoEvents()
            Dim oMenuItem As uiMenuItem = CType(sender, uiMenuItem)
            moSelectedElement.DoCommand(oMenuItem)
        Catch excep As Exception
            ui.PresentError(excep, "An error occurred processing a menu command.", "Please report this error to the helpdesk.")
        End Try
    End Sub


End Class
