''' <summary>
''' Action that runs one FindWindows search with the given arguments and reports each match to the
''' script. Window_Text and Parent_Window_Text are passed through as Like patterns that must match a
''' child's whole text. When the search finds nothing, on_not_found is raised once and its handler's
''' result is returned. For each hit, the six found_* values are first set from that found_window's
''' fields and then for_each_window is raised, so handlers see one window's values at a time. An
''' exception is passed to Raise_Error, and the action then returns Return_StopProcessingThis.
''' </summary>
<gfCore.Group("applications"), System.ComponentModel.Description("Find windows matching details")> Public Class find_windows
    Inherits gfCore.gfAction
    Private moFindWindows As FindWindows
    <System.ComponentModel.Description("Raised for each window that was found")> Public for_each_window As New gfCore.gfEventClass("for_each_window")
    <System.ComponentModel.Description("Raised if the window wasn't found")> Public on_not_found As New gfCore.gfEventClass("on_not_found")
    <System.ComponentModel.Description("References matching window")> Public found_window_handle As New gfCore.gfValueClass("found_window_handle")
    <System.ComponentModel.Description("The window's caption")> Public found_window_caption As New gfCore.gfValueClass("found_window_caption")
    <System.ComponentModel.Description("The window's class name")> Public found_window_class As New gfCore.gfValueClass("found_window_class")
    <System.ComponentModel.Description("The text of the window's child controls")> Public found_window_text As New gfCore.gfValueClass("found_window_text")
    <System.ComponentModel.Description("Process Id of the matching window")> Public found_window_process_id As New gfCore.gfValueClass("found_window_process_id")
    <System.ComponentModel.Description("The text of the parent window's child controls")> Public found_parent_window_text As New gfCore.gfValueClass("found_parent_window_text")

    Public Overloads Function Execute(<System.ComponentModel.Description("The process name as displayed in TaskManager Window (may include wild cards)")> ByVal Application_Name As String, _
      <System.ComponentModel.Description("Caption of the Window (may include wildcards)")> Optional ByVal Window_Caption As String = "", _
      <System.ComponentModel.Description("Classname of the Window (may include wildcards)")> Optional ByVal Window_Class As String = "", _
      <System.ComponentModel.Description("Include any child windows containing this text in the {window_text} value.")> Optional ByVal Window_Text As String = "", _
      <System.ComponentModel.Description("Include any child windows or the parent window, which contain this text, in the {parent_window_text} value.")> Optional ByVal Parent_Window_Text As String = "", _
      <System.ComponentModel.Description("Delimiter for the {window_text} value.")> Optional ByVal Text_Delimiter As String = " " _
      ) As eReturnCode
        Dim eResult As eReturnCode
        ' The result stays Return_StopProcessingThis if anything below throws.
        Execute = eReturnCode.Return_StopProcessingThis
        Try
            Raise_Message(String.Format("{0} {1}", ClassName, Window_Caption), gfInterface.egfMessageCodes.Information_Low)

            moFindWindows = New FindWindows(Application_Name, Window_Caption, Window_Class, Window_Text, Parent_Window_Text, Text_Delimiter)
            Dim oFoundWindows As ArrayList = moFindWindows.Find
            If oFoundWindows.Count = 0 Then
                eResult = Raise_Event(on_not_found, Nothing)
            Else
                Dim oWindow As found_window
                For Each oWindow In oFoundWindows
                    Raise_SetValue(found_window_process_id, oWindow.miProcessId, False, False)
                    Raise_SetValue(found_window_handle, oWindow.mipWindowHandle, False, False)
                    Raise_SetValue(found_window_caption, oWindow.msWindowCaption, False, False)
                    Raise_SetValue(found_window_class, oWindow.msWindowClass, False, False)
                    Raise_SetValue(found_window_text, oWindow.msWindowText, False, False)
                    Raise_SetValue(found_parent_window_text, oWindow.msParentWindowText, False, False)
                    eResult = Raise_Event(for_each_window, Nothing)
                    ' Return_StopProcessingAll aborts at once. Return_StopProcessingThis stops the loop
                    ' but is still returned. Any other result continues, and the last handler's result
                    ' is returned.
                    Select Case eResult
                        Case eReturnCode.Return_StopProcessingAll
                            Return eReturnCode.Return_StopProcessingAll
                        Case eReturnCode.Return_StopProcessingThis
                            Exit For
                    End Select
                Next
            End If
            Execute = eResult
        Catch ex As System.Exception
            Raise_Error(gfInterface.Utils.FormatError(ex))
        End Try
    End Function
End Class
