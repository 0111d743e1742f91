' Reports system information as plain text sections appended to a caller-supplied StringBuilder.
' One class adds the host name from Dns, and the other adds the ui version and then lets
' ui.mainForm append its own report into the same builder. Each Report catches any exception and
' appends a fallback line, and whatever text was appended before the failure stays in the builder.
Imports System.Net

Public Class sysinfoNet
  Implements iSysInfo

#Region " iSysInfo implementation "

  Public ReadOnly Property ComputerName() As String
    Get
      Return Dns.GetHostName()
    End Get
  End Property


  Public Sub Report(ByRef sbReport As System.Text.StringBuilder) Implements iSysInfo.Report
    Try
      With Me
        sbReport.Append("System.Net information" & vbCrLf)
        sbReport.Append("---------------------------------------" & vbCrLf)
        sbReport.Append("Computer Name = " & .ComputerName & vbCrLf)
        sbReport.Append(vbCrLf)
      End With
    Catch ex As Exception
      sbReport.Append("Could not retrieve information." & vbCrLf)
    End Try
  End Sub

#End Region


End Class

Public Class sysInfoNORROFEN
  Implements iSysInfo

#Region " iSysInfo implementation "

  Public Sub Report(ByRef sbReport As System.Text.StringBuilder) Implements iSysInfo.Report
    Try

      sbReport.Append("NORROFEN information" & vbCrLf)
      sbReport.Append("----------------------------------" & vbCrLf)
      sbReport.Append(" Version = " & ui.version & vbCrLf)
      ' mainForm.Report writes into the same builder, so its text lands between the version line
      ' and the closing blank line.
      Call ui.mainForm.Report(sbReport)
      sbReport.Append(vbCrLf)
    Catch ex As Exception
      sbReport.Append("Could not retrieve information." & vbCrLf)
    End Try

  End Sub
#End Region

End Class
