Imports System.Management

''' <summary>
''' The machine's operating system, processor and memory, read through WMI.
''' </summary>
Public Class sysInfoWMI
  Implements iSysInfo

#Region " iSysInfo implementation "

  Public Sub Report(ByRef sbReport As System.Text.StringBuilder) Implements iSysInfo.Report
    ' As in the other sections, any failure (no WMI on this machine) adds one fixed line.
    Try
      sbReport.Append("WMI information" & vbCrLf)
      sbReport.Append("---------------------------------------" & vbCrLf)
      AppendQuery(sbReport, "SELECT Caption, Version, ServicePackMajorVersion FROM Win32_OperatingSystem")
      AppendQuery(sbReport, "SELECT Manufacturer, Model, TotalPhysicalMemory FROM Win32_ComputerSystem")
      AppendQuery(sbReport, "SELECT Name, MaxClockSpeed FROM Win32_Processor")
      sbReport.Append(vbCrLf)
    Catch ex As Exception
      sbReport.Append("Could not retrieve information." & vbCrLf)
    End Try
  End Sub

#End Region

  Private Sub AppendQuery(ByRef sbReport As System.Text.StringBuilder, ByVal sQuery As String)
    Using oSearcher As New ManagementObjectSearcher(sQuery)
      For Each oObject As ManagementObject In oSearcher.Get()
        For Each oProperty As PropertyData In oObject.Properties
          sbReport.Append(oProperty.Name & " = " & gfInterface.Utils.safeCString(oProperty.Value) & vbCrLf)
        Next
      Next
    End Using
  End Sub

End Class
