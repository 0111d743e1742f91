' Report sections for the error report: each iSysInfo implementation appends a titled block to a
' StringBuilder passed in by the caller. sysInfoError writes an exception and, recursively, its
' inner exceptions. sysInfoGeneral writes operating system, hardware, user, drive and environment
' details read from Environment and SystemInformation. Both catch any failure inside Report and
' append a fallback line instead, so a caller that builds a report from several sections is not
' interrupted.
#Region " Namespaces "

Imports System.Text
Imports System.Windows.Forms

#End Region

''' <summary>
''' Implementations append to the shared builder in place; callers pass one builder through every
''' section in turn, so the order of calls sets the order of sections.
''' </summary>
Public Interface iSysInfo
    Sub Report(ByRef sbReport As StringBuilder)
End Interface

Public Class sysInfoError
    Implements iSysInfo

    Private Const LINE2 As String = "----------------------------------"
    Private mEx As Exception

#Region " Constructors "

    Public Sub New(ByVal ex As Exception)
        mEx = ex
    End Sub

#End Region


    Public Sub Report(ByRef sbReport As StringBuilder) Implements iSysInfo.Report

        Try
            With mEx
                sbReport.Append("Error information" & vbNewLine)
                sbReport.Append(LINE2 & vbNewLine)

                ' When mEx is Nothing, the heading and rule are already written when .Message
                ' throws, so the block is just those two lines followed by the fallback line.
                sbReport.Append("Message = " & .Message & vbNewLine)
                sbReport.Append("Source = " & .Source & vbNewLine)
                sbReport.Append("Stack Trace = " & .StackTrace & vbNewLine)

                ' Inner exceptions are reported by a new sysInfoError on the same builder, so a
                ' chain of depth n yields n heading blocks, each nested before the outer level's
                ' closing blank line.
                If Not .InnerException Is Nothing Then
                    Dim si As New sysInfoError(.InnerException)
                    si.Report(sbReport)
                    si = Nothing
                End If

                sbReport.Append(vbNewLine)
            End With
        Catch ex As Exception
            sbReport.Append("Could not retrieve information." & vbNewLine)
        End Try

    End Sub


End Class

Public Class sysInfoGeneral
    Implements iSysInfo

#Region "Private Data"
    Private Const LINE2 As String = "---------------------------------------"

#End Region


#Region " OS Information"

    ''' <summary>
    ''' Maps Environment.OSVersion to a short label; for example, Win32NT with version 5.1 gives
    ''' WinXP. NT major versions other than 3, 4 or 5 give Unknown. A 5.x minor outside 0 to 2, or a
    ''' platform not listed, assigns nothing, so the property returns Nothing and appears as an
    ''' empty value in the report.
    ''' </summary>
    Public ReadOnly Property OSVersion() As String
        Get
            With System.Environment.OSVersion
                Select Case .Platform
                    Case PlatformID.Win32S
                        OSVersion = "Win 3.1"
                    Case PlatformID.Win32Windows
                        Select Case .Version.Minor
                            Case 0
                                OSVersion = "Win95"
                            Case 10
                                OSVersion = "Win98"
                            Case 90
                                OSVersion = "WinME"
                            Case Else
                                OSVersion = "Unknown"
                        End Select
                    Case PlatformID.Win32NT
                        Select Case .Version.Major
                            Case 3
                                OSVersion = "NT 3.51"
                            Case 4
                                OSVersion = "NT 4.0"
                            Case 5
                                Select Case .Version.Minor
                                    Case 0
                                        OSVersion = "Win2000"
                                    Case 1
                                        OSVersion = "WinXP"
                                    Case 2
                                        OSVersion = "Win2003"
                                End Select
                            Case Else
                                OSVersion = "Unknown"
                        End Select
                    Case PlatformID.WinCE
                        OSVersion = "Win CE"
                End Select
            End With
        End Get
    End Property

    Public ReadOnly Property LogicalDrives() As String()
        Get
            ' Drive root names, such as C:\, as returned by the runtime.
            Return Environment.GetLogicalDrives()
        End Get
    End Property


    Public ReadOnly Property EnvironmentVariables() As System.Collections.IDictionary
        Get
            Return Environment.GetEnvironmentVariables()
        End Get
    End Property


#End Region

