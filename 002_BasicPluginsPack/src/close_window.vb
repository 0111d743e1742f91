''' <summary>
''' Asks a window to close by sending it WM_SYSCOMMAND with SC_CLOSE, the same request as the window
''' menu's Close command. SendMessage waits until the window has handled it. The action returns
''' Return_KeepProcessing once the send returns, or raises the error and returns
''' Return_StopProcessingThis if it throws.
''' </summary>
<gfCore.Group("applications"), System.ComponentModel.Description("Close a window by sending a close message")> Public Class close_window
    Inherits gfCore.gfAction
    Public Overloads Function Execute(<System.ComponentModel.Description("Window handle")> ByVal Window_Handle As IntPtr) As eReturnCode
        Execute = eReturnCode.Return_StopProcessingThis
        Try
            Raise_Message(String.Format("{0} WINDOW {1}", ClassName, Window_Handle.ToString), gfInterface.egfMessageCodes.Information_Low)
            NativeWIN32.SendMessage(Window_Handle, NativeWIN32.WM_SYSCOMMAND, NativeWIN32.SC_CLOSE, IntPtr.Zero)
            Execute = eReturnCode.Return_KeepProcessing
        Catch ex As System.Exception
            Raise_Error(gfInterface.Utils.FormatError(ex))
        End Try

    End Function
End Class
