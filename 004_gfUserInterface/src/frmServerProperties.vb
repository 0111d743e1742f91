' Shows one server's name, local flag, auto-start setting and status, and lets the user change
' only auto-start. DisplayElement fills the controls and clears a change flag, the check box
' handler raises it, and OK writes auto-start back only when it is raised. Both buttons hide
' rather than close the form, so it can be shown again.
Partial Public Class frmServerProperties

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

#Region " Data "

    Dim moSelectedServer As uiServer
    Dim mbAutoStartChanged As Boolean
#End Region

#Region " Display of Subordinates "

    Public Function DisplayElement(ByRef oSelectedElement As uiElement)
        Try
            Me.Cursor = Cursors.WaitCursor
            moSelectedServer = oSelectedElement
            Me.SuspendLayout()
            Me.Show()
            Me.txtMachineName.Text = moSelectedServer.Name
            Me.lblVirtual.Visible = moSelectedServer.Local
            Me.chkAutoStart.Checked = moSelectedServer.AutoStart
            ' Cleared after setting the check box, because assigning Checked can raise
            ' CheckedChanged and would otherwise mark an unchanged value as edited.
            Me.mbAutoStartChanged = False
            Me.txtStatus.Text = moSelectedServer.Status
            Me.ResumeLayout()
            Me.Focus()
            Me.Cursor = Cursors.Default
        Catch oException As Exception
            ' Restored here too, since an exception skips the reset at the end of the Try.
            Me.Cursor = Cursors.Default
            PresentError(oException, "", "")
        End Try
    End Function

#End Region

#Region " User Events "

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Try

            ' Toggling twice still raises the flag, so the same value may be written back.
            If Me.mbAutoStartChanged Then
                Me.Cursor = Cursors.WaitCursor
                moSelectedServer.AutoStart = Me.chkAutoStart.Checked
                Me.Cursor = Cursors.Default
            End If
            Me.Hide()
        Catch oException As Exception
            PresentError(oException, "", "")
        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Try
            Me.Hide()
        Catch oException As Exception
            PresentError(oException, "", "")
        End Try
    End Sub

    Private Sub chkAutoStart_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAutoStart.CheckedChanged
        mbAutoStartChanged = True
    End Sub

#End Region

End Class
