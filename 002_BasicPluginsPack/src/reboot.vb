' Reboots the machine. AdjustToken first adjusts the SeShutdownPrivilege entry of this process's
' token, because ExitWindowsEx needs that privilege for the request to be allowed.
Imports System.Runtime.InteropServices
<gfCore.Group("machine"), System.ComponentModel.Description("Reboot the machine")> _
Public Class reboot
    Inherits gfCore.gfAction
    Public Overloads Function Execute() As eReturnCode
        Try
            Raise_Message(String.Format("{0}", ClassName), gfInterface.egfMessageCodes.Information_Low)
            AdjustToken()
            ' This must come after AdjustToken, because the shutdown call depends on the privilege
            ' already being set in the token.
            NativeWIN32.ExitWindowsEx(7, &HFFFF)
            Execute = eReturnCode.Return_KeepProcessing
        Catch ex As System.Exception
            Raise_Error(gfInterface.Utils.FormatError(ex))
        End Try
    End Function

    Private Sub AdjustToken()
        Dim hdlProcessHandle As Integer
        Dim hdlTokenHandle As Integer
        Dim tmpLuid As NativeWIN32.LUID
        Dim tkp As NativeWIN32.TOKEN_PRIVILEGES
        Dim tkpNewButIgnored As NativeWIN32.TOKEN_PRIVILEGES
        Dim lBufferNeeded As Integer

        ' Get the current process handle
        hdlProcessHandle = NativeWIN32.GetCurrentProcess()

        ' Get the process token.
        NativeWIN32.OpenProcessToken(hdlProcessHandle, &H20 Or &H8, hdlTokenHandle)

        ' Get the locally unique identifier (LUID).  
        NativeWIN32.LookupPrivilegeValue("", "SeShutdownPrivilege", tmpLuid)

        ' One privilege entry holds the looked-up identifier. The previous state and required size
        ' come back in tkpNewButIgnored and lBufferNeeded, which are not read.
        tkp.PrivilegeCount = 1
        tkp.TheLuid = tmpLuid
        tkp.Attributes = 2

        ' Adjust the security privilege to the process.
        NativeWIN32.AdjustTokenPrivileges(hdlTokenHandle, 0, tkp, Len(tkpNewButIgnored), tkpNewButIgnored, lBufferNeeded)
    End Sub
End Class
