''' <summary>
''' Timer trigger that repeats a FindWindows search built once in Start, with RunWhen set to call
''' OnTimer every Run_Every seconds. A tick searches only after msDontCheckUntil has passed, and
''' because that starts at DateTime zero, the first tick always searches. When nothing is found,
''' on_not_found is raised on every tick and no pause is set. After a hit, the next search waits
''' Check_Again_After seconds. With Run_Every 10 and Check_Again_After 25, a hit at 0 s skips the
''' ticks at 10 s and 20 s and searches again at 30 s. A window that stays open is reported again on
''' every search.
''' </summary>
<System.ComponentModel.Description("Fires when a window is opened")> <gfCore.Group("applications")> Public Class window_opens
    Inherits gfCore.gfTrigger
    Private moFindWindows As FindWindows
    Private msDontCheckUntil As DateTime
    Private miCheckAgainAfter As Integer
    <System.ComponentModel.Description("Raised for each window that was found")> Public for_each_window As New gfCore.gfEventClass("for_each_window")
    <System.ComponentModel.Description("Raised if the window wasn't found")> Public on_not_found As New gfCore.gfEventClass("on_not_found")
    <System.ComponentModel.Description("References matching window")> Public found_window_handle As New gfCore.gfValueClass("found_window_handle")
    <System.ComponentModel.Description("The window's caption")> Public found_window_caption As New gfCore.gfValueClass("found_window_caption")
    <System.ComponentModel.Description("The window's class name")> Public found_window_class As New gfCore.gfValueClass("found_window_class")
    <System.ComponentModel.Description("The text of the window's child controls")> Public found_window_text As New gfCore.gfValueClass("found_window_text")
    <System.ComponentModel.Description("Process Id of the matching window")> Public found_window_process_id As New gfCore.gfValueClass("found_window_process_id")
    <System.ComponentModel.Description("The text of the parent window's child controls")> Public found_parent_window_text As New gfCore.gfValueClass("found_parent_window_text")

    Public Overloads Function Start(<System.ComponentModel.Description("The application's name (as displayed in the Process tab of TaskManager). May include wild cards.")> _
    ByVal Application_Name As String, _
     <System.ComponentModel.Description("Caption of the Window (may include wildcards)")> Optional ByVal Window_Caption As String = "", _
     <System.ComponentModel.Description("Classname of the Window (may include wildcards)")> Optional ByVal Window_Class As String = "", _
     <System.ComponentModel.Description("Include any child windows containing this text in the {window_text} value.")> Optional ByVal Window_Text As String = "", _
     <System.ComponentModel.Description("Include any child windows or the parent window, which contain this text, in the {parent_window_text} value.")> Optional ByVal Parent_Window_Text As String = "", _
     <gfCore.Units("seconds"), System.ComponentModel.Description("How often to check processes")> Optional ByVal Run_Every As Integer = 10, _
     <gfCore.Units("seconds"), System.ComponentModel.Description("When the process has stopped, how long to wait before checking again")> Optional ByVal Check_Again_After As Integer = 5, _
     <System.ComponentModel.Description("Delimiter for the {window_text} value.")> Optional ByVal Text_Delimiter As String = " " _
     ) As eReturnCode


        Start = eReturnCode.Started_OK
        Try
            moFindWindows = New FindWindows(Application_Name, Window_Caption, Window_Class, Window_Text, Parent_Window_Text, Text_Delimiter)
            msDontCheckUntil = New DateTime(0)
            miCheckAgainAfter = Check_Again_After
            RunWhen = ("EVERY " & Run_Every & "s")
            Raise_Message(String.Format("{0}: Checking for {1}", ClassName, Application_Name), gfInterface.egfMessageCodes.Information_Low)
        Catch ex As System.Exception
            Raise_Message(gfInterface.Utils.FormatError(ex), gfInterface.egfMessageCodes.Err)

        End Try
    End Function
    Public Overloads Overrides Sub OnTimer()
        If msDontCheckUntil < Now Then
            Dim oFoundWindows As ArrayList = moFindWindows.Find
            If oFoundWindows.Count = 0 Then
                Raise_Event(on_not_found, Nothing)
            Else
                ' As in application_starts, the next search waits Check_Again_After seconds.
                msDontCheckUntil = Now().AddSeconds(miCheckAgainAfter)
                Dim oWindow As found_window
                For Each oWindow In oFoundWindows
                    Raise_SetValue(found_window_process_id, oWindow.miProcessId, False, False)
                    Raise_SetValue(found_window_handle, oWindow.mipWindowHandle, False, False)
                    Raise_SetValue(found_window_caption, oWindow.msWindowCaption, False, False)
                    Raise_SetValue(found_window_class, oWindow.msWindowClass, False, False)
                    Raise_SetValue(found_window_text, oWindow.msWindowText, False, False)
                    Raise_SetValue(found_parent_window_text, oWindow.msParentWindowText, False, False)
                    ' Return_StopProcessingAll from a handler skips the remaining windows for this
                    ' tick. Any other result goes on to the next window.
                    If Raise_Event(for_each_window, Nothing) = gfCore.gfAction.eReturnCode.Return_StopProcessingAll Then
                        Exit For
                    End If
                Next
            End If
        End If
    End Sub
    Public Overloads Overrides Sub Stopping()

    End Sub
End Class
