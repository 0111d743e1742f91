Imports System.Web
Imports System.Xml
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Collections.Generic

Imports gfInterface.Utils

Public NotInheritable Class uiTask
	Inherits uiElement

#Region "Declarations"

	Private mrectTaskTitle As RectangleF
	Private mrectTask As RectangleF

	Private miTaskId As Integer
	Private moTrigger As uiTrigger

	Private meStatus As status

	Private moParentServer As uiServer

	Private Enum status
		enabled
		disabled
	End Enum

#End Region

#Region "Initialization"

	Public Sub New(ByRef oServer As uiServer, ByRef oPluginClass As uiPlugInClass, ByVal iTaskId As Integer)

		' A new task starts with empty name, label and comment. Its trigger comes from the
		' plug-in class.
		MyBase.New(oServer, "", "", "", "")
		moParentServer = oServer
		miTaskId = iTaskId

		' The moTrigger is added
		moTrigger = New uiTrigger(Me, oPluginClass)

	End Sub

	'''''''''''''''''''''''''''''''''''''''''''''''''''
	' The default constructor
	'
	' INPUT:  ByVal oNode - The XML node that contains the contents of this object
	'         ByVal iTaskId - The unique ID of the task
	Public Sub New(ByRef oServer As uiServer, ByRef oNode As XmlNode, ByVal iTaskId As Integer)

		MyBase.New(oServer, _
			safeGetStrAttribute(oNode, "task_name", ""), _
			safeGetStrAttribute(oNode, "task_label", ""), _
			safeGetStrAttribute(oNode, "task_comment", ""), "")
		moParentServer = oServer

		' The status stays enabled when the node has no status attribute.
		SetEnumFromAttribute(meStatus, oNode, "status", status.enabled)

		' The trigger is added
		moTrigger = New uiTrigger(Me, oNode)

		miTaskId = iTaskId

	End Sub

#End Region

#Region "Properties"

	''''''''''''''''''''''''''''''''''''''
	' Returns the Unique ID of this task
	'
	' OUTPUT:  Integer - the ID
	Public ReadOnly Property TaskId() As Integer
		Get
			TaskId = miTaskId
		End Get
	End Property

	''''''''''''''''''''''''''''''''''''
	' Returns the Trigger for this task
	'
	' OUTPUT:  uiTrigger the trigger for this task
	Public ReadOnly Property Trigger() As uiTrigger
		Get
			Trigger = moTrigger
		End Get
	End Property

	''''''''''''''''''''''''''''''''''''''''''''
	' Returns the rectangle that the task bar occupies
	' The drawing server needs to find the task bar for
	' Tasks, so it can tell that the task has been dropped
	' onto it.
	'
	' OUTPUT:  RectanangleF the rectangle that taskbar occupies
	Public ReadOnly Property TaskBarRect() As RectangleF
		Get
			TaskBarRect = mrectTaskTitle
		End Get
	End Property

#End Region

#Region "Drawing + Positioning"

	Public Overrides Function CalculatePositions(ByVal ptOffset As Point) As RectangleF

		' The trigger returns its own rectangle, so the task box is rebuilt around it.
		' ptOffset is a ByVal structure, so shifting it here leaves the caller's point
		' unchanged.
		mrectTask = New RectangleF(ptOffset.X, ptOffset.Y, 200, 50)
		' And the trigger will be drawn below this
		ptOffset.Offset(15, taskTitleBarHeight)

		' The trigger is laid out 15 right of the task's left edge and one title bar height
		' below its top.
		mrectTask = moTrigger.CalculatePositions(ptOffset)
		' Let's give the tasks a little border.
		mrectTask.Inflate(15, 15)

		' Add the title to the top
		mrectTaskTitle = New RectangleF(mrectTask.X, mrectTask.Y, mrectTask.Width, taskTitleBarHeight)
		mrectTask = RectangleF.Union(mrectTask, mrectTaskTitle)
		CalculatePositions = mrectTask

	End Function

	Public Overrides Sub PaintChildBackground(ByRef oCanvas As Drawing.Graphics, ByRef oSelected As uiElement, ByRef oHovered As uiElement)

		If Not IsDeleted() Then

			moTrigger.PaintBackground(oCanvas, oSelected, oHovered)

		End If

	End Sub

	Public Overrides Sub PaintChildForeground(ByRef oCanvas As Drawing.Graphics, ByRef oSelected As uiElement, ByRef oHovered As uiElement)

		If Not IsDeleted() Then

			moTrigger.PaintForeground(oCanvas, oSelected, oHovered)

		End If

	End Sub

	'''''''''''''''''''''''''''''''''''''''''
	' Draws the task bar for this task
	' INPUT:   ByRef oCanvas As Graphics - The drawing surface to draw on
	' OUTPUT:  none
	Public Overrides Sub PaintElementBackground(ByRef oCanvas As Drawing.Graphics, ByRef oSelected As uiElement, ByRef oHovered As uiElement)

		If Not IsDeleted() Then

			' Paint in the background
			Dim objBrush As Brush = Brushes.White
			' The rectangle stays empty until CalculatePositions has run, so nothing is
			' painted before the first layout.
			If Not mrectTaskTitle.Equals(RectangleF.Empty) Then

				Using oGradientBrush As New Drawing2D.LinearGradientBrush(mrectTaskTitle, task_bar_color, task_bar_color_end, LinearGradientMode.Horizontal)
					oCanvas.FillRectangle(oGradientBrush, mrectTaskTitle)
				End Using
				Dim strTaskTitle As String = " Task " & CStr(miTaskId) & ": " & Label
				If meStatus = status.disabled Then
					strTaskTitle = strTaskTitle & " [Disabled]"
				End If

				oCanvas.DrawString(strTaskTitle, drawFontBold, objBrush, mrectTaskTitle)

			End If

		End If

	End Sub

	Public Overrides Sub PaintElementForeground(ByRef oCanvas As Drawing.Graphics, ByRef oSelected As uiElement, ByRef oHovered As uiElement)

		Dim pn As Pen
		If Not IsDeleted() Then

			Select Case GetSelectedMode(Me, oSelected, oHovered)

				Case uiSelectionMode.none
					pn = New Pen(Color.FromKnownColor(KnownColor.InactiveBorder))

				Case uiSelectionMode.selected
					pn = New Pen(selected_text_color)

				Case uiSelectionMode.hovering
					pn = New Pen(hovered_text_color)
					pn.DashStyle = Drawing2D.DashStyle.Dash

			End Select

			If Not mrectTask.Equals(RectangleF.Empty) Then

				oCanvas.DrawRectangle(pn, convertRectangeFtoRectange(mrectTask))

			End If

		End If

	End Sub

	Public Overrides Sub PaintElementContainer(ByRef oCanvas As Drawing.Graphics, ByRef oSelected As uiElement, ByRef oHovered As uiElement)

		If Not IsDeleted() Then
			oCanvas.FillRectangle(task_box_brush, GetOffsRectangle(mrectTask, -1, -1))
		End If
	End Sub

