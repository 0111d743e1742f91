Partial Class frmAbout

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmdClose As System.Windows.Forms.Button
    Friend WithEvents lblRegistered As System.Windows.Forms.Label
    Friend WithEvents lblVersion As System.Windows.Forms.Label
    Friend WithEvents timAutoClose As System.Windows.Forms.Timer
    Friend WithEvents tabRegistration As System.Windows.Forms.TabPage
    Friend WithEvents tabCopyright As System.Windows.Forms.TabPage
    Friend WithEvents tabSupport As System.Windows.Forms.TabPage
    Friend WithEvents tabWelcome As System.Windows.Forms.TabPage
    Friend WithEvents lblTipOfTheDay As System.Windows.Forms.Label
    Friend WithEvents cmdAnother As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents LinkLabel1 As System.Windows.Forms.LinkLabel
    Friend WithEvents lblDaysRemaining As System.Windows.Forms.Label
    Friend WithEvents lblDaysRemaingCaption As System.Windows.Forms.Label
    Friend WithEvents txtCopyright As System.Windows.Forms.TextBox
    Friend WithEvents lnkSupport As System.Windows.Forms.LinkLabel
    Friend WithEvents tabAbout As System.Windows.Forms.TabControl
    Friend WithEvents lblExpired As System.Windows.Forms.Label
    Friend WithEvents PanelRegister As System.Windows.Forms.Panel
    Friend WithEvents lnkSendEmail As System.Windows.Forms.LinkLabel
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents txtReleaseCode As System.Windows.Forms.TextBox
    Friend WithEvents lnkRegister As System.Windows.Forms.LinkLabel
    Friend WithEvents lnkWebsite As System.Windows.Forms.LinkLabel
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents lblEdition As System.Windows.Forms.Label


    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmAbout))
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.lblVersion = New System.Windows.Forms.Label
        Me.lblRegistered = New System.Windows.Forms.Label
        Me.cmdClose = New System.Windows.Forms.Button
        Me.timAutoClose = New System.Windows.Forms.Timer(Me.components)
        Me.tabAbout = New System.Windows.Forms.TabControl
        Me.tabWelcome = New System.Windows.Forms.TabPage
        Me.lblExpired = New System.Windows.Forms.Label
        Me.lblDaysRemaining = New System.Windows.Forms.Label
        Me.lblDaysRemaingCaption = New System.Windows.Forms.Label
        Me.lblTipOfTheDay = New System.Windows.Forms.Label
        Me.cmdAnother = New System.Windows.Forms.Button
        Me.Label2 = New System.Windows.Forms.Label
        Me.tabRegistration = New System.Windows.Forms.TabPage
        Me.PanelRegister = New System.Windows.Forms.Panel
        Me.lnkSendEmail = New System.Windows.Forms.LinkLabel
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.txtReleaseCode = New System.Windows.Forms.TextBox
        Me.lnkRegister = New System.Windows.Forms.LinkLabel
        Me.tabCopyright = New System.Windows.Forms.TabPage
        Me.txtCopyright = New System.Windows.Forms.TextBox
        Me.tabSupport = New System.Windows.Forms.TabPage
        Me.lnkSupport = New System.Windows.Forms.LinkLabel
        Me.LinkLabel1 = New System.Windows.Forms.LinkLabel
        Me.lnkWebsite = New System.Windows.Forms.LinkLabel
        Me.Label3 = New System.Windows.Forms.Label
        Me.lblEdition = New System.Windows.Forms.Label
        Me.tabAbout.SuspendLayout()
        Me.tabWelcome.SuspendLayout()
        Me.tabRegistration.SuspendLayout()
        Me.PanelRegister.SuspendLayout()
        Me.tabCopyright.SuspendLayout()
        Me.tabSupport.SuspendLayout()
        Me.SuspendLayout()
        '
        'PictureBox1
        '
        Me.PictureBox1.BackColor = System.Drawing.Color.Transparent
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(89, 0)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(318, 130)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(240, 40)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(164, 16)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "© BelveTia 2004"
        '
        'lblVersion
        '
        Me.lblVersion.AutoSize = True
        Me.lblVersion.Location = New System.Drawing.Point(240, 8)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New System.Drawing.Size(68, 16)
        Me.lblVersion.TabIndex = 1
        Me.lblVersion.Text = "Version 3.03"
        '
        'lblRegistered
        '
        Me.lblRegistered.AutoSize = True
        Me.lblRegistered.BackColor = System.Drawing.Color.Transparent
        Me.lblRegistered.Location = New System.Drawing.Point(67, 104)
        Me.lblRegistered.Name = "lblRegistered"
        Me.lblRegistered.Size = New System.Drawing.Size(338, 16)
        Me.lblRegistered.TabIndex = 7
        Me.lblRegistered.Text = "This product is fully registered.  Thank you for choosing NORROFEN."
        '
        'cmdClose
        '
        Me.cmdClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdClose.Location = New System.Drawing.Point(192, 320)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(112, 24)
        Me.cmdClose.TabIndex = 13
        Me.cmdClose.Text = "Close"
        '
        'timAutoClose
        '
        Me.timAutoClose.Interval = 5000
        '
        'tabAbout
        '
        Me.tabAbout.Controls.Add(Me.tabWelcome)
        Me.tabAbout.Controls.Add(Me.tabRegistration)
        Me.tabAbout.Controls.Add(Me.tabCopyright)
        Me.tabAbout.Controls.Add(Me.tabSupport)
        Me.tabAbout.Location = New System.Drawing.Point(8, 144)
        Me.tabAbout.Name = "tabAbout"
        Me.tabAbout.SelectedIndex = 0
        Me.tabAbout.Size = New System.Drawing.Size(480, 168)
        Me.tabAbout.TabIndex = 17
        '
        'tabWelcome
        '
        Me.tabWelcome.Controls.Add(Me.lblExpired)
        Me.tabWelcome.Controls.Add(Me.lblDaysRemaining)
        Me.tabWelcome.Controls.Add(Me.lblDaysRemaingCaption)
        Me.tabWelcome.Controls.Add(Me.lblTipOfTheDay)
        Me.tabWelcome.Controls.Add(Me.cmdAnother)
        Me.tabWelcome.Controls.Add(Me.Label2)
        Me.tabWelcome.Controls.Add(Me.lblRegistered)
        Me.tabWelcome.Location = New System.Drawing.Point(4, 22)
        Me.tabWelcome.Name = "tabWelcome"
        Me.tabWelcome.Size = New System.Drawing.Size(472, 142)
        Me.tabWelcome.TabIndex = 3
        Me.tabWelcome.Text = "Welcome"
        '
        'lblExpired
        '
        Me.lblExpired.Location = New System.Drawing.Point(68, 104)
        Me.lblExpired.Name = "lblExpired"
        Me.lblExpired.Size = New System.Drawing.Size(336, 16)
        Me.lblExpired.TabIndex = 22
        Me.lblExpired.Text = "This product has expired, but you can re-activate it by registering."
        '
        'lblDaysRemaining
        '
        Me.lblDaysRemaining.AutoSize = True
        Me.lblDaysRemaining.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDaysRemaining.Location = New System.Drawing.Point(264, 104)
        Me.lblDaysRemaining.Name = "lblDaysRemaining"
        Me.lblDaysRemaining.Size = New System.Drawing.Size(24, 16)
        Me.lblDaysRemaining.TabIndex = 21
        Me.lblDaysRemaining.Text = "100"
        '
        'lblDaysRemaingCaption
        '
        Me.lblDaysRemaingCaption.AutoSize = True
        Me.lblDaysRemaingCaption.Location = New System.Drawing.Point(62, 104)
        Me.lblDaysRemaingCaption.Name = "lblDaysRemaingCaption"
        Me.lblDaysRemaingCaption.Size = New System.Drawing.Size(348, 16)
        Me.lblDaysRemaingCaption.TabIndex = 20
        Me.lblDaysRemaingCaption.Text = "This product is not registered.  You have          demo days remaining."
        '
        'lblTipOfTheDay
        '
        Me.lblTipOfTheDay.BackColor = System.Drawing.Color.LightBlue
        Me.lblTipOfTheDay.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblTipOfTheDay.Location = New System.Drawing.Point(16, 24)
        Me.lblTipOfTheDay.Name = "lblTipOfTheDay"
        Me.lblTipOfTheDay.Size = New System.Drawing.Size(440, 48)
        Me.lblTipOfTheDay.TabIndex = 17
        Me.lblTipOfTheDay.Text = "Today's Tip"
        '
        'cmdAnother
        '
        Me.cmdAnother.Location = New System.Drawing.Point(400, 80)
        Me.cmdAnother.Name = "cmdAnother"
        Me.cmdAnother.Size = New System.Drawing.Size(56, 16)
        Me.cmdAnother.TabIndex = 19
        Me.cmdAnother.Text = "Another"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(8, 8)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(80, 16)
        Me.Label2.TabIndex = 18
        Me.Label2.Text = "Tip of the Day"
        '
        'tabRegistration
        '
        Me.tabRegistration.Controls.Add(Me.PanelRegister)
        Me.tabRegistration.Location = New System.Drawing.Point(4, 22)
        Me.tabRegistration.Name = "tabRegistration"
        Me.tabRegistration.Size = New System.Drawing.Size(472, 142)
        Me.tabRegistration.TabIndex = 0
        Me.tabRegistration.Text = "Registration"
        '
        'PanelRegister
        '
        Me.PanelRegister.Controls.Add(Me.lnkSendEmail)
        Me.PanelRegister.Controls.Add(Me.Label6)
        Me.PanelRegister.Controls.Add(Me.Label8)
        Me.PanelRegister.Controls.Add(Me.txtReleaseCode)
        Me.PanelRegister.Controls.Add(Me.lnkRegister)
        Me.PanelRegister.Location = New System.Drawing.Point(16, 16)
        Me.PanelRegister.Name = "PanelRegister"
        Me.PanelRegister.Size = New System.Drawing.Size(440, 112)
        Me.PanelRegister.TabIndex = 19
        '
        'lnkSendEmail
        '
        Me.lnkSendEmail.LinkArea = New System.Windows.Forms.LinkArea(3, 63)
        Me.lnkSendEmail.Location = New System.Drawing.Point(32, 32)
        Me.lnkSendEmail.Name = "lnkSendEmail"
        Me.lnkSendEmail.Size = New System.Drawing.Size(344, 16)
        Me.lnkSendEmail.TabIndex = 23
        Me.lnkSendEmail.TabStop = True
        Me.lnkSendEmail.Text = "1. Click here to email the Serial Number to BelveTia"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(16, 8)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(61, 16)
        Me.Label6.TabIndex = 19
        Me.Label6.Text = "To register:"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(32, 56)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(171, 16)
        Me.Label8.TabIndex = 20
        Me.Label8.Text = "2.  Paste the Release Code here:"
        '
        'txtReleaseCode
        '
        Me.txtReleaseCode.Location = New System.Drawing.Point(208, 56)
        Me.txtReleaseCode.Name = "txtReleaseCode"
        Me.txtReleaseCode.Size = New System.Drawing.Size(184, 20)
        Me.txtReleaseCode.TabIndex = 21
        Me.txtReleaseCode.Text = ""
        '
        'lnkRegister
        '
        Me.lnkRegister.LinkArea = New System.Windows.Forms.LinkArea(3, 63)
        Me.lnkRegister.Location = New System.Drawing.Point(32, 80)
        Me.lnkRegister.Name = "lnkRegister"
        Me.lnkRegister.Size = New System.Drawing.Size(328, 16)
        Me.lnkRegister.TabIndex = 22
        Me.lnkRegister.TabStop = True
        Me.lnkRegister.Text = "3. Click here to register"
        '
        'tabCopyright
        '
        Me.tabCopyright.Controls.Add(Me.txtCopyright)
        Me.tabCopyright.Location = New System.Drawing.Point(4, 22)
        Me.tabCopyright.Name = "tabCopyright"
        Me.tabCopyright.Size = New System.Drawing.Size(472, 142)
        Me.tabCopyright.TabIndex = 1
        Me.tabCopyright.Text = "Copyright"
        '
        'txtCopyright
        '
        Me.txtCopyright.Location = New System.Drawing.Point(8, 8)
        Me.txtCopyright.Multiline = True
        Me.txtCopyright.Name = "txtCopyright"
        Me.txtCopyright.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtCopyright.Size = New System.Drawing.Size(456, 128)
        Me.txtCopyright.TabIndex = 0
        Me.txtCopyright.Text = ""
        '
        'tabSupport
        '
        Me.tabSupport.Controls.Add(Me.lnkSupport)
        Me.tabSupport.Controls.Add(Me.LinkLabel1)
        Me.tabSupport.Controls.Add(Me.lnkWebsite)
        Me.tabSupport.Controls.Add(Me.Label3)
        Me.tabSupport.Location = New System.Drawing.Point(4, 22)
        Me.tabSupport.Name = "tabSupport"
        Me.tabSupport.Size = New System.Drawing.Size(472, 142)
        Me.tabSupport.TabIndex = 2
        Me.tabSupport.Text = "Support"
        '
        'lnkSupport
        '
        Me.lnkSupport.AutoSize = True
        Me.lnkSupport.BackColor = System.Drawing.Color.Transparent
        Me.lnkSupport.LinkArea = New System.Windows.Forms.LinkArea(10, 63)
        Me.lnkSupport.Location = New System.Drawing.Point(160, 112)
        Me.lnkSupport.Name = "lnkSupport"
        Me.lnkSupport.Size = New System.Drawing.Size(169, 16)
        Me.lnkSupport.TabIndex = 14
        Me.lnkSupport.TabStop = True
        Me.lnkSupport.Text = "E-mail:   BelveTia"
        Me.lnkSupport.Visible = False
        '
        'LinkLabel1
        '
        Me.LinkLabel1.AutoSize = True
        Me.LinkLabel1.BackColor = System.Drawing.Color.Transparent
        Me.LinkLabel1.LinkArea = New System.Windows.Forms.LinkArea(30, 63)
        Me.LinkLabel1.Location = New System.Drawing.Point(16, 80)
        Me.LinkLabel1.Name = "LinkLabel1"
        Me.LinkLabel1.Size = New System.Drawing.Size(343, 16)
        Me.LinkLabel1.TabIndex = 13
        Me.LinkLabel1.TabStop = True
        Me.LinkLabel1.Text = "For support, please e-mail:   Helpdesk@BelveTia.example"
        '
        'lnkWebsite
        '
        Me.lnkWebsite.AutoSize = True
        Me.lnkWebsite.BackColor = System.Drawing.Color.Transparent
        Me.lnkWebsite.LinkArea = New System.Windows.Forms.LinkArea(0, 63)
        Me.lnkWebsite.Location = New System.Drawing.Point(152, 40)
        Me.lnkWebsite.Name = "lnkWebsite"
        Me.lnkWebsite.Size = New System.Drawing.Size(168, 16)
        Me.lnkWebsite.TabIndex = 14
        Me.lnkWebsite.TabStop = True
        Me.lnkWebsite.Text = "www.BelveTia.example"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(16, 16)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(384, 16)
        Me.Label3.TabIndex = 15
        Me.Label3.Text = "For more ideas, help and information about setting up workflows, visit:"
        '
        'lblEdition
        '
        Me.lblEdition.Location = New System.Drawing.Point(240, 24)
        Me.lblEdition.Name = "lblEdition"
        Me.lblEdition.Size = New System.Drawing.Size(120, 16)
        Me.lblEdition.TabIndex = 18
        Me.lblEdition.Text = "Desktop Edition"
        '
        'frmAbout
        '
        Me.AcceptButton = Me.cmdClose
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.cmdClose
        Me.ClientSize = New System.Drawing.Size(496, 349)
        Me.ControlBox = False
        Me.Controls.Add(Me.lblEdition)
        Me.Controls.Add(Me.tabAbout)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lblVersion)
        Me.Controls.Add(Me.PictureBox1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmAbout"
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "About NORROFEN"
        Me.tabAbout.ResumeLayout(False)
        Me.tabWelcome.ResumeLayout(False)
        Me.tabRegistration.ResumeLayout(False)
        Me.PanelRegister.ResumeLayout(False)
        Me.tabCopyright.ResumeLayout(False)
        Me.tabSupport.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
