''' <summary>
''' Modal error dialog that shows a caption, a message and help text, and, when an exception is
''' given, its details in a part revealed by resizing the form. The full constructor fills the
''' controls and keeps the exception and mail address for the button handlers. The Details button
''' toggles the height between the two constants. The report buttons write the report to
''' ExtendedErrorHandler.DefaultReportFile and then either mail it or open it in Notepad. The
''' parameterless constructor leaves mEx and msEmailTo unset.
''' </summary>
Public Class frmError

#Region "Private Data"
    Private Const extened_height As Integer = 360
    Private Const unextended_height As Integer = 200

#End Region

    Sub New(ByVal sCaption As String, ByVal sError As String, ByVal sHelp As String, ByVal ex As System.Exception, ByVal sEmailTo As String)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        Me.Text = sCaption
        ' A Nothing or empty message falls back to the exception's message, because VB compares
        ' Nothing as equal to an empty string.
        If sError = "" AndAlso Not ex Is Nothing Then
            sError = ex.Message
        End If

        Me.lblError.Text = sError
        Me.lblHelp.Text = sHelp

        Dim sDetails As String = ""
        If Not ex Is Nothing Then
            sDetails = ex.Message & vbNewLine & vbNewLine & ex.StackTrace
            ' Only the first inner exception is added here; deeper levels appear only in the
            ' generated report.
            If Not ex.InnerException Is Nothing Then
                sDetails &= _
                    vbNewLine & "Innner exception:" & vbNewLine & _
                    ex.InnerException.Message & vbNewLine & _
                    ex.InnerException.StackTrace
            End If
        End If

        Me.txtDetails.Text = sDetails
        Me.mEx = ex
        Me.cmdDetails.Visible = Not ex Is Nothing
        ' Only Nothing hides the Report button; an empty address still shows it.
        Me.cmdReport.Visible = Not sEmailTo Is Nothing
        Me.msEmailTo = sEmailTo

        Me.Height = unextended_height

    End Sub

    Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

#Region "Private Data"

    Private mbExtened As Boolean = False
    Private msEmailTo As String
    Private mEx As Exception
#End Region



    Private Sub frmError_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub cmdDetails_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDetails.Click
        mbExtened = Not mbExtened
        If mbExtened Then
            Me.cmdDetails.Text = "<< Hide"
            Me.Height = extened_height
        Else
            Me.cmdDetails.Text = "Details >>"
            Me.Height = unextended_height
        End If

    End Sub

    Private Sub cmdReport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdReport.Click
        Me.Cursor = Cursors.WaitCursor
        Dim sReportFile As String
        sReportFile = ExtendedErrorHandler.DefaultReportFile
        ' With no exception, mEx is Nothing, and the error section of the report records that it
        ' could not retrieve information.
        ExtendedErrorHandler.GenerateErrorReport(mEx, sReportFile)
        ExtendedErrorHandler.SendEmail(msEmailTo, "Error Report", "Please find attached details of the error.", sReportFile)
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub cmdViewReport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdViewReport.Click
        Me.Cursor = Cursors.WaitCursor
        Dim sReportFile As String
        sReportFile = ExtendedErrorHandler.DefaultReportFile
        ' The report is rebuilt on every click, replacing any earlier file.
        ExtendedErrorHandler.GenerateErrorReport(mEx, sReportFile)
        ' The report path is passed to Notepad as its argument; where Notepad cannot be started
        ' the failure is presented as any other, and the designer carries on.
        Try
            Process.Start("Notepad.exe ", sReportFile)
        Catch ex As Exception
            ui.PresentError(ex, "", "")
        End Try
        Me.Cursor = Cursors.Default

    End Sub

End Class
