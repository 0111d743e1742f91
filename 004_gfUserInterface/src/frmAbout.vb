Option Strict On
Option Explicit On 
Imports Microsoft.Win32
Imports System.IO

Partial Public Class frmAbout
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Legal text shown read-only in txtCopyright during Load; vbCrLf pairs leave a blank line
    ''' between paragraphs.
    ''' </summary>
    Const copyright As String = "© Copyright 2004 BelveTia All Rights Reserved." & vbCrLf & vbCrLf & _
    "Under copyright laws, neither the documentation nor the software may be copied, photocopied, reproduced, " & _
    "translated, or reduced to any electronic medium or machine-readable form, in whole or in part, without the " & _
    "prior written consent of BelveTia, except in the manner described in the documentation. " & vbCrLf & vbCrLf & _
    "Microsoft, Windows, Windows NT, Office, Visual Basic, Visual Studio, Exchange, Outlook, Active Directory, InfoPath, SharePoint, and .NET are registered trademarks or trademarks " & _
    "of Microsoft Corporation." & vbCrLf & vbCrLf & _
    "Pitstop and Pitstop Server are registered trademarks or trademarks of Enfocus Software." & vbCrLf & vbCrLf & _
    "BelveTia does not make any warranties, express or implied, including without limitation the " & _
    "implied warranties of merchantability and fitness for a particular purpose, regarding the software. In The " & _
    "Garden Software does not warrant, guarantee, or make any representations regarding the use or the results " & _
    "from the use of the software in terms of its correctness, accuracy, reliability, currentness, or otherwise. " & _
    "You assume the entire risk as to the results and performance of the software. The exclusion of implied " & _
    "warranties is not permitted by some jurisdictions. Therefore, the above exclusion may not apply to you." & vbCrLf & vbCrLf & _
    "In any event, BelveTia, its directors, officers, employees, or agents will not be liable to you " & _
    "for any consequential, incidental, or indirect damages (including damages for loss of business profits, " & _
    "business interruption, loss of business information, and the like) arising out of using or inability using " & _
    "the software even if BelveTia has been advised of the possibility of such damages. Some " & _
    "jurisdictions do not allow the exclusion or limitation of liability for consequential or incidental damages, " & _
    "and the above limitations may not apply to you."

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' Used instead of ShowDialog so that the caller's startup code keeps running while the form
    ''' stays on top.
    ''' </summary>
    Public Sub DisplayAsSplash()
        Me.Text = "Welcome to NORROFEN"
        Me.TopMost = True

        Me.Show()
        ' Pumps pending messages so the modeless form paints now rather than after the caller's
        ' next long-running step.
        Application.DoEvents()
        ' The button stays hidden until cmdAnother_Click, or a failed Close in the timer handler,
        ' shows it again, so the user normally waits for the timer.
        Me.cmdClose.Visible = False
        ' 10000 ms closes the splash after ten seconds unless cmdAnother_Click stops the timer
        ' first.
        Me.timAutoClose.Interval = 10000
        timAutoClose.Start()
    End Sub

    ''' <summary>
    ''' Sets the registration labels from the current state; lnkRegister_LinkClicked calls it again
    ''' after a successful registration.
    ''' </summary>
    Private Sub ShowSettings()
        Dim ExpiryDate As DateTime
        Select Case Registration.getRegistrationState(ExpiryDate)
            ' An active registration changes no labels.
            Case Registration.eRegistrationState.active
            Case Registration.eRegistrationState.expired
                lblExpired.Visible = True
            Case Registration.eRegistrationState.unregistered
                lblExpired.Visible = False
                ' DateDiff counts day boundaries from now to ExpiryDate, as filled by
                ' getRegistrationState. An expiry three days ahead shows 3, and a date already
                ' passed shows a negative number.
                lblDaysRemaining.Text = CStr(DateDiff(DateInterval.Day, Now(), ExpiryDate))
        End Select

    End Sub

    ''' <summary>
    ''' Any failure is reported through ui.PresentError rather than thrown, so the form still opens
    ''' with whatever fields were set before the error.
    ''' </summary>
    Private Sub frmAbout_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try

            Me.lblVersion.Text = "Version " & ui.version
            Me.lblEdition.Text = gfInterface.Utils.GetEnumName(ui.edition) & " Edition"
            Me.txtCopyright.Text = copyright

            DisplayTip()
            ShowSettings()

            ' Opens on the first tab whatever tab the designer left selected.
            Me.tabAbout.SelectedIndex = 0
        Catch ex As Exception
            ui.PresentError(ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' The resource entry "tip" holds the tip count. The chosen number is appended to "tip" to form
    ''' the key of one tip, so tips must be stored as numbered entries.
    ''' </summary>
    Private Sub DisplayTip()
        Dim resManager As Resources.ResourceManager
        Dim strTip As String
        resManager = New Resources.ResourceManager("gfUserInterface.gfUserInterface", System.Reflection.Assembly.GetExecutingAssembly)
        ' safeCInt turns the stored count text into the Integer bound that RandomNumber takes.
        Dim MaxTip As Integer = gfInterface.Utils.safeCInt(resManager.GetString("tip"))
        Dim TipNumber As Integer = gfInterface.Utils.RandomNumber(MaxTip)
        strTip = resManager.GetString("tip" & CStr(TipNumber))
        Me.lblTipOfTheDay.Text = strTip
    End Sub

    ''' <summary>
    ''' Requests a release code by email; the code comes from Registration.GetRegistrationCode.
    ''' </summary>
    Private Sub lnkSendEmail_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkSendEmail.LinkClicked
        Try
            Dim code As String = Registration.GetRegistrationCode

            MessageBox.Show("Please note that we can only send a Release Code after payment has been authenticated." + Microsoft.VisualBasic.vbCrLf + "If your email does not appear, please create a new mail message and paste in the registration code.")
            ' Wrapped in # like the body text, so the user can paste the code by hand if the mail
            ' client fills nothing in.
            Clipboard.SetDataObject("#" & code & "#")
            ' Process.Start passes the mailto URI to the shell, which opens the default mail
            ' client with the subject and body from the query string.
            System.Diagnostics.Process.Start("Mailto:registration@belvetia.example?subject=NORROFEN " & ui.version & " Registration Request" & "&body=Registration Code: #" & code + "#")
        Catch ex As Exception
            ui.PresentError(ex, "", "")
        End Try
    End Sub

    Private Sub lnkSupport_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkSupport.LinkClicked
        Try
            Dim code As String = Registration.GetRegistrationCode
            ' Copies the code for pasting even though the body already contains it without the #
            ' wrapping.
            Clipboard.SetDataObject("#" & code & "#")
            System.Diagnostics.Process.Start("Mailto:support@belvetia.example?subject=NORROFEN " & ui.version & " Support Request" & "&body=" & code & vbCrLf & "Problem Description:")
        Catch ex As Exception
            ui.PresentError(ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' The code must arrive wrapped in #, as sent by email. For example, "#ABC#" has length 5, and
    ''' Substring(1, 3) stores "ABC".
    ''' </summary>
    Private Sub lnkRegister_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkRegister.LinkClicked
        Try
            If Me.txtReleaseCode.Text.Length = 0 Then
                MessageBox.Show("Please copy the release code provided - including # symbols into the box.")
                txtReleaseCode.Focus()
            Else
                ' Trim removes spaces picked up by copy and paste, which would otherwise make the
                ' # checks fail.
                Dim txt As String = txtReleaseCode.Text.Trim
                If txt.StartsWith("#") AndAlso txt.EndsWith("#") Then
                    Registration.setReleaseCode(txt.Substring(1, txt.Length - 2))
                    ' State is read again after setReleaseCode to confirm the stored code. The
                    ' literal date only fills the parameter, and any expiry it returns is not used
                    ' here.
                    If Registration.getRegistrationState(#1/1/1900#) = Registration.eRegistrationState.active Then
                        MessageBox.Show("NORROFEN has been registered successfully." + vbCrLf + vbCrLf + _
                                        "Thank you for choosing NORROFEN.  For technical support, click the link below.")
                        ShowSettings()
                    Else
                        MessageBox.Show("The Release Code is invalid.  Please make sure you are entering the code on the correct machine." + _
                        vbCrLf + vbCrLf)
                    End If
                Else
                    MessageBox.Show("Please copy the release code provided - including # symbols into the box.")
                    txtReleaseCode.Focus()
                End If
            End If
        Catch ex As Exception
            ui.PresentError(ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Stops the auto-close so the splash stays open while the new tip is read, and shows Close
    ''' because the splash hid it.
    ''' </summary>
    Private Sub cmdAnother_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAnother.Click
        Try
            timAutoClose.Stop()
            Me.cmdClose.Visible = True
            DisplayTip()
        Catch ex As Exception
            ui.PresentError(ex, "", "")
        End Try
    End Sub

    Private Sub LinkLabel1_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        Try
            Dim code As String = Registration.GetRegistrationCode
            ' Unlike lnkSupport_LinkClicked, nothing goes to the clipboard; the code appears only
            ' in the mail body.
            System.Diagnostics.Process.Start("Mailto:helpdesk@belvetia.example?subject=NORROFEN " & ui.version & " Support Request" & "&body=" & code & vbCrLf & "Problem Description:")
        Catch ex As Exception
            ui.PresentError(ex, "", "")
        End Try
    End Sub

    ' Shown as a splash the form is modeless, where Close's DialogResult alone does not close it.
    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Fires only once the timer is started, which DisplayAsSplash does.
    ''' </summary>
    Private Sub timAutoClose_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timAutoClose.Tick
        Try
            Me.Close()
        Catch ex As Exception
            ui.PresentError(ex, "", "")
            ' If Close fails, the button is shown so the user can still dismiss the form by hand.
            Me.cmdClose.Visible = True
        End Try
    End Sub

End Class