#Region "System Security "

    ''' <summary>
    ''' Each member below passes one SystemInformation value through, converting sizes, rectangles
    ''' and the boot mode to their ToString text.
    ''' </summary>
    Public Function BootMode() As String
        Return SystemInformation.BootMode.ToString
    End Function

    Public Function ComputerName() As String
        Return SystemInformation.ComputerName
    End Function

    Public Function DBCSEnabled() As Boolean
        Return SystemInformation.DbcsEnabled
    End Function

    Public Function MenuFontName() As String
        Return SystemInformation.MenuFont.FontFamily.Name
    End Function

    Public Function MenuFontSize() As Integer
        ' Font size is a Single; CInt rounds to the nearest integer with halves going to even, so
        ' 8.25 gives 8.
        Return CInt(SystemInformation.MenuFont.Size)
    End Function

    Public Function MenuHeight() As Integer
        Return SystemInformation.MenuHeight
    End Function

    Public Function MidEastEnabled() As Boolean
        Return SystemInformation.MidEastEnabled
    End Function

    Public Function MonitorCount() As Integer
        Return SystemInformation.MonitorCount
    End Function

    Public Function MouseButtons() As Integer
        Return SystemInformation.MouseButtons
    End Function

    Public Function MousePresent() As Boolean
        Return SystemInformation.MousePresent
    End Function

    Public Function MouseWheelPresent() As Boolean
        Return SystemInformation.MouseWheelPresent
    End Function

    Public Function isConnectedToNetwork() As Boolean
        Return SystemInformation.Network
    End Function

    Public Function PenWindows() As Boolean
        Return SystemInformation.PenWindows
    End Function

    Public Function PrimaryMonitorSize() As String
        Return SystemInformation.PrimaryMonitorSize.ToString
    End Function

    Public Function Secure() As Boolean
        Return SystemInformation.Secure
    End Function

    Public Function UserDomainName() As String
        Return SystemInformation.UserDomainName
    End Function

    Public Function UserInteractive() As Boolean
        Return SystemInformation.UserInteractive
    End Function

    Public Function UserName() As String
        Return SystemInformation.UserName
    End Function

    Public Function WorkingArea() As String
        Return SystemInformation.WorkingArea.ToString
    End Function
#End Region

    ''' <summary>
    ''' Writes the fields in a fixed order; the first exception stops the section, keeping the lines
    ''' already appended and adding the fallback line.
    ''' </summary>
    Public Sub Report(ByRef sbReport As StringBuilder) Implements iSysInfo.Report
        Try
            With Me
                sbReport.Append("General System Information" & vbNewLine)
                sbReport.Append(LINE2 & vbNewLine)

                sbReport.Append("Operating System = " & .OSVersion & vbNewLine)

                sbReport.Append("Boot Mode: " & .BootMode & vbNewLine)
                sbReport.Append("Computer Name: " & .ComputerName & vbNewLine)
                ' Boolean values concatenate as True or False.
                sbReport.Append("Double Byte Character Set Enabled: " & .DBCSEnabled & vbNewLine)
                sbReport.Append("Network Connection Present: " & .isConnectedToNetwork & vbNewLine)
                sbReport.Append("Hebrew and Arabic supported: " & .MidEastEnabled & vbNewLine)
                sbReport.Append("# of attached monitors: " & .MonitorCount & vbNewLine)
                sbReport.Append("Is mouse  present: " & .MousePresent & vbNewLine)
                sbReport.Append("Is mouse wheel present: " & .MouseWheelPresent & vbNewLine)
                sbReport.Append("# of mouse buttons: " & .MouseButtons & vbNewLine)
                sbReport.Append("Is Pen Windows Supported: " & .PenWindows & vbNewLine)
                sbReport.Append("Primary Monitor Size: " & .PrimaryMonitorSize & vbNewLine)
                sbReport.Append("Is OS Security Present:" & .Secure & vbNewLine)
                sbReport.Append("Domain Name: " & .UserDomainName & vbNewLine)
                sbReport.Append("User Name: " & .UserName & vbNewLine)
                sbReport.Append("Current process running in user interactive mode:" & .UserInteractive & vbNewLine)
                sbReport.Append("Working Area: " & .WorkingArea & vbNewLine)

                sbReport.Append("Logical Drives: ")
                ' Every drive is followed by a comma and a space, including the last, giving for
                ' example "C:\, D:\, " before the line break.
                For Each sDrive As String In LogicalDrives
                    sbReport.Append(sDrive & ", ")
                Next
                sbReport.Append(vbNewLine)

                sbReport.Append("Environment Variables: " & vbNewLine)
                ' Each variable goes on its own line with a one-space indent, in whatever order
                ' the dictionary enumerates them, which is not sorted.
                For Each de As DictionaryEntry In EnvironmentVariables
                    sbReport.Append(" " & de.Key & "=" & de.Value & vbNewLine)
                Next

                sbReport.Append(vbNewLine)
            End With
        Catch ex As Exception
            sbReport.Append("Could not retrieve information." & vbNewLine)
        End Try

    End Sub

End Class
