Option Strict On
Option Explicit On 

Partial Class frmConfig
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents txtIconWidth As System.Windows.Forms.TextBox
    Friend WithEvents txtIconHeight As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents txtElementWidth As System.Windows.Forms.TextBox
    Friend WithEvents txtElementHeight As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents txtTaskXSpacing As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents txtElementXSpacing As System.Windows.Forms.TextBox
    Friend WithEvents txtElementYSpacing As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents txtSize As System.Windows.Forms.TextBox
    Friend WithEvents txtFace As System.Windows.Forms.TextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents cmdApply As System.Windows.Forms.Button
    Friend WithEvents txtTagWidth As System.Windows.Forms.TextBox
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmConfig))
        Me.txtIconWidth = New System.Windows.Forms.TextBox
        Me.txtIconHeight = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.txtElementYSpacing = New System.Windows.Forms.TextBox
        Me.txtElementXSpacing = New System.Windows.Forms.TextBox
        Me.txtElementWidth = New System.Windows.Forms.TextBox
        Me.txtElementHeight = New System.Windows.Forms.TextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.txtTagWidth = New System.Windows.Forms.TextBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.GroupBox3 = New System.Windows.Forms.GroupBox
        Me.txtTaskXSpacing = New System.Windows.Forms.TextBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.cmdOK = New System.Windows.Forms.Button
        Me.GroupBox4 = New System.Windows.Forms.GroupBox
        Me.txtSize = New System.Windows.Forms.TextBox
        Me.txtFace = New System.Windows.Forms.TextBox
        Me.Label10 = New System.Windows.Forms.Label
        Me.Label12 = New System.Windows.Forms.Label
        Me.cmdApply = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtIconWidth
        '
        Me.txtIconWidth.Location = New System.Drawing.Point(80, 24)
        Me.txtIconWidth.Name = "txtIconWidth"
        Me.txtIconWidth.Size = New System.Drawing.Size(80, 20)
        Me.txtIconWidth.TabIndex = 0
        Me.txtIconWidth.Text = ""
        '
        'txtIconHeight
        '
        Me.txtIconHeight.Location = New System.Drawing.Point(224, 24)
        Me.txtIconHeight.Name = "txtIconHeight"
        Me.txtIconHeight.Size = New System.Drawing.Size(80, 20)
        Me.txtIconHeight.TabIndex = 1
        Me.txtIconHeight.Text = ""
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(168, 24)
        Me.Label1.Name = "Label1"
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Height"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(16, 24)
        Me.Label2.Name = "Label2"
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Width"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.txtIconWidth)
        Me.GroupBox1.Controls.Add(Me.txtIconHeight)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Location = New System.Drawing.Point(8, 8)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(328, 56)
        Me.GroupBox1.TabIndex = 4
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Icons"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.txtElementYSpacing)
        Me.GroupBox2.Controls.Add(Me.txtElementXSpacing)
        Me.GroupBox2.Controls.Add(Me.txtElementWidth)
        Me.GroupBox2.Controls.Add(Me.txtElementHeight)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.Label7)
        Me.GroupBox2.Controls.Add(Me.Label8)
        Me.GroupBox2.Controls.Add(Me.txtTagWidth)
        Me.GroupBox2.Controls.Add(Me.Label5)
        Me.GroupBox2.Location = New System.Drawing.Point(8, 72)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(328, 120)
        Me.GroupBox2.TabIndex = 4
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Elements"
        '
        'txtElementYSpacing
        '
        Me.txtElementYSpacing.Location = New System.Drawing.Point(224, 56)
        Me.txtElementYSpacing.Name = "txtElementYSpacing"
        Me.txtElementYSpacing.Size = New System.Drawing.Size(80, 20)
        Me.txtElementYSpacing.TabIndex = 1
        Me.txtElementYSpacing.Text = ""
        '
        'txtElementXSpacing
        '
        Me.txtElementXSpacing.Location = New System.Drawing.Point(80, 56)
        Me.txtElementXSpacing.Name = "txtElementXSpacing"
        Me.txtElementXSpacing.Size = New System.Drawing.Size(80, 20)
        Me.txtElementXSpacing.TabIndex = 0
        Me.txtElementXSpacing.Text = ""
        '
        'txtElementWidth
        '
        Me.txtElementWidth.Location = New System.Drawing.Point(80, 24)
        Me.txtElementWidth.Name = "txtElementWidth"
        Me.txtElementWidth.Size = New System.Drawing.Size(80, 20)
        Me.txtElementWidth.TabIndex = 0
        Me.txtElementWidth.Text = ""
        '
        'txtElementHeight
        '
        Me.txtElementHeight.Location = New System.Drawing.Point(224, 24)
        Me.txtElementHeight.Name = "txtElementHeight"
        Me.txtElementHeight.Size = New System.Drawing.Size(80, 20)
        Me.txtElementHeight.TabIndex = 1
        Me.txtElementHeight.Text = ""
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(168, 24)
        Me.Label3.Name = "Label3"
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "Height"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(16, 24)
        Me.Label4.Name = "Label4"
        Me.Label4.TabIndex = 3
        Me.Label4.Text = "Width"
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(168, 48)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(72, 32)
        Me.Label7.TabIndex = 2
        Me.Label7.Text = "Vertical Spacing"
        '
        'Label8
        '
        Me.Label8.Location = New System.Drawing.Point(16, 48)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(56, 32)
        Me.Label8.TabIndex = 3
        Me.Label8.Text = "Horizontal Spacing"
        '
        'txtTagWidth
        '
        Me.txtTagWidth.Location = New System.Drawing.Point(80, 88)
        Me.txtTagWidth.Name = "txtTagWidth"
        Me.txtTagWidth.Size = New System.Drawing.Size(80, 20)
        Me.txtTagWidth.TabIndex = 0
        Me.txtTagWidth.Text = ""
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(16, 88)
        Me.Label5.Name = "Label5"
        Me.Label5.TabIndex = 3
        Me.Label5.Text = "Line Tags"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.txtTaskXSpacing)
        Me.GroupBox3.Controls.Add(Me.Label6)
        Me.GroupBox3.Location = New System.Drawing.Point(344, 8)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(176, 56)
        Me.GroupBox3.TabIndex = 4
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Tasks"
        '
        'txtTaskXSpacing
        '
        Me.txtTaskXSpacing.Location = New System.Drawing.Point(80, 24)
        Me.txtTaskXSpacing.Name = "txtTaskXSpacing"
        Me.txtTaskXSpacing.Size = New System.Drawing.Size(80, 20)
        Me.txtTaskXSpacing.TabIndex = 0
        Me.txtTaskXSpacing.Text = ""
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(16, 16)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(80, 32)
        Me.Label6.TabIndex = 3
        Me.Label6.Text = "Horizontal Spacing"
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(227, 200)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.TabIndex = 5
        Me.cmdOK.Text = "OK"
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.txtSize)
        Me.GroupBox4.Controls.Add(Me.txtFace)
        Me.GroupBox4.Controls.Add(Me.Label10)
        Me.GroupBox4.Controls.Add(Me.Label12)
        Me.GroupBox4.Location = New System.Drawing.Point(344, 72)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(176, 120)
        Me.GroupBox4.TabIndex = 4
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Font"
        '
        'txtSize
        '
        Me.txtSize.Location = New System.Drawing.Point(80, 56)
        Me.txtSize.Name = "txtSize"
        Me.txtSize.Size = New System.Drawing.Size(80, 20)
        Me.txtSize.TabIndex = 0
        Me.txtSize.Text = ""
        '
        'txtFace
        '
        Me.txtFace.Location = New System.Drawing.Point(48, 24)
        Me.txtFace.Name = "txtFace"
        Me.txtFace.Size = New System.Drawing.Size(112, 20)
        Me.txtFace.TabIndex = 0
        Me.txtFace.Text = ""
        '
        'Label10
        '
        Me.Label10.Location = New System.Drawing.Point(16, 24)
        Me.Label10.Name = "Label10"
        Me.Label10.TabIndex = 3
        Me.Label10.Text = "Face"
        '
        'Label12
        '
        Me.Label12.Location = New System.Drawing.Point(16, 56)
        Me.Label12.Name = "Label12"
        Me.Label12.TabIndex = 3
        Me.Label12.Text = "Size"
        '
        'cmdApply
        '
        Me.cmdApply.Location = New System.Drawing.Point(114, 200)
        Me.cmdApply.Name = "cmdApply"
        Me.cmdApply.TabIndex = 5
        Me.cmdApply.Text = "Apply"
        '
        'cmdCancel
        '
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(339, 200)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.TabIndex = 5
        Me.cmdCancel.Text = "Cancel"
        '
        'frmConfig
        '
        Me.AcceptButton = Me.cmdOK
        Me.AccessibleDescription = "NORROFEN Settings"
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(528, 229)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.GroupBox4)
        Me.Controls.Add(Me.cmdApply)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmConfig"
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "NORROFEN Configuration"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox4.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
