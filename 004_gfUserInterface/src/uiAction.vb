' Defines the Action element of the flowchart editor, built either from a plug-in with a label and
' comment or from an XML node. Both constructors take the parent task from the event handler and
' then load parameters and events from the node. Its context menu's insert commands are handled
' here and every other command goes to the base class. The base DoReplace confirms the operation
' and loads a fragment, and only then does the parent event handler insert, replace or remove the
' action.
Option Strict Off
Option Explicit On

Imports System.Xml

Partial Public NotInheritable Class uiAction
  Inherits uiTool


#Region " Factory "

  ''' <summary>
  ''' This is the null-tolerant way to get the task, because the constructors read ParentTask
  ''' directly and so need a non-Nothing handler.
  ''' </summary>
  Public Shared Function GetTask(ByRef oParentEventHandler As uiEventHandler) As uiTask
    If oParentEventHandler Is Nothing Then
      Return Nothing
    End If
    Return oParentEventHandler.ParentTask
  End Function
#End Region

  Public Sub New(ByRef oParentEventHandler As uiEventHandler, ByRef oPlugIn As uiPlugInClass, ByVal sLabel As String, ByVal sComment As String)
    MyBase.New(oParentEventHandler.ParentTask, oParentEventHandler, oPlugIn, sLabel, sComment, "")
    action_new_shared(oParentEventHandler, Nothing)
  End Sub

  Public Sub New(ByRef oParentEventHandler As uiEventHandler, ByRef oNode As XmlNode)
    MyBase.New(oParentEventHandler.ParentTask, oParentEventHandler, oNode)
    action_new_shared(oParentEventHandler, oNode)
  End Sub

  Private Sub action_new_shared(ByRef oParentEventHandler As uiEventHandler, ByRef oNode As XmlNode)


    ' oNode is Nothing for the plug-in constructor, so initialisation then has no XML to read.
    Me.InitParametersAndEvents(oNode)

  End Sub


#Region " Context Menu "

  Public Overrides Function CreateContextMenu(ByRef oMenu As uiContextMenu) As Boolean
    Dim oTypeMenu As MenuItem
    oTypeMenu = oMenu.AddMenuItem("Action", True)
    ' Replace stays enabled even during a drop, while the four entries below are disabled when the
    ' menu is shown for a drop.
    oMenu.AddMenuItem(oTypeMenu, eUiMenuCommand.Replace, True)
    'default case - remove / move and  / save and  / copy -copy_action local or to library
    'Replace this Action with new from:
    oMenu.AddMenuItem(oTypeMenu, eUiMenuCommand.Remove, Not oMenu.IsBeingDropped)
    oMenu.AddMenuItem(oTypeMenu, eUiMenuCommand.Cut, Not oMenu.IsBeingDropped)
    oMenu.AddMenuItem(oTypeMenu, eUiMenuCommand.Copy, Not oMenu.IsBeingDropped)
    oMenu.AddMenuItem(oTypeMenu, eUiMenuCommand.Save, Not oMenu.IsBeingDropped)

    oTypeMenu.MenuItems.Add("-")

    oMenu.AddMenuItem(oTypeMenu, eUiMenuCommand.Insert_Before, True)
    oMenu.AddMenuItem(oTypeMenu, eUiMenuCommand.Insert_After, True)

    oTypeMenu.MenuItems.Add("-")

    oMenu.AddMenuItem(oTypeMenu, eUiMenuCommand.Properties, Not oMenu.IsBeingDropped)

    oMenu.AddMenuItem("-", True)

    Call MyBase.CreateContextMenu(oMenu)
    Return True
  End Function

  Public Overrides Sub DoCommand(ByRef oMenuItem As uiMenuItem)
    ' Only top-level Insert_Before/Insert_After items are handled here, and the repaint follows
    ' because the inserted action changes the layout.
    If oMenuItem.TopLevel And ((oMenuItem.Mode = eUiMenuCommand.Insert_After) _
      Or (oMenuItem.Mode = eUiMenuCommand.Insert_Before)) Then
      Me.DoInsert(oMenuItem)
      Me.ParentServer.RepaintElement(Nothing)
    Else
      MyBase.DoCommand(oMenuItem)
    End If
  End Sub

  Public Function DoInsert(ByRef oMenuItem As uiMenuItem)
    Dim bInsertBefore As Boolean
    Dim oPlugIn As uiPlugInClass = oMenuItem.PlugIn()
    Dim oXML As System.Xml.XmlDocument

    bInsertBefore = (oMenuItem.Mode = eUiMenuCommand.Insert_Before)

    ' This calls MyBase.DoReplace so that this class's own override, which would replace the
    ' action, is skipped. It also passes confirmed True, so no dialog appears. TypeName gives
    ' "Action" (GetType().Name "uiAction" minus its first two characters), so CanPasteFragment
    ' accepts only Action fragments.
    If MyBase.DoReplace(oMenuItem, oXML, Me.TypeName, True) Then
      If oMenuItem.FromPlugin Then
        Me.ParentEventHandler.InsertAction(Me, oPlugIn, bInsertBefore)
      Else
        Me.ParentEventHandler.InsertAction(Me, oXML.DocumentElement.FirstChild, bInsertBefore)
      End If
    End If
  End Function

#End Region


  ''' <summary>
  ''' The action is detached from its handler only when the base removal succeeds; otherwise the
  ''' function ends and returns False.
  ''' </summary>
  Public Overloads Overrides Function DoRemove(Optional ByVal bConfirmed As Boolean = False) As Boolean
    If MyBase.DoRemove(bConfirmed) Then
      Me.ParentEventHandler.RemoveAction(Me)
      Return True
    End If
  End Function

  Public Overrides Function DoReplace(ByRef oMenuItem As uiMenuItem, ByRef oFragment As System.Xml.XmlDocument, ByVal sDestinationType As String, ByVal bConfirmed As Boolean) As Boolean
    If MyBase.DoReplace(oMenuItem, oFragment, sDestinationType, bConfirmed) Then
      If oMenuItem.FromPlugin Then
        Me.ParentEventHandler.ReplaceAction(Me, oMenuItem.PlugIn())
      Else
        Me.ParentEventHandler.ReplaceAction(Me, oFragment.DocumentElement.FirstChild) 'returns the fragment element e.g <Action> within the fragment
      End If
      Return True
    End If
  End Function

  ''' <summary>
  ''' Only drops of actions are accepted.
  ''' </summary>
  Public Overrides Function CanDrop(ByVal bAction As Boolean) As Boolean
    Return bAction
  End Function

#Region " XML "
  Public Overloads Overrides Sub writeXML(ByVal xmlWriter As System.Xml.XmlTextWriter)
    ' The element name comes from TypeName, so the output is an Action element wrapping whatever
    ' the base class writes.
    xmlWriter.WriteStartElement(Me.TypeName)
    MyBase.writeXML(xmlWriter)
    xmlWriter.WriteEndElement()
  End Sub


#End Region


End Class
