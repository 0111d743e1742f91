Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso Not (components Is Nothing) Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    Friend WithEvents panFlowchart As System.Windows.Forms.Panel
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents mnuFile As System.Windows.Forms.MenuItem
    Friend WithEvents mnuOpen As System.Windows.Forms.MenuItem
    Friend WithEvents mnuConnect As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSave As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSaveDesigner As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFile1 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuExit As System.Windows.Forms.MenuItem
    Friend WithEvents mnuView As System.Windows.Forms.MenuItem
    Friend WithEvents mnuZoom As System.Windows.Forms.MenuItem
    Friend WithEvents mnuZoomAllTasks As System.Windows.Forms.MenuItem
    Friend WithEvents mnuZoomServer As System.Windows.Forms.MenuItem
    Friend WithEvents mnuZoomIN As System.Windows.Forms.MenuItem
    Friend WithEvents mnuZoomOut As System.Windows.Forms.MenuItem
    Friend WithEvents mnuShowEventHandlers As System.Windows.Forms.MenuItem
    Friend WithEvents mnuShowEventLog As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditPreferences As System.Windows.Forms.MenuItem
    Friend WithEvents mnuServer As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTask As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTool As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWindow As System.Windows.Forms.MenuItem
    Friend WithEvents mnuHelp As System.Windows.Forms.MenuItem
    Friend WithEvents mnuHelpToolbox As System.Windows.Forms.MenuItem
    Friend WithEvents mnuView3 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuAbout As System.Windows.Forms.MenuItem
    Friend WithEvents WinFormsImgList As System.Windows.Forms.ImageList
    Friend WithEvents timBlinker As System.Windows.Forms.Timer
    Friend WithEvents StatusBar As System.Windows.Forms.StatusBar
    Friend WithEvents StatusBarPanel1 As System.Windows.Forms.StatusBarPanel
    Friend WithEvents Toolbox As ToolboxControl.Toolbox
    Friend WithEvents ttMain As System.Windows.Forms.ToolTip
    Friend WithEvents lstInfo As System.Windows.Forms.ListBox
    Friend WithEvents mnuHelpManual As System.Windows.Forms.MenuItem
    Friend WithEvents mnuHelpSolutions As System.Windows.Forms.MenuItem
    Friend WithEvents mnuHelpSupport As System.Windows.Forms.MenuItem
    Friend WithEvents mnuHelpWebsite As System.Windows.Forms.MenuItem
    Friend WithEvents mnuHelpEnhancements As System.Windows.Forms.MenuItem

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmMain))
        Me.panFlowchart = New System.Windows.Forms.Panel
        Me.MainMenu1 = New System.Windows.Forms.MainMenu
        Me.mnuFile = New System.Windows.Forms.MenuItem
        Me.mnuOpen = New System.Windows.Forms.MenuItem
        Me.mnuConnect = New System.Windows.Forms.MenuItem
        Me.mnuSave = New System.Windows.Forms.MenuItem
        Me.mnuSaveDesigner = New System.Windows.Forms.MenuItem
        Me.mnuFile1 = New System.Windows.Forms.MenuItem
        Me.mnuExit = New System.Windows.Forms.MenuItem
        Me.mnuView = New System.Windows.Forms.MenuItem
        Me.mnuZoom = New System.Windows.Forms.MenuItem
        Me.mnuZoomAllTasks = New System.Windows.Forms.MenuItem
        Me.mnuZoomServer = New System.Windows.Forms.MenuItem
        Me.mnuZoomIN = New System.Windows.Forms.MenuItem
        Me.mnuZoomOut = New System.Windows.Forms.MenuItem
        Me.mnuShowEventHandlers = New System.Windows.Forms.MenuItem
        Me.mnuShowEventLog = New System.Windows.Forms.MenuItem
        Me.MenuItem1 = New System.Windows.Forms.MenuItem
        Me.mnuEditPreferences = New System.Windows.Forms.MenuItem
        Me.mnuServer = New System.Windows.Forms.MenuItem
        Me.mnuTask = New System.Windows.Forms.MenuItem
        Me.mnuTool = New System.Windows.Forms.MenuItem
        Me.mnuWindow = New System.Windows.Forms.MenuItem
        Me.mnuHelp = New System.Windows.Forms.MenuItem
        Me.mnuHelpToolbox = New System.Windows.Forms.MenuItem
        Me.mnuView3 = New System.Windows.Forms.MenuItem
        Me.mnuAbout = New System.Windows.Forms.MenuItem
        Me.WinFormsImgList = New System.Windows.Forms.ImageList(Me.components)
        Me.timBlinker = New System.Windows.Forms.Timer(Me.components)
        Me.StatusBar = New System.Windows.Forms.StatusBar
        Me.StatusBarPanel1 = New System.Windows.Forms.StatusBarPanel
        Me.Toolbox = New ToolboxControl.Toolbox
        Me.ttMain = New System.Windows.Forms.ToolTip(Me.components)
        Me.lstInfo = New System.Windows.Forms.ListBox
        Me.mnuHelpManual = New System.Windows.Forms.MenuItem
        Me.mnuHelpSolutions = New System.Windows.Forms.MenuItem
        Me.mnuHelpSupport = New System.Windows.Forms.MenuItem
        Me.mnuHelpWebsite = New System.Windows.Forms.MenuItem
        Me.mnuHelpEnhancements = New System.Windows.Forms.MenuItem
        CType(Me.StatusBarPanel1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'panFlowchart
        '
        Me.panFlowchart.AllowDrop = True
        Me.panFlowchart.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.panFlowchart.AutoScroll = True
        Me.panFlowchart.AutoScrollMinSize = New System.Drawing.Size(5000, 5000)
        Me.panFlowchart.BackColor = System.Drawing.SystemColors.Window
        Me.panFlowchart.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.panFlowchart.Location = New System.Drawing.Point(128, 0)
        Me.panFlowchart.Name = "panFlowchart"
        Me.panFlowchart.Size = New System.Drawing.Size(680, 466)
        Me.panFlowchart.TabIndex = 1
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuFile, Me.mnuView, Me.mnuServer, Me.mnuTask, Me.mnuTool, Me.mnuWindow, Me.mnuHelp})
        '
        'mnuFile
        '
        Me.mnuFile.Index = 0
        Me.mnuFile.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuOpen, Me.mnuSave, Me.mnuFile1, Me.mnuExit})
        Me.mnuFile.Text = "&File"
        '
        'mnuOpen
        '
        Me.mnuOpen.Index = 0
        Me.mnuOpen.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuConnect})
        Me.mnuOpen.Text = "&Open"
        '
        'mnuConnect
        '
        Me.mnuConnect.Index = 0
        Me.mnuConnect.Text = "Server &Connection"
        '
        'mnuSave
        '
        Me.mnuSave.Index = 1
        Me.mnuSave.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuSaveDesigner})
        Me.mnuSave.Text = "&Save"
        '
        'mnuSaveDesigner
        '
        Me.mnuSaveDesigner.Index = 0
        Me.mnuSaveDesigner.Text = "Visual Designer Settings"
        '
        'mnuFile1
        '
        Me.mnuFile1.Index = 2
        Me.mnuFile1.Text = "-"
        '
        'mnuExit
        '
        Me.mnuExit.Index = 3
        Me.mnuExit.Text = "E&xit"
        '
        'mnuView
        '
        Me.mnuView.Index = 1
        Me.mnuView.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuZoom, Me.mnuShowEventHandlers, Me.mnuShowEventLog, Me.MenuItem1, Me.mnuEditPreferences})
        Me.mnuView.Text = "&View"
        '
        'mnuZoom
        '
        Me.mnuZoom.Index = 0
        Me.mnuZoom.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuZoomAllTasks, Me.mnuZoomServer, Me.mnuZoomIN, Me.mnuZoomOut})
        Me.mnuZoom.Text = "&Zoom"
        '
        'mnuZoomAllTasks
        '
        Me.mnuZoomAllTasks.Index = 0
        Me.mnuZoomAllTasks.Text = "All Tasks"
        Me.mnuZoomAllTasks.Visible = False
        '
        'mnuZoomServer
        '
        Me.mnuZoomServer.Index = 1
        Me.mnuZoomServer.Text = "Tasks for server"
        Me.mnuZoomServer.Visible = False
        '
        'mnuZoomIN
        '
        Me.mnuZoomIN.Index = 2
        Me.mnuZoomIN.Shortcut = System.Windows.Forms.Shortcut.CtrlI
        Me.mnuZoomIN.Text = "Zoom In"
        '
        'mnuZoomOut
        '
        Me.mnuZoomOut.Index = 3
        Me.mnuZoomOut.Shortcut = System.Windows.Forms.Shortcut.CtrlO
        Me.mnuZoomOut.Text = "Zoom Out"
        '
        'mnuShowEventHandlers
        '
        Me.mnuShowEventHandlers.Index = 1
        Me.mnuShowEventHandlers.Text = "&Show Event Handlers"
        '
        'mnuShowEventLog
        '
        Me.mnuShowEventLog.Index = 2
        Me.mnuShowEventLog.Text = "Show &Event Log"
        '
        'MenuItem1
        '
        Me.MenuItem1.Index = 3
        Me.MenuItem1.Text = "-"
        '
        'mnuEditPreferences
        '
        Me.mnuEditPreferences.Index = 4
        Me.mnuEditPreferences.Text = "&Preferences"
        '
        'mnuServer
        '
        Me.mnuServer.Enabled = False
        Me.mnuServer.Index = 2
        Me.mnuServer.Text = "&Server"
        '
        'mnuTask
        '
        Me.mnuTask.Enabled = False
        Me.mnuTask.Index = 3
        Me.mnuTask.Text = "&Task"
        '
        'mnuTool
        '
        Me.mnuTool.Enabled = False
        Me.mnuTool.Index = 4
        Me.mnuTool.Text = "&Tool"
        '
        'mnuWindow
        '
        Me.mnuWindow.Index = 5
        Me.mnuWindow.Text = "&Window"
        Me.mnuWindow.Visible = False
        '
        'mnuHelp
        '
        Me.mnuHelp.Index = 6
        Me.mnuHelp.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuHelpToolbox, Me.mnuHelpManual, Me.mnuHelpSolutions, Me.mnuHelpSupport, Me.mnuHelpWebsite, Me.mnuHelpEnhancements, Me.mnuView3, Me.mnuAbout})
        Me.mnuHelp.Text = "&Help"
        '
        'mnuHelpToolbox
        '
        Me.mnuHelpToolbox.Index = 0
        Me.mnuHelpToolbox.Text = "&Toolbox Helper"
        '
        'mnuView3
        '
        Me.mnuView3.Index = 6
        Me.mnuView3.Text = "-"
        '
        'mnuAbout
        '
        Me.mnuAbout.Index = 7
        Me.mnuAbout.Text = "&About"
        '
        'WinFormsImgList
        '
        Me.WinFormsImgList.ImageSize = New System.Drawing.Size(32, 32)
        Me.WinFormsImgList.ImageStream = CType(resources.GetObject("WinFormsImgList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.WinFormsImgList.TransparentColor = System.Drawing.SystemColors.Control
        '
        'timBlinker
        '
        Me.timBlinker.Enabled = True
        Me.timBlinker.Interval = 50
        '
        'StatusBar
        '
        Me.StatusBar.Location = New System.Drawing.Point(0, 587)
        Me.StatusBar.Name = "StatusBar"
        Me.StatusBar.Panels.AddRange(New System.Windows.Forms.StatusBarPanel() {Me.StatusBarPanel1})
        Me.StatusBar.ShowPanels = True
        Me.StatusBar.Size = New System.Drawing.Size(816, 16)
        Me.StatusBar.TabIndex = 46
        '
        'StatusBarPanel1
        '
        Me.StatusBarPanel1.Text = "Loading - Please Wait"
        Me.StatusBarPanel1.Width = 1000
        '
        'Toolbox
        '
        Me.Toolbox.ActivateToolTip = True
        Me.Toolbox.AllowItemDrop = True
        Me.Toolbox.AllowSelection = True
        Me.Toolbox.BackColor = System.Drawing.SystemColors.Control
        Me.Toolbox.BackgroundImage = CType(resources.GetObject("Toolbox.BackgroundImage"), System.Drawing.Image)
        Me.Toolbox.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Toolbox.ButtonColor = System.Drawing.SystemColors.Control
        Me.Toolbox.Dock = System.Windows.Forms.DockStyle.Left
        Me.Toolbox.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Toolbox.ImageList = Nothing
        Me.Toolbox.ItemHooverColor = System.Drawing.Color.Olive
        Me.Toolbox.ItemHoverBorder = System.Windows.Forms.Border3DStyle.Flat
        Me.Toolbox.ItemSelectionBorder = System.Windows.Forms.Border3DStyle.SunkenOuter
        Me.Toolbox.Location = New System.Drawing.Point(0, 0)
        Me.Toolbox.MovementTickInterval = 20
        Me.Toolbox.Name = "Toolbox"
        Me.Toolbox.SelectedTabIndex = 0
        Me.Toolbox.SelectionColor = System.Drawing.Color.YellowGreen
        Me.Toolbox.Size = New System.Drawing.Size(120, 587)
        Me.Toolbox.TabIndex = 47
        '
        'ttMain
        '
        Me.ttMain.AutoPopDelay = 4000
        Me.ttMain.InitialDelay = 500
        Me.ttMain.ReshowDelay = 100
        '
        'lstInfo
        '
        Me.lstInfo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.lstInfo.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.lstInfo.Location = New System.Drawing.Point(128, 472)
        Me.lstInfo.Name = "lstInfo"
        Me.lstInfo.Size = New System.Drawing.Size(680, 108)
        Me.lstInfo.TabIndex = 48
        '
        'mnuHelpManual
        '
        Me.mnuHelpManual.Index = 1
        Me.mnuHelpManual.Text = "NORROFEN &Manual"
        '
        'mnuHelpSolutions
        '
        Me.mnuHelpSolutions.Index = 2
        Me.mnuHelpSolutions.Text = "NORROFEN &Solutions Directory"
        '
        'mnuHelpSupport
        '
        Me.mnuHelpSupport.Index = 3
        Me.mnuHelpSupport.Text = "Contact &Helpdesk"
        '
        'mnuHelpWebsite
        '
        Me.mnuHelpWebsite.Index = 4
        Me.mnuHelpWebsite.Text = "&Visit BelveTia.example"
        '
        'mnuHelpEnhancements
        '
        Me.mnuHelpEnhancements.Index = 5
        Me.mnuHelpEnhancements.Text = "View Recent &Enhancements"
        '
        'frmMain
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(816, 603)
        Me.Controls.Add(Me.lstInfo)
        Me.Controls.Add(Me.Toolbox)
        Me.Controls.Add(Me.StatusBar)
        Me.Controls.Add(Me.panFlowchart)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Menu = Me.MainMenu1
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "NORROFEN Visual Designer"
        CType(Me.StatusBarPanel1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
