Imports System.Net

Public Class frmServers
    Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Private Sub frmServers_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Desktop edition forces a checked, locked Virtual Server box; other editions start it
        ' unchecked and editable.
        lblDesktop.Visible = (ui.edition = ui.eEdition.Desktop)
        chkLocal.Enabled = (lblDesktop.Visible = False)
        chkLocal.Checked = lblDesktop.Visible
        txtServer.Text = ""
    End Sub

    ReadOnly Property Server() As String
        Get
            Return txtServer.Text
        End Get
    End Property

    ReadOnly Property Local() As Boolean
        Get
            Return chkLocal.Checked
        End Get
    End Property

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        ' Only an empty box prompts; whitespace counts as a name.
        If txtServer.Text.Length = 0 Then
            ' Answering No leaves DialogResult unset, so the dialog stays open for another entry.
            If MsgBox("You have not entered a server name." & vbNewLine & _
                    "Would you like to connect to the NORROFEN Engine on the local machine?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                txtServer.Text = Dns.GetHostName
                Me.DialogResult = DialogResult.OK
            End If
        Else
            Me.DialogResult = DialogResult.OK
        End If
    End Sub

End Class
