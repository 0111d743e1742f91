' Models one event handler in a visual tool diagram: an event attached to a parent tool, with an
' ordered list of actions that run in sequence. It can be built from a new plug-in action, an XML
' fragment or a saved "on_event" node, and writeXML emits the same node shape that the node
' constructor reads back. Insert, replace and remove edit the action list and mark the element
' dirty. CalculatePositions must run before painting or hit testing, because it sets the arrow
' endpoints and the event rectangle that those paths read. The Delete method sets a flag that
' stops all painting of this element.
Imports gfInterface.Utils
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Xml

Public NotInheritable Class uiEventHandler
	Inherits uiElement

	''' <summary>
	''' Event definition this handler responds to; its AllowMultiple setting decides whether the
	''' value is added to the default label.
	''' </summary>
	Private moEventClass As uiEventClass
	''' <summary>
	''' Ordered actions of this handler; index order is both execution order and vertical layout
	''' order.
	''' </summary>
	Private malActions As ArrayList
	Private moParentTool As uiTool
	Private msValue As String
	Private muSelectionMode As ui.uiSelectionMode
	''' <summary>
	''' Hit area around the event arrow, set by CalculatePositions and tested first in IsOver.
	''' </summary>
	Private rectEvent As RectangleF
	''' <summary>
	''' Arrow endpoints from the parent tool to the first action, both recomputed in
	''' CalculatePositions.
	''' </summary>
	Private arrow_start As PointF
	Private arrow_finish As PointF
	''' <summary>
	''' Set by Delete so that the paint methods draw nothing for a removed handler.
	''' </summary>
	Private mbDeleted As Boolean = False

	Public Sub New(ByRef oParentTool As uiTool, ByRef oEventClass As uiEventClass, ByVal sValue As String, ByRef oNewActionPlugin As uiPlugInClass)
		MyBase.New(oParentTool.ParentTask, oEventClass.Name, "", "", "")

		eh_shared_new(sValue, oEventClass, oParentTool)

		malActions.Add(NewAction(oNewActionPlugin))

	End Sub

	Public Sub New(ByRef oParentTool As uiTool, ByRef oEventClass As uiEventClass, ByVal sValue As String, ByRef oFragment As XmlNode)
		MyBase.New(oParentTool.ParentTask, oEventClass.Name, "", "", "")

		eh_shared_new(sValue, oEventClass, oParentTool)

		malActions.Add(NewAction(oFragment))

	End Sub

	Public Sub New(ByRef oNode As XmlNode, ByRef oParentTool As uiTool, ByRef oUiPlugIn As uiPlugInClass)
		MyBase.New(oParentTool.ParentTask, getAttribute(oNode, "name"), getAttribute(oNode, "label"), getAttribute(oNode, "comment"), _
				getAttribute(oNode, "guid"))
		' The event class is looked up by name on the plug-in, so a Nothing plug-in leaves
		' EventClass as Nothing.
		eh_shared_new(getAttribute(oNode, "value"), GetEvent(oUiPlugIn, Name), oParentTool)

		malActions = New ArrayList

		Dim oChildNode As XmlNode
		For Each oChildNode In oNode.ChildNodes
			' Each child node of the saved element becomes one action, in document order.
			malActions.Add(New uiAction(Me, oChildNode))
		Next
	End Sub

	Private Sub eh_shared_new(ByVal sValue As String, ByRef oEventClass As uiEventClass, ByRef oParentTool As uiTool)
		msValue = sValue
		moEventClass = oEventClass
		moParentTool = oParentTool
		malActions = New ArrayList()
		' An empty label falls back to the tidied name, with the value appended when the event
		' allows several handlers; this tells handlers for the same event apart.
		If Label.Length = 0 Then
			Label = TidyString(Name)
			If moEventClass.AllowMultiple Then
				Label = Label & " " & msValue
			End If
		End If
	End Sub


	Private Shared Function GetEvent(ByRef oUiPlugIn As uiPlugInClass, ByVal sName As String) As uiEventClass
		If oUiPlugIn Is Nothing Then
			Return Nothing
		End If
		Return oUiPlugIn.GetEvent(sName)
	End Function

	Public Function GetFirstAction() As uiAction

		' With no actions the function ends without a Return, so the caller gets Nothing.
		If (Not malActions Is Nothing) AndAlso malActions.Count > 0 Then
			Return CType(malActions(0), uiAction)
		End If

	End Function


	Public Overrides Function CheckForChildren() As Boolean

		' With exactly one action, the answer is delegated to that action; with two or more it is
		' always True, and with none it is False.
		If malActions.Count = 1 Then
			Return CType(malActions(0), uiTool).CheckForChildren
		Else
			Return (malActions.Count > 1)
		End If

	End Function

	Public Sub Delete()

		' Set before the actions are deleted so that any repaint during teardown skips this
		' element.
		mbDeleted = True

		Dim oAction As uiAction
		For Each oAction In malActions
			oAction.DeleteElement()
		Next
		malActions.Clear()

	End Sub

	Public ReadOnly Property Value() As String
		Get
			Return msValue
		End Get
	End Property

	Public ReadOnly Property EventClass() As uiEventClass
		Get
			Return moEventClass
		End Get
	End Property

	Public ReadOnly Property ParentTool() As uiTool
		Get
			Return moParentTool
		End Get
	End Property

	Public Overrides Function CreateContextMenu(ByRef oMenu As uiContextMenu) As Boolean

		' Only need a replace command?
		Dim oMenuItem As MenuItem = oMenu.AddMenuItem("Event Handler", True)
		oMenu.AddMenuItem(oMenuItem, eUiMenuCommand.Replace, True)
		' Remove is enabled only when the menu is not opened by a drag-and-drop.
		oMenu.AddMenuItem(oMenuItem, eUiMenuCommand.Remove, Not oMenu.IsBeingDropped)

		Return True

	End Function

	Public Overrides Sub DoCommand(ByRef oMenuItem As uiMenuItem)

		Dim oFragment As XmlDocument
		Select Case oMenuItem.Mode
			Case eUiMenuCommand.Replace
				' DoReplace fills oFragment by reference when the replacement does not come from a
				' plug-in; either way every existing action is swapped for one new action.
				If DoReplace(oMenuItem, oFragment, "Action", False) Then
					If oMenuItem.FromPlugin Then
						ReplaceAllActions(oMenuItem.PlugIn)
					Else
						ReplaceAllActions(oFragment.DocumentElement.FirstChild)
					End If
				End If
			Case eUiMenuCommand.Remove
				' Removal happens only after the user confirms; the parent tool is responsible for
				' detaching this handler.
				If MessageBox.Show("Are you sure that you want to remove this Event Handler?", "Remove Event Handler " & Name, MessageBoxButtons.YesNo) = DialogResult.Yes Then
					ParentTool.RemoveEventHandler(Me)
				End If
		End Select
		' Repaints after every command, including a declined confirmation.
		ParentServer.RepaintElement(Nothing)

	End Sub

	Private Function NewAction(ByRef oNewActionPlugIn As uiPlugInClass) As uiAction
		Return New uiAction(Me, oNewActionPlugIn, "", "")
	End Function

	Private Function NewAction(ByRef oXMLNode As XmlNode) As uiAction
		Return New uiAction(Me, oXMLNode)
	End Function

	Public Sub InsertAction(ByRef oCurrentAction As uiAction, ByRef oNewActionPlugIn As uiPlugInClass, ByVal bInsertBefore As Boolean)
		InsertAction(oCurrentAction, NewAction(oNewActionPlugIn), bInsertBefore)
	End Sub

	Public Sub InsertAction(ByRef oCurrentAction As uiAction, ByRef oXMLNode As XmlNode, ByVal bInsertBefore As Boolean)
		InsertAction(oCurrentAction, NewAction(oXMLNode), bInsertBefore)
	End Sub

	Public Sub InsertAction(ByRef oCurrentAction As uiAction, ByRef oNewAction As uiAction, ByVal bInsertBefore As Boolean)

		Dim iIndex As Integer

		' With no current action, the new action goes at the head or the tail of the list.
		' Otherwise it goes next to the current one: for [A,B,C] with current B and bInsertBefore
		' False, IndexOf gives 1, plus 1 gives 2, so the result is [A,B,New,C].
		If oCurrentAction Is Nothing Then
			If bInsertBefore Then
				iIndex = 0
			Else
				iIndex = malActions.Count
			End If
		Else
			iIndex = malActions.IndexOf(oCurrentAction)
			If Not bInsertBefore Then
				iIndex = iIndex + 1
			End If
		End If

		malActions.Insert(iIndex, oNewAction)
		MarkAsDirty()

	End Sub

	Public Sub ReplaceAction(ByRef oCurrentAction As uiAction, ByRef oNewActionPlugIn As uiPlugInClass)
		ReplaceAction(oCurrentAction, NewAction(oNewActionPlugIn))
	End Sub

	Public Sub ReplaceAction(ByRef oCurrentAction As uiAction, ByRef oFragment As XmlNode)
		ReplaceAction(oCurrentAction, NewAction(oFragment))
	End Sub

	Public Sub ReplaceAction(ByRef oCurrentAction As uiAction, ByRef oNewAction As uiAction)

		Dim iIndex As Integer = malActions.IndexOf(oCurrentAction)

		' The new action takes over the old one's slot, so execution order is kept, and only then
		' is the old action deleted.
		malActions(iIndex) = oNewAction
		oCurrentAction.DeleteElement()

		MarkAsDirty()

	End Sub

	Public Sub RemoveAction(ByRef oCurrentAction As uiAction)

		malActions.Remove(oCurrentAction)
		' Removing the last action also removes this handler from its tool, since a handler with
		' no actions has nothing to show.
		If malActions.Count = 0 Then
			ParentTool.RemoveEventHandler(Me)
		End If
		oCurrentAction.DeleteElement()
		MarkAsDirty()

	End Sub

	Public Sub ReplaceAllActions(ByRef oNewActionPlugin As uiPlugInClass)
		ReplaceAllActions(NewAction(oNewActionPlugin))
	End Sub

	Public Sub ReplaceAllActions(ByRef oFragment As XmlNode)
		ReplaceAllActions(NewAction(oFragment))
	End Sub

	Public Sub ReplaceAllActions(ByRef oNewAction As uiAction)

		DeleteAllActions()
		' The handler always ends with exactly one action after a replace-all.
		malActions.Add(oNewAction)

	End Sub

	Private Sub DeleteAllActions()

		MarkAsDirty()

		Dim oOldAction As uiAction
		For Each oOldAction In malActions
			oOldAction.DeleteElement()
		Next
		malActions.Clear()

	End Sub

	Public Overrides Sub PaintBackground(ByRef oCanvas As Graphics, ByRef oSelected As uiElement, ByRef oHovered As uiElement)
		' Children are painted before this element's own arrow, so the arrow and dot sit on top of
		' the action backgrounds.
		PaintChildBackground(oCanvas, oSelected, oHovered)
		PaintElementBackground(oCanvas, oSelected, oHovered)
	End Sub

	Public Overrides Sub PaintElementBackground(ByRef oCanvas As Graphics, ByRef oSelected As uiElement, ByRef oHovered As uiElement)

		Dim myBrush As Brush
		Dim myFont As Font
		Dim myPen, myOutlinePen As Pen

		If Not mbDeleted Then
			' Midpoint of the event arrow, taken at the finish Y. For start X 100 and finish X
			' 300: (300-100)/2 = 100, plus 100 gives X 200.
			Dim midPoint As New PointF(CInt((arrow_finish.X - arrow_start.X) / 2) + arrow_start.X, arrow_finish.Y)
			ui.InitBrushAndPen(Me, Nothing, Nothing, myPen, myOutlinePen, myBrush, myFont)
			If malActions.Count > 0 Then
				' In event-handler drawing mode the arrow stops at the midpoint and a square dot
				' marks the fork; otherwise it runs straight to the first action.
				If ui.draw_eventhandlers Then
					UIutils.drawArrow(oCanvas, arrow_start, midPoint, myPen, ui.tagWidth, True)
				Else
					UIutils.drawArrow(oCanvas, arrow_start, arrow_finish, myPen, ui.tagWidth, True)
				End If
			End If
			If ui.draw_eventhandlers Then
				oCanvas.FillRectangle(myBrush, midPoint.X, midPoint.Y - 5, 10, 10) 'dot
			End If
		End If

	End Sub

	Public Overrides Sub PaintChildBackground(ByRef oCanvas As Graphics, ByRef oSelected As uiElement, ByRef oHovered As uiElement)
		Dim myBrush As Brush
		Dim myFont As Font
		Dim myPen, myOutlinePen As Pen

		If Not mbDeleted Then
			If malActions.Count > 0 Then
				ui.InitBrushAndPen(Nothing, Nothing, Nothing, myPen, myOutlinePen, myBrush, myFont)
				Dim iIndex As Integer = 0
				If ui.draw_eventhandlers Then
					' Starting at -1 in event-handler mode makes each action get an arrow fanned
					' out from the midpoint. With 3 actions, indexes -1, 0 and 1 draw to actions
					' 0, 1 and 2. Otherwise the arrows chain from each action's exit point to the
					' next action's entry point, and the last action has no outgoing arrow.
					iIndex = -1
				End If

				Dim midPoint As New PointF(CInt((arrow_finish.X - arrow_start.X) / 2) + arrow_start.X, arrow_finish.Y)

				Dim oAction As uiAction
				For Each oAction In malActions
					oAction.PaintBackground(oCanvas, oSelected, oHovered)
					If iIndex < malActions.Count - 1 Then
						If ui.draw_eventhandlers Then
							' This pen is created for each arrow and disposed at once, leaving the
							' shared pen untouched.
							myPen = New Pen(Color.CadetBlue)
							UIutils.drawArrow(oCanvas, midPoint, malActions(iIndex + 1).NextArrowEntryPoint, myPen, ui.tagWidth, True)
							myPen.Dispose()
						Else
							UIutils.drawArrow(oCanvas, oAction.NextArrowExitPoint, malActions(iIndex + 1).NextArrowEntryPoint, myPen, ui.tagWidth, True)
						End If
					End If
					iIndex += 1
				Next
			End If
		End If

	End Sub

	Public Overrides Sub PaintForeground(ByRef oCanvas As Graphics, ByRef oSelected As uiElement, ByRef oHovered As uiElement)
		PaintChildForeground(oCanvas, oSelected, oHovered)
		PaintElementForeground(oCanvas, oSelected, oHovered)
	End Sub

	Public Overrides Sub PaintChildForeground(ByRef oCanvas As Graphics, ByRef oSelected As uiElement, ByRef oHovered As uiElement)

		Dim myBrush As Brush
		Dim myFont As Font
		Dim myPen, myOutlinePen As Pen

		If Not mbDeleted Then
			If malActions.Count > 0 Then
				Dim iIndex As Integer = 0
				Dim oAction As uiAction
				For Each oAction In malActions

					oAction.PaintForeground(oCanvas, oSelected, oHovered)

					' Labels "Then" between each consecutive pair of actions, using the same exit
					' and entry points as the chained arrows.
					If iIndex < malActions.Count - 1 Then
						ui.InitBrushAndPen(Nothing, Nothing, Nothing, myPen, myOutlinePen, myBrush, myFont)
						UIutils.labelArrow(oCanvas, oAction.NextArrowExitPoint, malActions(iIndex + 1).NextArrowEntryPoint, "Then", Brushes.Black, myOutlinePen, myFont, ui.tagWidth)
					End If

					iIndex += 1

				Next

			End If
		End If

	End Sub

	Public Overrides Sub PaintElementForeground(ByRef oCanvas As Graphics, ByRef oSelected As uiElement, ByRef oHovered As uiElement)

		Dim myBrush As Brush
		Dim myFont As Font
		Dim myPen, myOutlinePen As Pen

		If Not mbDeleted Then
			If malActions.Count > 0 Then
				Dim midPoint As New PointF(CInt((arrow_finish.X - arrow_start.X) / 2) + arrow_start.X, arrow_finish.Y)
				' Passes the selection and hover state so that the label style reflects whether
				' this handler is selected or hovered.
				ui.InitBrushAndPen(Me, oSelected, oHovered, myPen, myOutlinePen, myBrush, myFont)
				If ui.draw_eventhandlers Then
					UIutils.labelArrow(oCanvas, arrow_start, midPoint, Label, myBrush, myOutlinePen, myFont, ui.tagWidth)
				Else
					UIutils.labelArrow(oCanvas, arrow_start, arrow_finish, Label, myBrush, myOutlinePen, myFont, ui.tagWidth)
				End If
			End If
		End If

	End Sub

	Public Overrides Sub DeleteChildren()
		Dim oAction As uiAction
		For Each oAction In malActions
			oAction.DeleteElement()
		Next
	End Sub

	Public Overrides Function CalculatePositions(ByVal ptOffset As Point) As RectangleF

		'pre-condition: Position the children relative to the top left of the Event Handler destination area, starting at ptOffset.
		'post-condition: return the overall bounding rectangle.

		If malActions.Count > 0 Then
			' A zero height marks that no action has been measured yet, so the first result is
			' taken as is rather than unioned with the empty origin rectangle.
			Dim rectBounds As New RectangleF(0.0F, 0.0F, 0.0F, 0.0F)

			Dim oAction As uiAction
			For Each oAction In malActions
				If rectBounds.Height = 0.0F Then
					rectBounds = oAction.CalculatePositions(ptOffset)
				Else
					rectBounds = RectangleF.Union(rectBounds, oAction.CalculatePositions(ptOffset))
				End If
				' Actions stack vertically: each one starts elementSpacingY below the bottom of
				' everything placed so far.
				ptOffset.Y = CInt(rectBounds.Bottom + ui.elementSpacingY)
			Next

			' Work out arrows.
			arrow_start = moParentTool.ArrowExitPoint
			' Both arrow ends are pulled inward by half the element width left after the icon and
			' a 10-pixel margin. For example, width 120 and icon 30 give (120-40)/2 = 40 pixels.
			Dim pixWidth As Integer = CInt((ui.elementWidth - (ui.iconWidth + 10)) / 2)
			arrow_start.X -= pixWidth

			arrow_finish = CType(malActions(0), uiAction).ArrowEntryPoint
			arrow_finish.X += pixWidth

			Dim iTop As Integer = CInt(arrow_start.Y - 20)
			' The hit rectangle spans from 20 pixels above the arrow start down to its finish,
			' with a 5-pixel margin on every side.
			rectEvent = New RectangleF(arrow_start.X - 5.0F, iTop - 5, arrow_finish.X - arrow_start.X + 10.0F, arrow_finish.Y - iTop + 10.0F)
			rectBounds = RectangleF.Union(rectEvent, rectBounds)

			' With no actions, the function returns the default all-zero rectangle and the arrow
			' fields keep their earlier values.
			Return rectBounds
		End If

	End Function

	Public Overrides Sub writeXML(ByVal xmlWriter As XmlTextWriter)

		xmlWriter.WriteStartElement("on_event")

		' The base class writes the shared attributes, which the node constructor reads back as
		' name, label, comment and guid.
		MyBase.writeXML(xmlWriter)

		WriteAttributeIfNotNull(xmlWriter, "value", msValue)

		Dim oAction As uiAction
		For Each oAction In malActions
			oAction.writeXML(xmlWriter)
		Next

		xmlWriter.WriteEndElement()

	End Sub

	Public Overrides Function IsOver(ByVal ptPosition As PointF, ByRef oDrawOptions As uiDrawOptions) As uiElement

		With oDrawOptions
			If malActions.Count > 0 Then
				' The event arrow area is tested before any action, so it wins where the two
				' overlap; if nothing is hit, the function returns Nothing.
				If .IsPointInside(ptPosition, rectEvent) Then
					Return Me
				End If
				Dim oAction As uiAction
				Dim oElement As uiElement
				For Each oAction In malActions
					oElement = oAction.IsOver(ptPosition, oDrawOptions)
					If Not oElement Is Nothing Then
						Return oElement
					End If
				Next
			End If
		End With

	End Function

	Public Overrides Function CanDrop(ByVal bAction As Boolean) As Boolean
		' Only actions can be dropped onto an event handler.
		Return bAction
	End Function

	Public Sub GetAllowedValues(ByRef asAllowedValues As ArrayList, ByRef oChildAction As uiAction, ByRef iLevel As Integer)

		If Not moParentTool Is Nothing Then
			' Values come first from the parent tool, then from each action that precedes
			' oChildAction. A child therefore sees only what earlier actions provide, and a child
			' not in the list sees values from every action.
			moParentTool.GetAllowedValues(asAllowedValues, Me, Nothing, iLevel)
		End If

		Dim oAction As uiAction
		For Each oAction In malActions
			If oAction Is oChildAction Then
				Exit For
			End If
			oAction.PlugInClass.AppendAllowedValues(asAllowedValues, oAction, iLevel)
		Next

	End Sub

	Public Overrides Sub AppendAllSettings(ByRef oParameters As ArrayList)
		' Each action appends its own settings in list order.
		For Each oAction As uiAction In malActions
			oAction.AppendAllSettings(oParameters)
		Next
	End Sub
End Class
