' Enumerations naming the user interface actions, the menu commands and the sources a command can
' come from.
Imports gfInterface.gfInterface

Public Enum eAction
    right_click
    toolbox_drop
    element_drop
    double_click
End Enum

Public Enum eUiMenuCommand
    Replace
    Remove
    Cut
    Copy
    Save
    Properties
    Insert_Before
    Insert_After
    New_Event_Handler
    Stop_
    Start_
    Restart_
    Connect
    Disconnect
    Exclude
    Update_Server
    Revert_To_Server
    New_Task
End Enum

Public Enum eCommandSource
    plugin
    file
    clipboard
End Enum
