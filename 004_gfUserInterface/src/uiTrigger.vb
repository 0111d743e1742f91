' Represents a trigger as a uiTool inside a task, built either from a plug-in or from a saved XML
' node. Both constructors run the same initialisation, which marks the trigger standard and sets
' up its parameters and events from the node, or from Nothing. The overrides add trigger commands
' ahead of the base context menu and route remove and replace to the parent server.
Imports gfInterface.Utils
Imports System.Windows.Forms
Imports System.Xml

Partial Public NotInheritable Class uiTrigger
  Inherits uiTool

  Private Enum trigger_type
    standard
    template
    based_on_template
  End Enum

  Private meTriggerType As trigger_type

  Public Sub New(ByRef oTask As uiTask, ByRef oPlugIn As uiPlugInClass)
    MyBase.New(oTask, Nothing, oPlugIn, "", "", "")
    trigger_shared_new(Nothing, oTask)
  End Sub

  Public Sub New(ByRef oTask As uiTask, ByRef oNode As XmlNode)
    MyBase.New(oTask, Nothing, oNode)
    trigger_shared_new(oNode, oTask)
  End Sub

  Private Sub trigger_shared_new(ByRef oNode As XmlNode, ByRef oTask As uiTask)
    meTriggerType = trigger_type.standard
    InitParametersAndEvents(oNode)
  End Sub

  Private Property TriggerType() As trigger_type
    Get
      TriggerType = meTriggerType
    End Get
    Set(ByVal Value As trigger_type)
      meTriggerType = Value
    End Set
  End Property

  Public Overrides Function CreateContextMenu(ByRef oMenu As uiContextMenu) As Boolean
    Dim oItem As MenuItem
    ' Replace stays enabled unless something other than a trigger is being dropped; the other
    ' commands are disabled during any drop.
    oItem = oMenu.AddMenuItem("Trigger", Not (Not oMenu.IsDroppedTrigger AndAlso oMenu.IsBeingDropped))
    oMenu.AddMenuItem(oItem, eUiMenuCommand.Replace, Not (Not oMenu.IsDroppedTrigger AndAlso oMenu.IsBeingDropped))

    oMenu.AddMenuItem(oItem, eUiMenuCommand.Remove, Not oMenu.IsBeingDropped)
    oMenu.AddMenuItem(oItem, eUiMenuCommand.Cut, Not oMenu.IsBeingDropped)
    oMenu.AddMenuItem(oItem, eUiMenuCommand.Copy, Not oMenu.IsBeingDropped)
    oMenu.AddMenuItem(oItem, eUiMenuCommand.Save, Not oMenu.IsBeingDropped)
    oItem.MenuItems.Add("-")
    oMenu.AddMenuItem(oItem, eUiMenuCommand.Properties, Not oMenu.IsBeingDropped)

    oMenu.AddMenuItem("-", True)
    CreateContextMenu = MyBase.CreateContextMenu(oMenu)
  End Function

  Public Overrides Function DoRemove(Optional ByVal bConfirmed As Boolean = False) As Boolean
    ' Removing a trigger removes its whole parent task from the server; if the base removal
    ' declines, the function returns False.
    If MyBase.DoRemove(bConfirmed) Then
      ParentServer.RemoveTask(ParentTask)
      Return True
    End If
  End Function

  Public Overrides Function DoReplace(ByRef oMenuItem As uiMenuItem, ByRef oFragment As XmlDocument, ByVal sDestinationType As String, ByVal bConfirmed As Boolean) As Boolean
    If MyBase.DoReplace(oMenuItem, oFragment, sDestinationType, bConfirmed) Then

      ' A plug-in menu item replaces the trigger with that plug-in; otherwise the first child of
      ' the fragment's root element is used.
      If oMenuItem.FromPlugin Then
        ParentServer.ReplaceTrigger(Me, oMenuItem.PlugIn)
      Else
        ParentServer.ReplaceTrigger(Me, oFragment.DocumentElement.FirstChild)
      End If
      Return True
    End If
  End Function

  Public Overrides Function CanDrop(ByVal bAction As Boolean) As Boolean
    CanDrop = True
  End Function

End Class