#End Region

#Region "Selecting, Hovering and Removing"

	'''''''''''''''''''''''''''''''''''''''''
	' Removes the children of this element: it's Trigger.
	Public Overrides Sub DeleteChildren()

		moTrigger.DeleteElement()

	End Sub

#End Region

#Region "Finding Elements"

	Public Overrides Function IsOver(ByVal ptPosition As PointF, ByRef oDrawOptions As uiDrawOptions) As uiElement

		' Outside the task box the result is Nothing, so the caller can go on testing other
		' elements.
		If oDrawOptions.IsPointInside(ptPosition, mrectTask) Then

			' Only bother to search here if the point is inside this Task
			If oDrawOptions.IsPointInside(ptPosition, mrectTaskTitle) Then
				' A hit on the title bar always selects the task, even where a trigger lies
				' beneath it.
				Return Me
			End If
			Dim oElement As uiElement = moTrigger.IsOver(ptPosition, oDrawOptions)
			If oElement Is Nothing Then
				' A point inside the box that misses the trigger still selects the task.
				Return Me
			Else
				Return oElement
			End If

		End If

		Return Nothing

	End Function

	Public Function DistanceToMe(ByVal ptPoint As PointF, ByRef oDrawOptions As uiDrawOptions) As Integer

		Return oDrawOptions.GetDistanceBetween(ptPoint, mrectTask)

	End Function

	'''''''''''''''''''''''''''''''''''''''''
	' Determines if a mouse pointer ptPosition is just before or after
	' this element.  If it is after the element the return value will
	' be true, otherwise it will be false.
	Public Function IsPointerAfter(ByVal ptPoint As PointF, ByRef oDrawOptions As uiDrawOptions) As Boolean

		Dim ptOff As PointF = oDrawOptions.TransformPtToRectCoords(ptPoint)

		' The point is first moved into rectangle coordinates. A point exactly on the bottom
		' edge counts as before the task.
		Return (ptOff.Y > mrectTask.Bottom)

	End Function

	'''''''''''''''''''''''''''''''''''''''''''''''''''
	' Determines if this point is over this element or not
	'
	' INPUT:  ByVal ptPosition as Point - The point in container coords
	'         ByRef oDrawOptions As uiDrawOptions - The settings to draw with
	' OUTPUT: Boolean - true if ptPosition is inside this element 
	Public Function IsOverTask(ByVal ptPosition As PointF, ByRef oDrawOptions As uiDrawOptions) As Boolean

		Return oDrawOptions.IsPointInside(ptPosition, mrectTask)

	End Function

#End Region

#Region "XML input/output"

	'''''''''''''''''''''''''''''''''''''''''
	' Writes this task to the XML writer
	' INPUT:   ByVal xmlWriter As XmlTextWriter - The xml device to write to
	' OUTPUT:  none
	Public Overrides Sub writeXML(ByVal xmlWriter As XmlTextWriter)

		' The loading constructor reads task_name, task_label, task_comment and status from this element,
		' and the trigger writes its content inside it. The task id is not saved, because the
		' caller supplies it on load.
		xmlWriter.WriteStartElement("trigger")
		WriteAttributeIfNotNull(xmlWriter, "task_name", Name)
		WriteAttributeIfNotNull(xmlWriter, "task_label", Label)
		WriteAttributeIfNotNull(xmlWriter, "task_comment", Comment)

		' Status is always written. A node without it loads as enabled.
		WriteAttributeEnum(xmlWriter, "status", meStatus)

		moTrigger.writeXML(xmlWriter)

		xmlWriter.WriteEndElement()

	End Sub

	Public Overrides Sub AppendAllSettings(ByRef oParameters As ArrayList)

		' A task has no settings of its own (AppendSettings is empty), so only the trigger's
		' settings are collected.
		moTrigger.AppendAllSettings(oParameters)

	End Sub

	Public Property Enabled() As Boolean
		Get
			Return (meStatus = status.enabled)
		End Get
		Set(ByVal Value As Boolean)
			If (Value = True) Then
				meStatus = status.enabled
			Else
				meStatus = status.disabled
			End If
		End Set
	End Property

	Public Overrides Sub AppendSettings(ByRef oParameters As ArrayList)

	End Sub

