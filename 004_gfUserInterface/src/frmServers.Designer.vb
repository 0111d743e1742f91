Partial Class frmServers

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

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents chkLocal As System.Windows.Forms.CheckBox
    Friend WithEvents txtServer As System.Windows.Forms.TextBox
    Friend WithEvents lblDesktop As System.Windows.Forms.Label
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.Label1 = New System.Windows.Forms.Label
        Me.txtServer = New System.Windows.Forms.TextBox
        Me.chkLocal = New System.Windows.Forms.CheckBox
        Me.cmdOK = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.lblDesktop = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(16, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(160, 16)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Machine name (or IP address):"
        '
        'txtServer
        '
        Me.txtServer.Location = New System.Drawing.Point(176, 16)
        Me.txtServer.Name = "txtServer"
        Me.txtServer.Size = New System.Drawing.Size(208, 20)
        Me.txtServer.TabIndex = 1
        Me.txtServer.Text = ""
        '
        'chkLocal
        '
        Me.chkLocal.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkLocal.Checked = True
        Me.chkLocal.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkLocal.Location = New System.Drawing.Point(16, 56)
        Me.chkLocal.Name = "chkLocal"
        Me.chkLocal.Size = New System.Drawing.Size(176, 24)
        Me.chkLocal.TabIndex = 2
        Me.chkLocal.Text = "Virtual Server:"
        Me.ToolTip1.SetToolTip(Me.chkLocal, "Tick this box to run a virtual server on the local machine (for testing etc).")
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(148, 96)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.TabIndex = 3
        Me.cmdOK.Text = "OK"
        '
        'cmdCancel
        '
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(268, 96)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.TabIndex = 3
        Me.cmdCancel.Text = "Cancel"
        '
        'lblDesktop
        '
        Me.lblDesktop.ForeColor = System.Drawing.Color.Red
        Me.lblDesktop.Location = New System.Drawing.Point(200, 48)
        Me.lblDesktop.Name = "lblDesktop"
        Me.lblDesktop.Size = New System.Drawing.Size(312, 40)
        Me.lblDesktop.TabIndex = 4
        Me.lblDesktop.Text = "In Desktop Edition you are limited to running NORROFEN Server on this machine only." & _
        "  To connect to other machines, upgrade to the Server or Enterprise Editions."
        '
        'frmServers
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(490, 125)
        Me.ControlBox = False
        Me.Controls.Add(Me.lblDesktop)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.chkLocal)
        Me.Controls.Add(Me.txtServer)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cmdCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.MinimizeBox = False
        Me.Name = "frmServers"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "Add New Server Connection"
        Me.ResumeLayout(False)

    End Sub

End Class
