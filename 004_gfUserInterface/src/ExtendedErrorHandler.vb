' Builds a plain-text error report from a fixed list of iSysInfo sections, saves it to a file,
' mails it and shows the error dialog. The string overload of GenerateErrorReport fills one
' StringBuilder section by section, the file overload writes that text to a path, and SendEmail
' attaches a file at a path. frmError calls the file overload with DefaultReportFile before
' SendEmail, so the attachment is expected to be a freshly written report.
Imports System.Text
Imports System.IO
Imports System.Windows.Forms

Public Class ExtendedErrorHandler

    ''' <summary>
    ''' Shows frmError modally and disposes it once the dialog closes, because a form shown with
    ''' ShowDialog is not disposed on close; the dialog's result is returned.
    ''' </summary>
    Public Shared Function ShowError(ByVal sCaption As String, ByRef sErrorMessage As String, ByVal sHelpText As String, ByRef Ex As Exception, Optional ByRef hOwner As IWin32Window = Nothing, Optional ByVal sEmailTo As String = Nothing) As DialogResult
        Dim frm As New frmError(sCaption, sErrorMessage, sHelpText, Ex, sEmailTo)
        Dim Result As DialogResult
        Result = frm.ShowDialog(hOwner)
        frm.Dispose()
        ShowError = Result
    End Function

    Public Shared Function GenerateErrorReport(ByVal ex As Exception) As String
        Dim alInfo As New ArrayList
        alInfo.Add(New sysInfoError(ex))
        alInfo.Add(New sysInfoGeneral)
        alInfo.Add(New sysinfoNet)
        alInfo.Add(New sysInfoWMI)
        alInfo.Add(New sysInfoNORROFEN)

        Dim hInfo As iSysInfo
        Dim sbReport As New StringBuilder
        sbReport.Append("Error Report Generated " & Now.ToString("dd-MMM-yy HH:mm") & vbNewLine)
        sbReport.Append("-----------------------------------------------------" & vbNewLine)

        ' Each section reports inside its own empty Catch, so a section that throws keeps whatever
        ' it already appended and the remaining sections still run.
        For Each hInfo In alInfo
            Try
                hInfo.Report(sbReport)
            Catch
            End Try
        Next

        Return sbReport.ToString
    End Function

    Public Shared Sub SendEmail(ByVal sToAddress As String, ByVal sSubject As String, _
     ByVal sBody As String, Optional ByVal sAttachmentFile As String = "")
        Try
            Dim mailMsg As New Web.Mail.MailMessage
            Dim mailAttach As Web.Mail.MailAttachment

            mailMsg.BodyFormat = Web.Mail.MailFormat.Text
            mailMsg.To = sToAddress
            mailMsg.From = "NORROFEN"
            mailMsg.Subject = sSubject
            mailMsg.Body = sBody
            If sAttachmentFile <> "" Then
                mailAttach = New Web.Mail.MailAttachment(sAttachmentFile)
                mailMsg.Attachments.Add(mailAttach)
            End If

            Web.Mail.SmtpMail.Send(mailMsg)
            mailMsg = Nothing
            MsgBox("The report has been sent via e-mail.")
        Catch ex As Exception
            ' Any failure ends here, including a bad attachment path; the text assumes the caller
            ' already saved the report at sAttachmentFile.
            MsgBox("Could not send the report automatically." & vbNewLine & _
              "The report has been saved to " & sAttachmentFile & vbNewLine & _
              "Please email the file to " & sToAddress)
        End Try
    End Sub

    Public Shared ReadOnly Property DefaultReportFile() As String
        Get
            ' Places the report in the root of the executable's drive; for example, an executable
            ' under C:\Apps gives C:\error_report.txt.
            Return System.IO.Path.GetPathRoot(Application.ExecutablePath) & "error_report.txt"
        End Get
    End Property

    Public Shared Sub GenerateErrorReport(ByVal oEx As Exception, ByVal sReportFile As String)
        Try
            Dim sReport As String = GenerateErrorReport(oEx)
            Dim sw As StreamWriter

            If File.Exists(sReportFile) Then
                File.Delete(sReportFile)
            End If

            sw = File.CreateText(sReportFile)
            Try
                sw.Write(sReport)
            Finally
                ' Finally closes the writer even when Write throws; the outer Catch then shows the
                ' failure.
                sw.Close()
            End Try

        Catch ex As Exception
            MsgBox("Could not generate an error report.")
        End Try

    End Sub


End Class