#End Region

#Region "Drag Drop and Copy Paste"

	Public Overloads Function ReplaceTrigger(ByRef oDroppedPlugin As uiPlugInClass)

		' The old trigger is deleted before the new one takes its place.
		moTrigger.DeleteElement()

		moTrigger = New uiTrigger(Me, oDroppedPlugin)

	End Function

	Public Overloads Function ReplaceTrigger(ByRef oXMLNode As XmlNode)
		moTrigger.DeleteElement()

		moTrigger = New uiTrigger(Me, oXMLNode)
	End Function

	Public Overrides Function CanDrop(ByVal bAction As Boolean) As Boolean
		' Nothing can be dropped onto a task through this element.
		CanDrop = False
	End Function

	Public Overrides Function CreateContextMenu(ByRef oMenu As uiContextMenu) As Boolean
		' Both commands get False as their flag while the menu belongs to a drop.
		oMenu.AddMenuItem(eUiMenuCommand.Remove, Not oMenu.IsBeingDropped)
		oMenu.AddMenuItem(eUiMenuCommand.Properties, Not oMenu.IsBeingDropped)

		Return True
	End Function

	Public Overrides Sub DoCommand(ByRef oMenuItem As uiMenuItem)
		Select Case oMenuItem.Mode

			Case eUiMenuCommand.Remove
				' Removal asks for confirmation, and after removal the server repaints with no
				' element given.
				If MessageBox.Show("Are you sure that you want to remove this Task?", "Remove Task " & Name, MessageBoxButtons.YesNo) = DialogResult.Yes Then
					ParentServer.RemoveTask(Me)
					ParentServer.RepaintElement(Nothing)
				End If

			Case eUiMenuCommand.Properties
				ParentServer.ShowProperties(Me)

		End Select
	End Sub

#End Region

	Public Overrides Sub MarkAsDirty()

		Call moParentServer.SetDirty()

	End Sub

End Class
