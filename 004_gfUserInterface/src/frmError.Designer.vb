Partial Class frmError
    Inherits System.Windows.Forms.Form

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

    Friend WithEvents lblError As System.Windows.Forms.Label
    Friend WithEvents lblHelp As System.Windows.Forms.Label
    Friend WithEvents picIcon As System.Windows.Forms.PictureBox
    Friend WithEvents cmdOk As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdDetails As System.Windows.Forms.Button
    Friend WithEvents txtDetails As System.Windows.Forms.TextBox
    Friend WithEvents cmdReport As System.Windows.Forms.Button
    Friend WithEvents cmdViewReport As System.Windows.Forms.Button
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmError))
        Me.lblError = New System.Windows.Forms.Label
        Me.lblHelp = New System.Windows.Forms.Label
        Me.picIcon = New System.Windows.Forms.PictureBox
        Me.cmdOk = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdDetails = New System.Windows.Forms.Button
        Me.txtDetails = New System.Windows.Forms.TextBox
        Me.cmdReport = New System.Windows.Forms.Button
        Me.cmdViewReport = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lblError
        '
        Me.lblError.Location = New System.Drawing.Point(24, 16)
        Me.lblError.Name = "lblError"
        Me.lblError.Size = New System.Drawing.Size(352, 48)
        Me.lblError.TabIndex = 0
        '
        'lblHelp
        '
        Me.lblHelp.Location = New System.Drawing.Point(24, 80)
        Me.lblHelp.Name = "lblHelp"
        Me.lblHelp.Size = New System.Drawing.Size(424, 48)
        Me.lblHelp.TabIndex = 0
        '
        'picIcon
        '
        Me.picIcon.Image = CType(resources.GetObject("picIcon.Image"), System.Drawing.Image)
        Me.picIcon.Location = New System.Drawing.Point(384, 16)
        Me.picIcon.Name = "picIcon"
        Me.picIcon.Size = New System.Drawing.Size(40, 39)
        Me.picIcon.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picIcon.TabIndex = 1
        Me.picIcon.TabStop = False
        '
        'cmdOk
        '
        Me.cmdOk.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOk.Location = New System.Drawing.Point(12, 144)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.Size = New System.Drawing.Size(88, 24)
        Me.cmdOk.TabIndex = 2
        Me.cmdOk.Text = "OK"
        '
        'cmdCancel
        '
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(132, 144)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(80, 24)
        Me.cmdCancel.TabIndex = 2
        Me.cmdCancel.Text = "Cancel"
        '
        'cmdDetails
        '
        Me.cmdDetails.Location = New System.Drawing.Point(356, 144)
        Me.cmdDetails.Name = "cmdDetails"
        Me.cmdDetails.Size = New System.Drawing.Size(80, 24)
        Me.cmdDetails.TabIndex = 2
        Me.cmdDetails.Text = "Details >>"
        '
        'txtDetails
        '
        Me.txtDetails.Location = New System.Drawing.Point(16, 176)
        Me.txtDetails.Multiline = True
        Me.txtDetails.Name = "txtDetails"
        Me.txtDetails.ReadOnly = True
        Me.txtDetails.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtDetails.Size = New System.Drawing.Size(424, 120)
        Me.txtDetails.TabIndex = 3
        Me.txtDetails.Text = ""
        Me.txtDetails.WordWrap = False
        '
        'cmdReport
        '
        Me.cmdReport.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdReport.Location = New System.Drawing.Point(244, 144)
        Me.cmdReport.Name = "cmdReport"
        Me.cmdReport.Size = New System.Drawing.Size(80, 24)
        Me.cmdReport.TabIndex = 2
        Me.cmdReport.Text = "Send Report"
        '
        'cmdViewReport
        '
        Me.cmdViewReport.Location = New System.Drawing.Point(360, 304)
        Me.cmdViewReport.Name = "cmdViewReport"
        Me.cmdViewReport.Size = New System.Drawing.Size(80, 24)
        Me.cmdViewReport.TabIndex = 2
        Me.cmdViewReport.Text = "View Report"
        '
        'frmError
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(448, 333)
        Me.Controls.Add(Me.txtDetails)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.picIcon)
        Me.Controls.Add(Me.lblError)
        Me.Controls.Add(Me.lblHelp)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdDetails)
        Me.Controls.Add(Me.cmdReport)
        Me.Controls.Add(Me.cmdViewReport)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmError"
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "Smart Error Dialog Box"
        Me.ResumeLayout(False)

    End Sub

End Class
