' Main window of a flowchart editor for workflows held on servers. On load it shows a splash,
' loads settings and repeats a registration check. It then creates a uiServerConnectionManager
' bound to the toolbox and the flowchart panel and asks it to connect all servers. Mouse,
' drag-and-drop and menu handlers turn a panel point into an element: they refresh moDrawOptions
' (scroll offset and ui.scale_factor), call the manager's IsOver, and keep the result in
' moCurrHovered or moCurrSelected. Those two fields go to every paint call so full and partial
' repaints agree. Manager events come back through WithEvents handlers into the status bar, the
' newest-first log list and redraws, and closing saves settings, offers to push changes, then
' disconnects.
Option Explicit On 

Imports System.ComponentModel
Imports System.Drawing
Imports gfInterface

Public Class frmMain

    'Manages the toolbar appearance and activity.
    'Manages Move & Drag of objects
    'Zoom In / Zoom Out / Panning
    'Uses info from the server manager
    'Launches other forms
    'Contains code for Menus

#Region " Instance Variables "
    '************************************************************************
    '************************************************************************
    '********
    '******** Instance Variables
    '********
    '************************************************************************
    '************************************************************************

    Private WithEvents moServerManager As uiServerConnectionManager

    ''' <summary>
    ''' Element under the pointer at the last hover test, or Nothing over empty space.
    ''' HighlightMouseHover compares it by reference so it only repaints when this changes, and it
    ''' is passed as the hovered element to every paint.
    ''' </summary>
    Private moCurrHovered As uiElement
    ''' <summary>
    ''' Element chosen by the last click, double-click or drop. It is passed as the selected element
    ''' to every paint and decides which of the mnuServer, mnuTask and mnuTool menus are enabled.
    ''' </summary>
    Private moCurrSelected As uiElement

    Private WithEvents moContextMenuItem As MenuItem
    Private meLastMouseMoveArgs As MouseEventArgs
    ''' <summary>
    ''' Pointer position from the last hover test, in panel client coordinates before any scroll or
    ''' zoom transform.
    ''' </summary>
    Private moMousePos As PointF
    ''' <summary>
    ''' Replaced by a newly built menu on every ShowContextMenu call.
    ''' </summary>
    Private moContextMenu As uiContextMenu

    ''' <summary>
    ''' Recorded in MouseDown because the Click event only gets plain EventArgs with no button;
    ''' panFlowchart_Click reads it to decide whether to open a context menu.
    ''' </summary>
    Private meButtonClicked As MouseButtons

    ''' <summary>
    ''' Property forms are created on first use by ShowProperties and then reused for later
    ''' elements.
    ''' </summary>
    Private mfrmToolProperties As frmToolProperties
    Private mfrmServerProperties As frmServerProperties
    Private mfrmSplash As frmAbout

    ''' <summary>
    ''' Shared by every hit test and every canvas transform. Scrolling and zoom change on their own,
    ''' so UpdateDrawOptions must be called before each use or hits and drawing would use a stale
    ''' offset or scale.
    ''' </summary>
    Private moDrawOptions As uiDrawOptions = New uiDrawOptions

#End Region

#Region " New and Close "
    '************************************************************************
    '************************************************************************
    '********
    '******** New and Close
    '********
    '************************************************************************
    '************************************************************************

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    'Load we must:
    '   - create and connect the server manager
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Start-up order matters: settings are loaded and the form is disabled and shown before
        ' the registration check. The server manager is created last, so until then
        ' moServerManager is Nothing and Paint shows the welcome text instead.
        Try
            Threading.Thread.CurrentThread.Name = "MAIN Thread"
            Me.Cursor = System.Windows.Forms.Cursors.AppStarting
            ui.mainForm = Me
            mfrmSplash = New frmAbout
            mfrmSplash.DisplayAsSplash()
            Me.ShowLog(True)
            ui.LoadSettings()
            ' The form stays disabled while registration is checked and servers are contacted; it
            ' is only re-enabled once ConnectAllServers has returned.
            Me.Enabled = False
            Me.Show()

            SetStatus("Verifying registration details.")

            Dim dtExpiry As Date
            Dim eState As Registration.eRegistrationState

            'Repeat the registration check until the copy is active or unregistered
            Do
                ' Clocked and expired states show a message and then check again. Any state other
                ' than active or unregistered, including those two, makes the loop run once more,
                ' so start-up does not continue past this point until one of those two states is
                ' reported.
                eState = Registration.getRegistrationState(dtExpiry)
                Select Case eState
                    Case Registration.eRegistrationState.clocked
                        MessageBox.Show("It appears that the system clock has been set back.  Please contact technical support.")
                    Case Registration.eRegistrationState.expired
                        MessageBox.Show("This copy of NORROFEN has expired.  Please contact technical support.")
                End Select
            Loop Until eState = Registration.eRegistrationState.active Or eState = Registration.eRegistrationState.unregistered

            SetStatus("Try to establish connections to servers.")
            ' The manager is handed the form, the toolbox and the flowchart panel. This is the
            ' only place it is created, which is why Paint, Report and the timer test it for
            ' Nothing.
            moServerManager = New uiServerConnectionManager(Me, Toolbox, panFlowchart)
            moServerManager.ConnectAllServers()

            SetStatus("Waiting for servers to respond.")
            Me.Cursor = System.Windows.Forms.Cursors.Default
            Me.Enabled = True
        Catch oEX As Exception
            ui.PresentError(oEX, "An Error occured during start up.", "Please check that NORROFEN is installed correctly, and that the work and config files are not corrupt.")
        End Try
    End Sub

    ''' <summary>
    ''' Settings are saved before the dirty prompt, so they are kept even if the user then cancels
    ''' the close.
    ''' </summary>
    Private Sub frmMain_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Try
            SetStatus("Saving settings")
            ui.SaveSettings()
            SetStatus("Closing")

            ' Only when the manager reports unsent changes: Yes pushes them to the servers, No
            ' closes without sending them, and Cancel stops the close.
            If Me.moServerManager.IsDirty Then
                Select Case MessageBox.Show("Some tasks have changed.  Would you like to update the server(s) before closing?", "Tasks Changed", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
                    Case DialogResult.Yes
                        moServerManager.UpdateAllServers()
                    Case DialogResult.No
                        'Don't save (the local version will become the server version)
                    Case DialogResult.Cancel
                        ' Cancelling returns before DisconnectAllServers, so the server
                        ' connections stay open while the form stays up.
                        e.Cancel = True
                        SetStatus("")
                        Exit Sub
                End Select
            End If

            SetStatus("Closing Server Connection")
            ' Disconnecting is the last step of closing, after any update the user chose.
            moServerManager.DisconnectAllServers()
        Catch oEX As Exception
            ui.PresentError(oEX, "An error occured while closing.", "")
        End Try
    End Sub

#End Region

#Region " Workflow Events "
    '************************************************************************
    '************************************************************************
    '********
    '******** Workflow Signals()
    '********
    '************************************************************************
    '************************************************************************

#End Region

#Region " Callbacks & Events "
    '************************************************************************
    '************************************************************************
    '********
    '******** Callbacks & Events
    '********
    '************************************************************************
    '************************************************************************

#End Region

#Region " Functions and Procedures "
    '************************************************************************
    '************************************************************************
    '********
    '******** Functions & Procedures
    '********
    '************************************************************************
    '************************************************************************

    Public Sub RedrawWorkflows(ByVal bRecalculate As Boolean)
        ' The manager lays out all workflows again on every call. The size it returns becomes the
        ' scroll extent so the scrollbars match the new layout, and Invalidate queues a full
        ' Paint.
        panFlowchart.AutoScrollMinSize = moServerManager.CalculatePositions
        panFlowchart.Invalidate()
    End Sub

    '
    'Appends the configuration to a report
    '
    Public Function Report(ByRef sbReport As System.Text.StringBuilder) As String
        ' Writes into the caller's builder; when no manager exists yet only a note saying so is
        ' appended.
        If moServerManager Is Nothing Then
            sbReport.Append("Server Manager was nothing")
        Else
            moServerManager.Report(sbReport)
        End If
    End Function

    '
    'Sets the text in the status bar.
    '
    Private Sub SetStatus(ByVal sText As String)
        StatusBar.Panels(0).Text = sText
    End Sub

    Private Sub UpdateDrawOptions()
        With moDrawOptions
            ' AutoScrollPosition is negative once the panel is scrolled, e.g. scrolled 120 pixels
            ' down gives ptOffset.Y = -120, which shifts drawing and hit tests upward by that
            ' amount.
            .ptOffset = Me.panFlowchart.AutoScrollPosition
            ' Zoom is uniform, so both axes take the same global ui.scale_factor.
            .ptScale.X = ui.scale_factor
            .ptScale.Y = ui.scale_factor
        End With
    End Sub
    '
    'Checks to see if the mouse is over anything before it moves on.
    '
    Private Function HighlightMouseHover(ByVal xPos As Integer, ByVal yPos As Integer) As uiElement
        ' xPos and yPos are panel client coordinates; IsOver receives moDrawOptions so it can
        ' allow for the scroll offset and zoom itself.
        moMousePos = New PointF(xPos, yPos)
        Dim oNewHover As uiElement
        Dim oCanvas As Graphics
        Dim sTip As String

        UpdateDrawOptions()
        oNewHover = moServerManager.IsOver(moMousePos, moDrawOptions)

        ' A pointer still over the same element (or still over nothing) causes no repaint and
        ' leaves the tooltip alone, which keeps every mouse move from redrawing.
        If moCurrHovered Is oNewHover Then
            'do nothing
        Else
            ' The tooltip is cleared on any change of hover, including moving onto empty space.
            ttMain.SetToolTip(panFlowchart, "")

            ' The first test always holds here; the second skips the work when the new hover is
            ' the selected element. In that case moCurrHovered is not updated. Example: hover A,
            ' then move onto selected S, and nothing is repainted while moCurrHovered stays A.
            ' Moving on to empty space then compares A with Nothing and de-highlights A.
            If Not (moCurrHovered Is oNewHover) AndAlso Not ((oNewHover Is moCurrSelected) And Not (oNewHover Is Nothing)) Then
                'change in hover 
                oCanvas = panFlowchart.CreateGraphics()
                ScaleTransform(oCanvas)
                ' The old hover is repainted with Nothing as the hovered element to remove its
                ' highlight, but not when it is the selected element, whose selection look must
                ' stay.
                If Not (moCurrHovered Is Nothing OrElse moCurrHovered Is moCurrSelected) Then
                    'carefully de-highlight the current element because it may have been interupted by the selection layer
                    Me.UpdateHighlights(oCanvas, moCurrHovered, moCurrSelected, Nothing)
                End If
                moCurrHovered = oNewHover
                If Not oNewHover Is Nothing Then
                    ' The new element is painted as both base and hovered, keeping the current
                    ' selection state.
                    Me.UpdateHighlights(oCanvas, oNewHover, moCurrSelected, moCurrHovered)
                    sTip = moCurrHovered.Label
                    ' The tooltip is the label, plus the comment on a second line when the comment
                    ' is not empty.
                    If oNewHover.Comment.Length > 0 Then sTip &= vbNewLine & moCurrHovered.Comment
                    ttMain.SetToolTip(panFlowchart, sTip)
                End If
            End If
        End If

        ' The element found is returned whether or not anything was repainted, so the drag
        ' handlers can use it as the drop target.
        Return oNewHover
    End Function

    ''' <summary>
    ''' Paints the parent server's foreground, then the parent task's foreground, then the element
    ''' itself, so the element ends up on top of its containers. Either parent may be Nothing and is
    ''' then skipped. Reversing the order would let a parent's foreground cover the element's new
    ''' highlight.
    ''' </summary>
    Private Sub UpdateHighlights(ByRef oCanvas As Graphics, ByRef oBaseElement As uiElement, ByVal oSelected As uiElement, ByVal oHovered As uiElement)
        If oBaseElement Is Nothing Then Exit Sub

        If Not oBaseElement.ParentServer Is Nothing Then
            oBaseElement.ParentServer.PaintElementForeground(oCanvas, oSelected, oHovered)
        End If
        If Not oBaseElement.ParentTask Is Nothing Then
            oBaseElement.ParentTask.PaintElementForeground(oCanvas, oSelected, oHovered)
        End If

        oBaseElement.PaintElement(oCanvas, oSelected, oHovered)

    End Sub

    ''' <summary>
    ''' GDI+ prepends each transform by default, so the scale takes effect before the translation: a
    ''' drawing point p ends up at p × scale + offset. Example: scale 1.5 with offset (0, -120)
    ''' draws an element at (100, 200) at (150, 180).
    ''' </summary>
    Private Sub ScaleTransform(ByVal oCanvas As Graphics)
        UpdateDrawOptions()
        With moDrawOptions
            oCanvas.TranslateTransform(.ptOffset.X, .ptOffset.Y)
            oCanvas.ScaleTransform(.ptScale.X, .ptScale.Y)
        End With
    End Sub

    '
    'Shows the context menu
    '
    Private Sub ShowContextMenu(ByRef oCurrSelection As uiElement, ByRef oNearestTask As uiTask, ByVal oPlugIn As uiPlugInClass)
        ' Nothing happens when there is no element, so a right-click on empty space opens no menu.
        If Not oCurrSelection Is Nothing Then
            'Need to work out the most appropriate menu to show.
            moContextMenu = Nothing
            ' oPlugIn is Nothing except after a toolbox drop. oNearestTask comes from the
            ' manager's GetNearestTask on clicks and drops, and is Nothing from the ToolStrip
            ' menus.
            moContextMenu = New uiContextMenu(oCurrSelection, oPlugIn, oCurrSelection.ParentServer, Me.panFlowchart, Me.ttMain, oNearestTask)
            Dim ptItem As Point
            ' Uses the live cursor position rather than an event point, converted to panel client
            ' coordinates.
            ptItem = Me.panFlowchart.PointToClient(System.Windows.Forms.Control.MousePosition)
            'if the mouse is outside the display area, show the menu at the top of the panel
            Dim rDisplayRange As Rectangle = panFlowchart.DisplayRectangle()
            ' When the cursor is outside the panel's display rectangle, only Y is moved to
            ' panFlowchart.Top and X is kept.
            If Not rDisplayRange.Contains(ptItem) Then ptItem.Y = panFlowchart.Top

            moContextMenu.Show(panFlowchart, ptItem)
        End If
    End Sub

    '
    'Selects an element on the screen
    '
    Private Function SelectElement(ByVal oNewSelection As Object) As Object
        ' The canvas is transformed like Paint so highlight changes line up with the full drawing.
        Dim oCanvas As Graphics
        oCanvas = Me.panFlowchart.CreateGraphics
        ScaleTransform(oCanvas)

        ' The old selection is repainted with Nothing as the selected element to remove its
        ' selection look, while keeping any hover highlight.
        If Not moCurrSelected Is Nothing Then
            UpdateHighlights(oCanvas, moCurrSelected, Nothing, moCurrHovered)
        End If
        moCurrSelected = oNewSelection
        ' ShowMenuOptions and the selected repaint run only when the new selection is not Nothing.
        If Not moCurrSelected Is Nothing Then
            Me.ShowMenuOptions()
            UpdateHighlights(oCanvas, moCurrSelected, moCurrSelected, moCurrHovered)
        End If
    End Function

    Private Sub ShowMenuOptions()
        ' Each deeper element type enables one more menu: a server enables only mnuServer, a task
        ' or event handler adds mnuTask, and a tool enables all three. Any other type disables all
        ' three.
        If TypeOf moCurrSelected Is uiServer Then
            mnuServer.Enabled = True
            mnuTask.Enabled = False
            mnuTool.Enabled = False
        ElseIf TypeOf moCurrSelected Is uiTask Or TypeOf moCurrSelected Is uiEventHandler Then
            mnuServer.Enabled = True
            mnuTask.Enabled = True
            mnuTool.Enabled = False
        ElseIf TypeOf moCurrSelected Is uiTool Then
            mnuServer.Enabled = True
            mnuTask.Enabled = True
            mnuTool.Enabled = True
        Else
            mnuServer.Enabled = False
            mnuTask.Enabled = False
            mnuTool.Enabled = False
        End If
    End Sub

    Private Sub ShowLog(ByVal bShow As Boolean)
        If bShow Then
            ' The panel's height is set from the log list's position. Example: with lstInfo at Top
            ' 400 and Height 150, showing gives a panel height of 390 (10 pixels clear of the
            ' list), and hiding gives 550, so the panel reaches the list's bottom edge.
            panFlowchart.Height = lstInfo.Top - 10
        Else
            panFlowchart.Height = lstInfo.Top + lstInfo.Height
        End If
        lstInfo.Visible = bShow
        ' Keeps the menu check mark in step with the log's visibility; mnuShowEventLog_Click
        ' relies on this to toggle.
        mnuShowEventLog.Checked = bShow
    End Sub

    ''' <summary>
    ''' Servers open in the server property form and every other element type opens in the tool
    ''' property form. Each form is created once with this form as Owner and then reused for later
    ''' elements.
    ''' </summary>
    Public Sub ShowProperties(ByRef oElement As uiElement)
        Me.Cursor = Cursors.WaitCursor
        If TypeOf oElement Is uiServer Then
            If mfrmServerProperties Is Nothing Then
                'Create property form.
                mfrmServerProperties = New frmServerProperties
                mfrmServerProperties.Owner = Me
            End If
            mfrmServerProperties.Cursor = Cursors.WaitCursor
            'display the form.
            mfrmServerProperties.DisplayElement(oElement)
        Else
            If mfrmToolProperties Is Nothing Then
                'Create property form.
                mfrmToolProperties = New frmToolProperties
                mfrmToolProperties.Owner = Me
            End If
            mfrmToolProperties.Cursor = Cursors.WaitCursor
            'display the form.
            mfrmToolProperties.DisplayElement(oElement)
        End If
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Opens the about box modally, owned by this form.
    ''' </summary>
    Private Sub ShowAbout(ByVal bAsSplash As Boolean)
        Try
            Dim frmAbout As New frmAbout()
            frmAbout.ShowDialog(Me)
        Catch oEX As Exception
            ui.PresentError(oEX, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' The current scroll extent is divided by the old scale to get the unzoomed size and
    ''' multiplied by the new one. Example: an extent of 1200×900 at scale 1.5 with delta 0.1 gives
    ''' a base of 800×600 and a new extent of 1280×960 at 1.6.
    ''' </summary>
    Private Sub Zoom(ByVal sngDelta As Single)
        Dim sngWidth, sngHeight As Single
        Dim sSize As Size
        With panFlowchart.AutoScrollMinSize()
            sngWidth = .Width / ui.scale_factor
            sngHeight = .Height / ui.scale_factor
        End With
        sSize = New Size(CType(sngWidth, Integer), CType(sngHeight, Integer))
        ui.scale_factor = ui.scale_factor + sngDelta
        panFlowchart.AutoScrollMinSize() = New Size(CType(sSize.Width * ui.scale_factor, Integer), CType(sSize.Height * ui.scale_factor, Integer))

        ' The draw options are refreshed before the full repaint so hit tests after a zoom use the
        ' new scale.
        Me.UpdateDrawOptions()
        panFlowchart.Invalidate()
    End Sub

#End Region

#Region " Mouse & Click Events "
    '************************************************************************
    '************************************************************************
    '********
    '******** Mouse, DragDrop Events
    '********
    '************************************************************************
    '************************************************************************

    '
    'First paint
    '
    Private Sub panFlowchart_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles panFlowchart.Paint
        Try
            ' Before start-up has created the manager, a welcome message is drawn untransformed at
            ' fixed positions.
            If moServerManager Is Nothing Then
                With e.Graphics
                    .DrawString("Welcome to NORROFEN", ui.drawFontBold, Brushes.Black, 150, 50)
                    .DrawString("First connect to a server.", ui.drawFont, Brushes.Blue, New RectangleF(50, 100, 500, 400))
                End With
            Else
                ' The transform must be applied before the manager paints, because the manager
                ' draws in unscrolled, unzoomed coordinates.
                ScaleTransform(e.Graphics)

                moServerManager.Paint(e.Graphics, moCurrSelected, moCurrHovered)
            End If
        Catch oEX As Exception
            ui.PresentError(oEX, "", "")
        End Try
    End Sub

    '
    'Moving mouse
    '
    Private Sub panFlowchart_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles panFlowchart.MouseMove
        Try
            ' Every pointer move runs the hover test, which repaints only when the hovered element
            ' changes.
            HighlightMouseHover(e.X, e.Y)
        Catch oEX As Exception
            ui.PresentError(oEX, "", "")
        End Try
    End Sub

    '
    'Mouse select something
    '
    Private Sub panFlowchart_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles panFlowchart.Click
        Dim oSelection As Object
        Dim ptItem As PointF
        Try
            ' Click carries no position, so the live cursor position is converted to panel
            ' coordinates.
            ptItem = Utils.PointToPointF(panFlowchart.PointToClient(System.Windows.Forms.Control.MousePosition))
            Me.UpdateDrawOptions()
            oSelection = moServerManager.IsOver(ptItem, moDrawOptions)

            ' Whatever is under the pointer becomes the selection, including Nothing on empty
            ' space.
            SelectElement(oSelection)
            ' meButtonClicked was stored by MouseDown, which fires before Click for the same
            ' press.
            If meButtonClicked = MouseButtons.Right Then
                Me.ShowContextMenu(moCurrSelected, moServerManager.GetNearestTask(ptItem, moDrawOptions), Nothing)
            End If
        Catch oEX As Exception
            ui.PresentError(oEX, "", "")
        End Try
    End Sub
    Private Sub panFlowchart_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles panFlowchart.MouseDown
        Try
            meButtonClicked = e.Button
        Catch oEX As Exception
            ui.PresentError(oEX, "", "")
        End Try
    End Sub

    '
    'Receiving something from the toolbox
    '
    Private Sub panFlowchart_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles panFlowchart.DragEnter
        Try
            ' Only a toolbox payload is accepted at all; anything else leaves the effect at its
            ' default, so it cannot be dropped.
            If e.Data.GetDataPresent(GetType(ToolboxControl.ToolBoxEventArgs)) Then
                e.Effect = DragDropEffects.All
            Else
                'Rejected as a non-valid data source
            End If
        Catch oEX As Exception
            ui.PresentError(oEX, "", "")
        End Try
    End Sub
    '
    'Check to see if we can drop on this server
    '
    Private Sub panFlowchart_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles panFlowchart.DragOver
        Try
            Dim ptItem As Point
            Dim oElement As uiElement

            ' Drag event coordinates are screen coordinates and must be converted before
            ' hit-testing.
            ptItem = panFlowchart.PointToClient(New Point(e.X, e.Y))
            Dim oData As ToolboxControl.ToolBoxEventArgs = CType(e.Data.GetData(GetType(ToolboxControl.ToolBoxEventArgs)), ToolboxControl.ToolBoxEventArgs)
            ' A drop is refused unless allowed below. Over empty space only trigger plug-ins may
            ' be dropped, and over an element that element's CanDrop decides, given whether the
            ' plug-in is an action. The hover test also highlights the target while dragging.
            e.Effect = DragDropEffects.None
            If Not (oData Is Nothing) AndAlso Not (oData.ObjectReference Is Nothing) AndAlso (TypeOf oData.ObjectReference Is uiPlugInClass) Then
                Dim oPlugIn As uiPlugInClass = CType(oData.ObjectReference, uiPlugInClass)
                oElement = HighlightMouseHover(ptItem.X, ptItem.Y)
                If oElement Is Nothing Then
                    'Can we drop a trigger here?  If so, allow the drop.
                    If oPlugIn.IsTrigger Then
                        e.Effect = DragDropEffects.All
                    End If
                Else
                    If oElement.CanDrop(oPlugIn.IsAction) Then e.Effect = DragDropEffects.All
                End If
            End If
        Catch oEX As Exception
            ui.PresentError(oEX, "", "")
        End Try
    End Sub
    '
    'Dropping something somewhere.
    '
    Private Sub panFlowchart_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles panFlowchart.DragDrop
        Dim ptItem As PointF
        Dim oElement As uiElement
        Try
            ptItem = Utils.PointToPointF(Me.panFlowchart.PointToClient(New Point(e.X, e.Y)))
            Dim oData As ToolboxControl.ToolBoxEventArgs = CType(e.Data.GetData(GetType(ToolboxControl.ToolBoxEventArgs)), ToolboxControl.ToolBoxEventArgs)
            ' A drop goes further only when it lands on an element. The element is selected first
            ' so the context menu is built around it.
            If Not (oData.ObjectReference Is Nothing) AndAlso (TypeOf oData.ObjectReference Is uiPlugInClass) Then
                Dim oPlugIn As uiPlugInClass = CType(oData.ObjectReference, uiPlugInClass)
                oElement = HighlightMouseHover(CType(ptItem.X, Integer), CType(ptItem.Y, Integer))
                If Not oElement Is Nothing Then
                    SelectElement(oElement)

                    If oElement.CanDrop(oPlugIn.IsAction) Then
                        Me.UpdateDrawOptions()
                        ' The plug-in is passed on so the context menu can offer to add it at the
                        ' drop point.
                        Me.ShowContextMenu(moCurrSelected, moServerManager.GetNearestTask(ptItem, moDrawOptions), oPlugIn)
                    End If
                End If
            End If
        Catch oEX As Exception
            ui.PresentError(oEX, "", "")
        End Try
    End Sub

    '
    'Double Click
    '
    Private Sub panFlowchart_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles panFlowchart.DoubleClick
        Dim oSelection As Object
        Dim ptItem As PointF
        Try
            ' Like Click, the live cursor position is used because the event carries none.
            ptItem = Utils.PointToPointF(panFlowchart.PointToClient(System.Windows.Forms.Control.MousePosition))
            Me.UpdateDrawOptions()
            oSelection = moServerManager.IsOver(ptItem, moDrawOptions)
            If Not oSelection Is Nothing Then
                SelectElement(oSelection)
                ' When IsOver's result is of type uiServerConnectionManager only the selection
                ' changes; any other element opens its property form.
                If Not (TypeOf oSelection Is uiServerConnectionManager) Then Me.ShowProperties(oSelection)
            End If
        Catch oEX As Exception
            ui.PresentError(oEX, "", "")
        End Try
    End Sub

#End Region

#Region " Menu Events "
    '************************************************************************
    '************************************************************************
    '********
    '******** Menu Events
    '********
    '************************************************************************
    '************************************************************************

    Private Sub mnuEditPreferences_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuEditPreferences.Click
        Try
            ' The preferences dialog is given a reference to this form and shown modally.
            Dim frmConfig As New frmConfig()
            frmConfig.moParent = Me
            frmConfig.ShowDialog()
        Catch oEX As Exception
            ui.PresentError(oEX, "", "")
        End Try
    End Sub

    Private Sub mnuSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSave.Click
        Try
            ' Pushes local workflow changes to all servers, then repaints everything.
            moServerManager.UpdateAllServers()
            panFlowchart.Invalidate()
        Catch oEX As Exception
            ui.PresentError(oEX, "", "")
        End Try
    End Sub

    Private Sub mnuStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            moServerManager.StopAllServers()
        Catch oEX As Exception
            ui.PresentError(oEX, "", "")
        End Try
    End Sub

    Private Sub mnuStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            ' When there are unsent changes: Yes sends them first, No replaces the local workflow
            ' with the servers' copy, and Cancel returns without starting anything.
            If moServerManager.IsDirty Then
                Select Case MessageBox.Show("The workflow has changed.  Would you like to update the server before starting?", "Workflow Changed", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
                    Case DialogResult.Yes
                        moServerManager.UpdateAllServers()
                    Case DialogResult.No
                        moServerManager.RevertToServerWorkload()
                    Case DialogResult.Cancel
                        Exit Sub
                End Select
            End If
            moServerManager.StartAllServers()
        Catch oEX As Exception
            ui.PresentError(oEX, "", "")
        End Try
    End Sub

    Private Sub mnuRestart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
        Catch oEX As Exception
            ui.PresentError(oEX, "", "")
        End Try
    End Sub

    '
    'Help Menu
    '
    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click
        ' Closing runs frmMain_Closing, which saves the settings and disconnects the servers.
        Me.Close()
    End Sub

    Private Sub mnuHelpToolbox_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpToolbox.Click
        Try
            ' The plug-in help page is written afresh into a docs folder beside the executable
            ' each time, then opened with the shell's default handler.
            Dim sPath As String = IO.Path.Combine(IO.Path.GetFullPath(IO.Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath)), "docs", "plugins.htm")

            moServerManager.PluginManager.WriteToHTML(sPath, False)
            System.Diagnostics.Process.Start(sPath)
        Catch oEX As Exception
            ui.PresentError(oEX, "", "")
        End Try
    End Sub

    Private Sub mnuHelpManual_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpManual.Click
        Try
            Dim sPath As String = IO.Path.Combine(IO.Path.GetFullPath(IO.Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath)), "docs", "NORROFEN User Guide.pdf")

            ' The manual is opened only if it exists in the docs folder beside the executable;
            ' otherwise the user is told to reinstall.
            If IO.File.Exists(sPath) Then
                System.Diagnostics.Process.Start(sPath)
            Else
                MsgBox("Cannot find the NORROFEN manual.  Please re-install the software.")
            End If

        Catch oEX As Exception
            ui.PresentError(oEX, "", "")
        End Try
    End Sub

    Private Sub mnuHelpSolutions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpSolutions.Click
        Try
            ' The web and mail help items hand a fixed address to the shell, which opens it in the
            ' default browser or mail program.
            System.Diagnostics.Process.Start("http://www.belvetia.example/Solutions.htm")
        Catch oEX As Exception
            ui.PresentError(oEX, "", "")
        End Try
    End Sub

    Private Sub mnuHelpSupport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpSupport.Click
        Try
            System.Diagnostics.Process.Start("mailto:helpdesk@BelveTia.example")
        Catch oEX As Exception
            ui.PresentError(oEX, "", "")
        End Try
    End Sub

    Private Sub mnuHelpWebsite_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpWebsite.Click
        Try
            System.Diagnostics.Process.Start("http://www.BelveTia.example")
        Catch oEX As Exception
            ui.PresentError(oEX, "", "")
        End Try
    End Sub

    Private Sub mnuHelpEnhancements_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpEnhancements.Click
        Try
            System.Diagnostics.Process.Start("http://www.belvetia.example/Enhancements.htm")
        Catch oEX As Exception
            ui.PresentError(oEX, "", "")
        End Try
    End Sub

    Private Sub mnuAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAbout.Click
        Try
            ShowAbout(False)
        Catch oEX As Exception
            ui.PresentError(oEX, "", "")
        End Try
    End Sub

    Private Sub mnuShowEventHandlers_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuShowEventHandlers.Click
        Try
            ' The menu check mark is the source of truth: it is flipped, copied into the global
            ' flag, and the panel is repainted.
            mnuShowEventHandlers.Checked = Not mnuShowEventHandlers.Checked
            ui.draw_eventhandlers = mnuShowEventHandlers.Checked
            panFlowchart.Invalidate()
        Catch oEX As Exception
            ui.PresentError(oEX, "", "")
        End Try
    End Sub

    Private Sub mnuShowEventLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuShowEventLog.Click
        Try
            ' Shows the log when it is hidden and hides it when it is shown; ShowLog updates the
            ' check mark itself.
            ShowLog(Not (mnuShowEventLog.Checked))
        Catch oEX As Exception
            ui.PresentError(oEX, "", "")
        End Try
    End Sub

    '
    'Zoom menus
    '
    Private Sub mnuZoomIN_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuZoomIN.Click
        Try
            ' The bound is checked before the step, so zoom can end up to one step past it; e.g.
            ' zooming out from 0.55 is allowed and gives 0.45.
            If ui.scale_factor < 10 Then Me.Zoom(0.1)
        Catch oEX As Exception
            ui.PresentError(oEX, "", "")
        End Try
    End Sub

    Private Sub mnuZoomOut_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuZoomOut.Click
        Try
            If ui.scale_factor > 0.5 Then Me.Zoom(-0.1)
        Catch oEX As Exception
            ui.PresentError(oEX, "", "")
        End Try
    End Sub

#End Region

#Region " Timer: Blinker, Periodic Server Status "
    '************************************************************************
    '************************************************************************
    '********
    '******** Timer:  Blinker, and Periodic Server Status
    '********
    '************************************************************************
    '************************************************************************

    Private Sub timBlinker_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timBlinker.Tick
        Try
            ' Blinking is skipped until start-up has created the manager.
            If moServerManager IsNot Nothing Then moServerManager.Blink(panFlowchart)
        Catch oEX As Exception
            ui.PresentError(oEX, "", "")
        End Try
    End Sub


#End Region

#Region " Server Interface Events "
    '************************************************************************
    '************************************************************************
    '********
    '******** Server Interface Events
    '********
    '************************************************************************
    '************************************************************************

    Private Sub moServerManager_gfStatusMessage(ByVal sText As String) Handles moServerManager.gfStatusMessage
        SetStatus(sText)
    End Sub

    ''' <summary>
    ''' Entry stored in the log list: the text is drawn and shown as a tooltip, and the message code
    ''' chooses its color in lstInfo_DrawItem.
    ''' </summary>
    Private Class LogItem
        Public Text As String
        Public MessageCode As egfMessageCodes
        Public Sub New(ByVal sText As String, ByVal eMessageCode As egfMessageCodes)
            Text = sText
            MessageCode = eMessageCode
        End Sub
    End Class

    Private Sub moServerManager_gfMessage(ByVal sText As String, ByVal eMessageCode As egfMessageCodes) Handles moServerManager.gfMessage
        Try
            LogMessage(sText, eMessageCode)
        Catch oEX As Exception
            ui.PresentError(oEX, "", "")
        End Try
    End Sub

    Private Sub LogMessage(ByVal sText As String, ByVal eMessageCode As egfMessageCodes)
        ' Inserting at index 0 keeps the newest message at the top of the log.
        lstInfo.Items.Insert(0, New LogItem(sText, eMessageCode))
    End Sub

    Private Sub moServerManager_gfRepaintElement(ByRef oElement As uiElement) Handles moServerManager.gfRepaintElement
        Try
            ' Nothing means the whole layout should be rebuilt and repainted. Otherwise only that
            ' element is painted straight onto the panel with the usual transform, without
            ' repainting its parent server's or task's foreground as UpdateHighlights does.
            If oElement Is Nothing Then
                RedrawWorkflows(True)
            Else
                'refresh a specific element(s)
                Dim oCanvas As Graphics
                oCanvas = panFlowchart.CreateGraphics
                ScaleTransform(oCanvas)
                oElement.PaintElement(oCanvas, moCurrSelected, moCurrHovered)
            End If
        Catch oEX As Exception
            ui.PresentError(oEX, "", "")
        End Try
    End Sub

    Private Sub moServerManager_gfServerStateChanged(ByVal sServer As String, ByVal eState As server_states) Handles moServerManager.gfServerStateChanged
        Dim bSave As Boolean
        Try
            bSave = False
            ' Every state except tasks_changed goes into the log as information, worded from the
            ' enum name, e.g. "Server X started.".
            If Not eState = server_states.tasks_changed Then Me.moServerManager_gfMessage("Server " & sServer & " " & Utils.GetEnumName(eState) & ".", egfMessageCodes.Information)

            Select Case eState
                Case server_states.stopped, server_states.started
                    ' After a start or stop the log is shown while any server is running and
                    ' hidden once all have stopped.
                    ShowLog(Not moServerManager.AllStopped)
                Case server_states.connected, server_states.disconnected, server_states.tasks_changed
                    bSave = True
            End Select
            ' Every state change, logged or not, triggers a full relayout and repaint.
            RedrawWorkflows(True)
        Catch oEX As Exception
            ui.PresentError(oEX, "", "")
        End Try
    End Sub

    Private Sub mnuSaveDesigner_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSaveDesigner.Click
        Try
            ' Asks the manager to save its configuration; does nothing before start-up has created
            ' it.
            If Not moServerManager Is Nothing Then moServerManager.SaveConfig()
        Catch oEX As Exception
            ui.PresentError(oEX, "", "")
        End Try
    End Sub

#End Region

#Region " ToolStrip Menus "
    '************************************************************************
    '************************************************************************
    '********
    '******** ToolStrip Menus
    '********
    '************************************************************************
    '************************************************************************

    Private Sub mnuServer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuServer.Click
        ' Opens the context menu for the selected element's parent server, with no nearest task
        ' and no plug-in.
        ShowContextMenu(moCurrSelected.ParentServer, Nothing, Nothing)
    End Sub

    Private Sub mnuTask_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuTask.Click
        ' Opens the context menu for the selected element's parent task.
        ShowContextMenu(moCurrSelected.ParentTask, Nothing, Nothing)
    End Sub

    Private Sub mnuTool_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuTool.Click
        Me.ShowContextMenu(moCurrSelected, Nothing, Nothing)
    End Sub

    Private Sub mnuConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuConnect.Click
        moServerManager.DoCommand(Nothing)
    End Sub

#End Region

#Region " Log Window "
    '************************************************************************
    '************************************************************************
    '********
    '******** Log Window
    '********
    '************************************************************************
    '************************************************************************

    '
    'Colors each item in the listbox according to the type of message
    '
    Private Sub lstInfo_DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs) Handles lstInfo.DrawItem
        ' The log list is owner-drawn: the background is painted first, then the text in a color
        ' chosen by the item's message code.
        Dim bForeColor As Boolean = False
        Try
            Dim oBrush As System.Drawing.Brush
            e.DrawBackground()
            Dim sText As String = ""

            ' An index of -1 means there is no item to draw, so only the background is painted.
            If e.Index > -1 Then
                Dim oItem As LogItem
                If e.Index < lstInfo.Items.Count Then
                    oItem = DirectCast(lstInfo.Items(e.Index), LogItem)
                    sText = oItem.Text
                Else
                    oItem = Nothing
                End If
                Select Case oItem.MessageCode
                    ' Warnings and failures are orange, errors red, both information levels gray
                    ' and successes green. Any other code is drawn black, or white on a selected
                    ' row so it stays readable on the highlight.
                    Case egfMessageCodes.Warning, egfMessageCodes.Failure
                        oBrush = Brushes.Orange
                        bForeColor = True

                    Case egfMessageCodes.Err
                        oBrush = Brushes.Red
                        bForeColor = True

                    Case egfMessageCodes.Information, egfMessageCodes.Information_Low
                        oBrush = Brushes.Gray
                        bForeColor = True

                    Case egfMessageCodes.Success
                        oBrush = Brushes.Green
                        bForeColor = True

                    Case Else
                        If (e.State And DrawItemState.Selected) = DrawItemState.Selected Then
                            oBrush = Brushes.White
                        Else
                            oBrush = Brushes.Black
                        End If
                End Select

                e.DrawFocusRectangle()
                ' The text is laid out in the item's bounds, so a long message is clipped to the
                ' row.
                e.Graphics.DrawString(sText, e.Font, oBrush, New RectangleF(e.Bounds.X, e.Bounds.Y, e.Bounds.Width, e.Bounds.Height))
            End If
        Catch
        End Try
    End Sub

    Private Sub lstInfo_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstInfo.MouseMove
        ' IndexFromPoint gives -1 when the pointer is not over an item, and then the tooltip is
        ' cleared; otherwise it repeats that item's text.
        Dim iIndex As Integer = lstInfo.IndexFromPoint(lstInfo.PointToClient(System.Windows.Forms.Control.MousePosition))
        Dim sText As String

        If iIndex >= 0 And iIndex <= lstInfo.Items.Count Then
            sText = CType(lstInfo.Items(iIndex), frmMain.LogItem).Text
        Else
            sText = ""
        End If
        ttMain.SetToolTip(lstInfo, sText)

        System.Windows.Forms.Application.DoEvents()
    End Sub

#End Region

End Class
