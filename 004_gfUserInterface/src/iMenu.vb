''' <summary>
''' Reports whether a menu command expands into a plug-in list. It returns True for the five listed
''' commands and otherwise falls through to Boolean's default, False.
''' </summary>
Public Class iMenu
    Public Shared Function OptionHasList(ByVal eUiMenuCommand As eUiMenuCommand) As Boolean
        Select Case eUiMenuCommand
            Case eUiMenuCommand.Replace, eUiMenuCommand.Insert_Before, eUiMenuCommand.Insert_After, eUiMenuCommand.New_Event_Handler, eUiMenuCommand.New_Task
                Return True
        End Select
    End Function
End Class
