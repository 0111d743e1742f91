Partial Class TestBed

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
    Friend WithEvents panFlowchart As System.Windows.Forms.Panel
    Friend WithEvents txtResult As System.Windows.Forms.TextBox
    Friend WithEvents AxWebBrowser1 As AxSHDocVw.AxWebBrowser
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(TestBed))
        Me.panFlowchart = New System.Windows.Forms.Panel
        Me.txtResult = New System.Windows.Forms.TextBox
        Me.AxWebBrowser1 = New AxSHDocVw.AxWebBrowser
        CType(Me.AxWebBrowser1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'panFlowchart
        '
        Me.panFlowchart.BackColor = System.Drawing.SystemColors.Window
        Me.panFlowchart.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.panFlowchart.Location = New System.Drawing.Point(8, 8)
        Me.panFlowchart.Name = "panFlowchart"
        Me.panFlowchart.Size = New System.Drawing.Size(880, 24)
        Me.panFlowchart.TabIndex = 2
        '
        'txtResult
        '
        Me.txtResult.Location = New System.Drawing.Point(16, 48)
        Me.txtResult.Multiline = True
        Me.txtResult.Name = "txtResult"
        Me.txtResult.Size = New System.Drawing.Size(856, 232)
        Me.txtResult.TabIndex = 3
        Me.txtResult.Text = "TextBox1"
        '
        'AxWebBrowser1
        '
        Me.AxWebBrowser1.Enabled = True
        Me.AxWebBrowser1.Location = New System.Drawing.Point(24, 296)
        Me.AxWebBrowser1.OcxState = CType(resources.GetObject("AxWebBrowser1.OcxState"), System.Windows.Forms.AxHost.State)
        Me.AxWebBrowser1.Size = New System.Drawing.Size(760, 192)
        Me.AxWebBrowser1.TabIndex = 4
        '
        'TestBed
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(896, 509)
        Me.Controls.Add(Me.AxWebBrowser1)
        Me.Controls.Add(Me.txtResult)
        Me.Controls.Add(Me.panFlowchart)
        Me.Name = "TestBed"
        Me.Text = "TestBed"
        CType(Me.AxWebBrowser1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
