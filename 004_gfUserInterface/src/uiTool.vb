' Models an abstract diagram tool, a trigger or an action, backed by a plug-in that may be
' missing. Each tool owns an ordered list of parameter handlers and a list of child event
' handlers, draws itself and those children, builds its context menu and writes itself out as XML.
' Both constructors resolve the plug-in and create empty lists, and InitParametersAndEvents must
' run afterwards to fill them from the node and the plug-in's parameter list. Editing settings
' goes through a positional buffer: CreateSettingsBuffer copies values out and stamps each
' handler's BufferIndex, ProcessSettingsMessage edits the buffer, and UpdateSettingsFromBuffer
' copies it back in the same order. CalculatePositions must run before painting or hit testing,
' because both read the rectangles it sets.
Imports System.Drawing
Imports gfInterface.gfComInterface

Public MustInherit Class uiTool

	Inherits uiElement

#Region " Member attributes "

    ''' <summary>
    ''' Box of the tool's own icon, set by CalculatePositions; the four arrow points and the icon
    ''' drawing are all derived from it.
    ''' </summary>
    Private mrectfElement As RectangleF
    ''' <summary>
    ''' Union of the icon box and every child's returned box, used by IsOver and IsOverTigger as the
    ''' outer gate before any finer test.
    ''' </summary>
    Private mrectfHitTest As RectangleF

    ''' <summary>
    ''' uiParameterHandler items in plug-in parameter order; buffer indexes and the numeric ToolId
    ''' in client settings messages both refer to positions in this list.
    ''' </summary>
    Private malParameters As ArrayList
    ''' <summary>
    ''' Child uiEventHandler items, kept in the order they are laid out, painted and written to XML.
    ''' </summary>
    Private malEvents As ArrayList

    ''' <summary>
    ''' Can be Nothing when the plug-in failed to load; painting, menu building and allowed-value
    ''' gathering each test for that before using it.
    ''' </summary>
    Private moPlugIn As uiPlugInClass
    Private moParentEventHandler As uiEventHandler

    ''' <summary>
    ''' One slot per parameter by position, only meaningful between CreateSettingsBuffer and
    ''' UpdateSettingsFromBuffer; adding or removing parameters in between would shift the slots.
    ''' </summary>
    Private moSettingsBuffer() As Object

#End Region

#Region " Constructor "

    ''' <summary>
    ''' The element name comes from the plug-in, so a Nothing plug-in yields an empty name rather
    ''' than an error.
    ''' </summary>
    Public Sub New(ByRef oTask As uiTask, ByRef oParentEventHandler As uiEventHandler, ByRef oPlugIn As uiPlugInClass, sLabel As String, sComment As String, sID As String)
        MyBase.New(oTask, GetPlugInName(oPlugIn), sLabel, sComment, sID)
        Shared_New(oPlugIn, oParentEventHandler)
    End Sub

    'Constructor
    Public Sub New(ByRef oTask As uiTask, ByRef oParentEventHandler As uiEventHandler, ByRef oNode As Xml.XmlNode)
        ' Identity comes from the node's attributes, and "name" serves both as the element name
        ' and as the key for the plug-in lookup below.
        MyBase.New(oTask, _
            gfInterface.Utils.getAttribute(oNode, "name"), _
            gfInterface.Utils.getAttribute(oNode, "label"), _
            gfInterface.Utils.getAttribute(oNode, "comment"), _
            gfInterface.Utils.getAttribute(oNode, "guid"))
        ' If the lookup fails, GetPlugIn has already shown the error and yields Nothing, so the
        ' tool is still built, without a plug-in.
        Shared_New(GetPlugIn(oTask.ParentServer, gfInterface.Utils.getAttribute(oNode, "name")), oParentEventHandler)
    End Sub

    Private Sub Shared_New(ByRef oPlugin As uiPlugInClass, ByRef oParentEventHandler As uiEventHandler)
        ' Runs after the base constructor has set Label, so a blank label is replaced by the
        ' tidied name and menus and drawing always have a caption.
        If Label.Length = 0 Then
            Label = gfInterface.Utils.TidyString(Name)
        End If
        ' Neither constructor fills these lists; InitParametersAndEvents does, and every other
        ' member relies on them existing.
        malParameters = New ArrayList
        malEvents = New ArrayList
        moParentEventHandler = oParentEventHandler
        moPlugIn = oPlugin
    End Sub

    Public Overrides Function CheckForChildren() As Boolean
        ' Only event handlers count as children here; parameters are never treated as children.
        Return malEvents.Count > 0
    End Function

    ''' <summary>
    ''' Event handlers are appended to whatever the list already holds, while parameters are cleared
    ''' and rebuilt on every call.
    ''' </summary>
    Friend Sub InitParametersAndEvents(ByRef oNode As Xml.XmlNode)

        ' A Nothing node is accepted: no events are added and every parameter is built from
        ' plug-in defaults.
        If Not oNode Is Nothing Then

            'Add the event nodes...
            Dim oEventNode As Xml.XmlNode
            Dim oEventHandler As uiEventHandler

            For Each oEventNode In oNode.SelectNodes("on_event")
                oEventHandler = New uiEventHandler(oEventNode, Me, moPlugIn)
                malEvents.Add(oEventHandler)
            Next

        End If

        'Now add the parameters
        malParameters.Clear()
        If Not (PlugInClass Is Nothing) Then

            Dim oPlugInParam As uiParameterClass
            Dim oNewParamNode As Xml.XmlNode
            Dim oParamHandler As uiParameterHandler

            ' One handler per plug-in parameter, whatever the node contains; node params naming no
            ' plug-in parameter are ignored. Example: plug-in declares A and B, node has only
            ' param B, so A gets a default handler with empty strings and B is built from its
            ' node.
            For Each oPlugInParam In PlugInClass.Parameters
                If oNode Is Nothing Then
                    oNewParamNode = Nothing
                Else
                    oNewParamNode = oNode.SelectSingleNode("param[@name='" & oPlugInParam.Name & "']")
                End If
                If oNewParamNode Is Nothing Then
                    oParamHandler = New uiParameterHandler(oPlugInParam, Nothing, "", "", moPlugIn, Me)
                Else
                    oParamHandler = New uiParameterHandler(oNewParamNode, moPlugIn, Me)
                End If
                malParameters.Add(oParamHandler)
            Next

        End If

    End Sub

    ''' <summary>
    ''' Any exception raised while reading the name is rethrown with a message saying the plug-in
    ''' could not be loaded.
    ''' </summary>
    Private Shared Function GetPlugInName(ByRef oPlugIn As uiPlugInClass) As String
        Try
            If oPlugIn Is Nothing Then
                Return ""
            Else
                Return oPlugIn.Name
            End If
        Catch ex As Exception
            Throw New Exception("A PlugIn could not be loaded because " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' When the manager throws, the error is shown to the user and the function ends without a
    ''' Return, so the caller receives Nothing.
    ''' </summary>
    Private Shared Function GetPlugIn(ByRef oServer As uiServer, sPlugInName As String) As uiPlugInClass

        'NB The first time this is called, the server attempts to download it from the server.
        'This is why we have to trap for errors here.
        Try
            Return oServer.PlugInManager.GetPlugIn(sPlugInName)
        Catch ex As Exception
            ui.PresentError(ex, "The PlugIn " & sPlugInName & " could not be loaded.", _
            "Make sure the server has this plug-in installed.")
        End Try

    End Function

#End Region

#Region " Properties, Methods and Functions "

    Public ReadOnly Property PlugInClass As uiPlugInClass
        Get
            Return moPlugIn
        End Get
    End Property

    Public ReadOnly Property ParentEventHandler() As uiEventHandler
        Get
            Return moParentEventHandler
        End Get
    End Property

    Public ReadOnly Property IsTrigger() As Boolean
        Get
            ' Decided by runtime type, so uiTrigger and any class derived from it answer True.
            Return (TypeOf Me Is uiTrigger)
        End Get
    End Property

    Public ReadOnly Property ArrowExitPoint() As PointF
        Get
            ' Middle of the right edge. Example: box (10, 20, 40 wide, 30 high) gives (50, 35).
            Return New PointF(mrectfElement.Right, mrectfElement.Top + (mrectfElement.Height / 2))
        End Get
    End Property

    Public ReadOnly Property ArrowEntryPoint() As PointF
        Get
            ' Middle of the left edge; the same box gives (10, 35).
            Return New PointF(mrectfElement.Left, mrectfElement.Top + (mrectfElement.Height / 2))
        End Get
    End Property

    Public ReadOnly Property NextArrowExitPoint() As PointF
        Get
            ' Centre of the bottom edge; the same box gives (30, 50).
            Return New PointF(mrectfElement.Left + (mrectfElement.Width / 2), mrectfElement.Bottom)
        End Get
    End Property

    Public ReadOnly Property NextArrowEntryPoint() As PointF
        Get
            ' Centre of the top edge; the same box gives (30, 20).
            Return New PointF(mrectfElement.Left + (mrectfElement.Width / 2), mrectfElement.Top)
        End Get
    End Property

    ''' <summary>
    ''' Default property, so tool("x") looks up parameter "x" by linear search. A found parameter
    ''' with no value returns the placeholder "{x}"; when no parameter matches, the getter ends
    ''' without Return and yields Nothing.
    ''' </summary>
    Default Public ReadOnly Property GetParameterValue(ByVal sParameter As String) As String
        Get
            Dim oParam As uiParameterHandler
            oParam = gfInterface.Utils.UnsortedSearch(Me.malParameters, sParameter)
            If Not oParam Is Nothing Then
                If oParam.Value Is Nothing Then
                    Return "{" & sParameter & "}"
                Else
                    Return CStr(oParam.Value)
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Routes by group id: empty goes to the default client handler, a "client-" prefix goes to a
    ''' built-in client handler for one parameter, anything else goes to the server under this
    ''' tool's name. bValid is cleared first so only a handler can set it, and any exception becomes
    ''' a red table row instead of propagating.
    ''' </summary>
    Public Function ProcessSettingsMessage(ByRef oMessage As SettingsGroupMessage, ByRef oClientSettings As ClientSettingsHandler, ByRef bValid As Boolean) As String

        Dim sHTML As String
        Dim sGroupId As String
        sGroupId = oMessage.GroupId

        Try

            bValid = False

            If sGroupId = "" Then

                'The default settings group
                sHTML = oClientSettings.GetSettingsGroupHTML_Default(oMessage, Me.moSettingsBuffer, bValid)

            ElseIf sGroupId.StartsWith("client-") Then

                'Settings group run on the client
                Dim sClientGroupId As String
                Dim oParam As uiParameterHandler
                Dim iBufferIndex As Integer

                ' ToolId here is the parameter's position in malParameters, e.g. "2" selects the
                ' third; its BufferIndex from CreateSettingsBuffer tells the handler which buffer
                ' slot to edit.
                oParam = Me.malParameters(CInt(oMessage.ToolId))
                iBufferIndex = oParam.BufferIndex

                'Now call the appropriate function
                sClientGroupId = sGroupId.Substring("client-".Length).ToUpper

                Select Case sClientGroupId

                    Case "WHEN"
                        sHTML = StandardClientHandlers.HandleSettingsGroup_WHEN(oParam.PrettyName, oParam.Description, oMessage, Me.moSettingsBuffer, iBufferIndex, bValid)

                End Select

            Else

                'Settings group run on the server
                sHTML = ParentServer.GetSettingsGroupHTML(Me.Name, oMessage, moSettingsBuffer, bValid)

            End If
        Catch ex As Exception
            ' sGroupId was read before the Try, so it is available to name the failing group here.
            sHTML = "<TR><TD colspan=2><font color=red>Settings Handler " & sGroupId & " returned the following error : " _
                    & ex.Message & "</font></TD></TR>"
        End Try

        Return sHTML

    End Function

    ''' <summary>
    ''' ReDim takes the upper bound, so the array gets Count + 1 slots and the loop fills only the
    ''' first Count. Example: three parameters give slots 0 to 3, with parameters in 0, 1 and 2 and
    ''' BufferIndex set to the same numbers.
    ''' </summary>
    Public Sub CreateSettingsBuffer()

        'Creates the setting buffer and populates it with current values
        ReDim moSettingsBuffer(malParameters.Count)
        Dim iIndex As Integer = 0
        Dim oParam As uiParameterHandler

        For Each oParam In malParameters
            moSettingsBuffer(iIndex) = oParam.Value
            oParam.BufferIndex = iIndex
            iIndex += 1
        Next

    End Sub

    ''' <summary>
    ''' Relies on the list order being unchanged since CreateSettingsBuffer, since slot i is copied
    ''' back into the i-th parameter.
    ''' </summary>
    Public Sub UpdateSettingsFromBuffer()

        'Copies the buffered values back into the parameters
        Dim iIndex As Integer = 0
        Dim oParam As uiParameterHandler

        For Each oParam In malParameters
            oParam.Value = moSettingsBuffer(iIndex)
            iIndex += 1
        Next

    End Sub

    ''' <summary>
    ''' A trigger restarts the level at 1, while any other tool first asks its parent event handler
    ''' to add values and adjust the level. This tool's plug-in values are then appended at the
    ''' current level unless it is the target, and the level is raised by one for the caller.
    ''' Example: a trigger appends at level 1 and returns 2.
    ''' </summary>
    Public Sub GetAllowedValues(ByRef asAllowedValues As ArrayList, ByRef oEventHandler As uiEventHandler, _
                                    ByRef oTargetTool As uiTool, ByRef iLevel As Integer)

        If asAllowedValues Is Nothing Then asAllowedValues = New ArrayList

        If Me.IsTrigger Then
            iLevel = 1
        Else
            moParentEventHandler.GetAllowedValues(asAllowedValues, Me, iLevel)
        End If

        ' The target tool's own values are never offered to itself, and a tool without its
        ' plug-in has none.
        If Not oTargetTool Is Me AndAlso Not moPlugIn Is Nothing Then
            Me.moPlugIn.AppendAllowedValues(asAllowedValues, Me, iLevel)
        End If

        iLevel += 1

    End Sub

    Public Overrides Sub AppendSettings(ByRef oParameters As ArrayList)
        ' Only this tool's own parameter handlers are appended, at the end of the list; children
        ' are handled by AppendAllSettings.
        If oParameters Is Nothing Then oParameters = New ArrayList
        oParameters.InsertRange(oParameters.Count, malParameters)
    End Sub

    Public Overrides Sub AppendAllSettings(ByRef oParameters As ArrayList)

        Dim oEventHandler As uiEventHandler
        ' Own parameters go first, then each event handler's settings in list order, giving a
        ' depth-first listing of the whole subtree.
        AppendSettings(oParameters)
        For Each oEventHandler In malEvents
            oEventHandler.AppendAllSettings(oParameters)
        Next

    End Sub

    Public Overrides Sub PaintElementBackground(ByRef oCanvas As Graphics, ByRef oSelected As uiElement, ByRef oHovered As uiElement)

        If Not IsDeleted() Then

            Dim oImage As Image

            ' Without a plug-in, a shared placeholder image is loaded once from the assembly's
            ' resources and cached on ui; a failed load is ignored, leaving the image Nothing.
            If moPlugIn Is Nothing Then
                If ui.missingimage Is Nothing Then
                    Try
                        Dim oRM As New Resources.ResourceManager("gfUserInterface.gfUserInterface", System.Reflection.Assembly.GetExecutingAssembly())
                        ui.missingimage = oRM.GetObject("missing")
                    Catch ex As Exception
                        'do nothing
                    End Try
                End If
                oImage = ui.missingimage
            Else
                oImage = moPlugIn.Image
            End If

            ui.DrawElement(oCanvas, mrectfElement, oImage, Me.Label, Me, oSelected, oHovered)

        End If

    End Sub

    Public Overrides Sub PaintChildBackground(ByRef oCanvas As Graphics, ByRef oSelected As uiElement, ByRef oHovered As uiElement)

        'Draw the children
        Dim bDrawHover As Boolean = False
        Dim bDrawSelected As Boolean = False

        If Not IsDeleted() Then

            Dim oEventHandler As uiEventHandler
            ' Handlers that are hovered or selected are skipped here and painted after the loop so
            ' they end up on top; because of the ElseIf, one that is both only sets the hover flag
            ' and is painted once.
            For Each oEventHandler In malEvents
                If oEventHandler Is oHovered Then
                'if the element is hovering, and is not selected, then bring it to the front
                bDrawHover = True
                ElseIf oEventHandler Is oSelected Then
                bDrawSelected = True
                Else
                    oEventHandler.PaintBackground(oCanvas, oSelected, oHovered)
                End If
            Next

            'Now draw the hovered and selected items, forcing them to the top
            If bDrawHover And Not (oHovered Is Nothing) Then oHovered.Paint(oCanvas, oSelected, oHovered)
            If bDrawSelected Then oSelected.Paint(oCanvas, oSelected, oHovered)

        End If

    End Sub

    ''' <summary>
    ''' Foregrounds need no reordering, so every child is painted in list order.
    ''' </summary>
    Public Overrides Sub PaintChildForeground(ByRef oCanvas As Graphics, ByRef oSelected As uiElement, ByRef oHovered As uiElement)
        Dim oEventHandler As uiEventHandler
        If Not IsDeleted() Then
            For Each oEventHandler In malEvents
                oEventHandler.PaintForeground(oCanvas, oSelected, oHovered)
            Next
        End If
    End Sub

    Public Overrides Sub DeleteChildren()

        Dim oEventHandler As uiEventHandler
        ' Every child is told to delete itself before the list is emptied.
        For Each oEventHandler In malEvents
            oEventHandler.DeleteElement()
        Next
        malEvents.Clear()

    End Sub

    Public Overrides Function CreateContextMenu(ByRef oMenu As uiContextMenu) As Boolean

        Dim bIsEnabled As Boolean = True

        'disable the replace, insert before, insert after if the trigger is being dropped
        If oMenu.IsBeingDropped AndAlso oMenu.IsDroppedTrigger Then
            bIsEnabled = False
        End If

        Dim oNewMenuItem As MenuItem
        Dim oPlugInEvent As uiEventClass
        Dim oEventHandler As uiEventHandler
        Dim bNoneFound As Boolean
        Dim sCaption As String

        If Not Me.moPlugIn Is Nothing Then
            'add menu captions for each event
            For Each oPlugInEvent In moPlugIn.Events

                bNoneFound = True

                For Each oEventHandler In malEvents

                    If oEventHandler.EventClass Is oPlugInEvent Then

                        If oPlugInEvent.AllowMultiple Then
                            ' An event allowing several handlers gets one header with a New Event
                            ' Handler entry, added only at its first matching handler; each
                            ' handler then gets a caption showing its value.
                            If bNoneFound Then
                                oNewMenuItem = oMenu.AddMenuItem(oEventHandler.Name, bIsEnabled)
                                oMenu.AddMenuItem(oNewMenuItem, oPlugInEvent, Nothing, eUiMenuCommand.New_Event_Handler, False, True)
                            End If
                            If oEventHandler.Value.Length = 0 Then
                                sCaption = "  <Any Value>"
                            Else
                                sCaption = "   (" & oEventHandler.Value & ")"
                            End If
                        Else
                            ' The label is shown only when it differs from the name both as
                            ' written and once tidied. Example: name "OnError" with label
                            ' "OnError" shows just "OnError".
                            If (oEventHandler.Name = oEventHandler.Label) OrElse (oEventHandler.Name = gfInterface.Utils.TidyString(oEventHandler.Label)) Then
                                sCaption = oEventHandler.Name
                            Else
                                sCaption = oEventHandler.Name & " - " & oEventHandler.Label
                            End If
                        End If
                        oNewMenuItem = oMenu.AddMenuItem(sCaption, bIsEnabled)

                        oMenu.AddMenuItem(oNewMenuItem, oPlugInEvent, oEventHandler, eUiMenuCommand.Replace, False, True)

                        'Dont allow inserts if the target is a trigger
                        If Not oMenu.IsTrigger Then
                            oMenu.AddMenuItem(oNewMenuItem, oPlugInEvent, oEventHandler, eUiMenuCommand.Insert_Before, False, True)
                            oMenu.AddMenuItem(oNewMenuItem, oPlugInEvent, oEventHandler, eUiMenuCommand.Insert_After, False, True)
                        End If

                        ' Remove is offered but disabled while something is being dropped.
                        oMenu.AddMenuItem(oNewMenuItem, oPlugInEvent, oEventHandler, eUiMenuCommand.Remove, False, Not oMenu.IsBeingDropped)
                        bNoneFound = False

                    End If

                Next
                If bNoneFound Then
                    oNewMenuItem = oMenu.AddMenuItem(gfInterface.Utils.TidyString(oPlugInEvent.Name), bIsEnabled)
                    oMenu.AddMenuItem(oNewMenuItem, oPlugInEvent, Nothing, eUiMenuCommand.New_Event_Handler, False, True)
                End If
            Next
        End If

        Return True

    End Function

    Public Overrides Sub DoCommand(ByRef oMenuItem As uiMenuItem)

        ' Top-level items act on the tool itself; other items act on an existing event handler,
        ' except New Event Handler, which is handled here because that handler does not exist yet.
        If oMenuItem.TopLevel Then
            Select Case oMenuItem.Mode
                Case eUiMenuCommand.Replace
                    DoReplace(oMenuItem, Nothing, Me.TypeName, False)
                Case eUiMenuCommand.Remove
                    Me.DoRemove()
                Case eUiMenuCommand.Cut
                    DoCut()
                Case eUiMenuCommand.Copy
                    DoCopy()
                Case eUiMenuCommand.Save
                    SaveFragment()
                Case eUiMenuCommand.Properties
                    ParentServer.ShowProperties(Me)
            End Select

        Else
            If oMenuItem.Mode = eUiMenuCommand.New_Event_Handler Then
                DoNewEventHandler(oMenuItem)
            Else
                oMenuItem.EventHandler.DoCommand(oMenuItem)
            End If
        End If

        'Simply repaint the parent element
        ParentServer.RepaintElement(Nothing)

    End Sub

    ''' <summary>
    ''' Only if the base DoReplace returns True is a handler added: for an event allowing several
    ''' handlers the user is asked for the selecting value, and InputBox gives an empty string on
    ''' cancel. The new action comes from the plug-in or from the first child of the returned
    ''' document's root element.
    ''' </summary>
    Public Function DoNewEventHandler(ByRef oMenuItem As uiMenuItem) As Object

        Dim oPlugIn As uiPlugInClass
        Dim oEvent As uiEventClass
        Dim oXMLDoc As Xml.XmlDocument
        Dim sValue As String

        oPlugIn = oMenuItem.PlugIn
        oEvent = oMenuItem.EventClass
        sValue = ""

        If MyBase.DoReplace(oMenuItem, oXMLDoc, "Action", True) Then

            If oEvent.AllowMultiple Then
                Dim sPrompt As String = "Please enter the "
                Dim sValueName As String
                sValueName = oEvent.ValueHint(Me)
                If sValueName.Length > 0 Then
                    sPrompt &= sValueName
                Else
                    sPrompt &= "value"
                End If
                sPrompt &= " used to select this event handler."
                sValue = InputBox(sPrompt, "Enter Multiple Value")
            End If

            'Always have to add the new fragment...
            If oMenuItem.FromPlugin Then
                Me.AddEventHandler(oEvent, sValue, oPlugIn)
            Else
                Me.AddEventHandler(oEvent, sValue, oXMLDoc.DocumentElement.FirstChild)
            End If

        End If

    End Function

    ''' <summary>
    ''' Here only the confirmation result is returned; passing True as bConfirmed hands that along
    ''' to ConfirmOperation.
    ''' </summary>
    Public Overridable Function DoRemove(Optional ByVal bConfirmed As Boolean = False) As Boolean

        If ConfirmOperation("Remove", bConfirmed) Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Sub DoCut()

        ' Confirmation is asked once, then DoRemove(True) avoids a second prompt; the copy is
        ' taken before removal so the fragment still has its content.
        If ConfirmOperation("Cut", False) Then
            CopyFragmentToClipboard()
            DoRemove(True)
        End If

    End Sub

    Public Sub DoCopy()
        CopyFragmentToClipboard()
    End Sub

    Friend Sub CopyFragmentToClipboard()
        ' Passing True asks the clipboard to keep the text after the application exits.
        System.Windows.Forms.Clipboard.SetDataObject(getXML(), True)
    End Sub

    ''' <summary>
    ''' The tool as a library fragment: &lt;norrofen_fragment type="Action"&gt; around the action, or
    ''' type="Trigger" around the trigger's whole task, as paste, load and New Task read them.
    ''' </summary>
    Public Function getXML() As String
        Dim oXMLout As Xml.XmlTextWriter = gfInterface.Utils.GetInMemoryXMLWriter
        oXMLout.WriteStartElement("norrofen_fragment")
        oXMLout.WriteAttributeString("type", TypeName)
        If IsTrigger Then
            ParentTask.writeXML(oXMLout)
        Else
            writeXML(oXMLout)
        End If
        oXMLout.WriteEndElement()
        Return gfInterface.Utils.ConvertXmlTextWriterToString(oXMLout)
    End Function

    Friend Function SaveFragment()

        Dim dlg As New SaveFileDialog
        dlg.InitialDirectory = ui.GetLibraryDirectory()

        Dim sFilePath As String

        ' Default file name: a trigger uses its label, an action uses the task label plus "_" and
        ' its label when it has one.
        If IsTrigger Then
            sFilePath = Label
        Else
            sFilePath = ParentTask.Label
            If Label.Length > 0 Then sFilePath &= "_" & Label
        End If

        ' Colons and dots are removed and backslashes become dashes. Example: task "Daily.Run" and
        ' label "C:\x" give "DailyRun_C-x".
        sFilePath = sFilePath.Replace(":", "").Replace("\", "-").Replace(".", "")

        dlg.FileName = sFilePath & ".xml"
        dlg.Filter = "task files (*.xml)|*.xml"
        dlg.DefaultExt = "xml"
        dlg.OverwritePrompt = True
        dlg.Title = "Save " & TypeName
        dlg.ValidateNames = True

        If dlg.ShowDialog = DialogResult.OK Then
            sFilePath = dlg.FileName
            Dim sContents As String
            sContents = getXML()
            ' The dialog has already asked before overwriting, so an existing file is deleted and
            ' the contents written fresh.
            If System.IO.File.Exists(sFilePath) Then System.IO.File.Delete(sFilePath)
            Dim oWriter As System.IO.StreamWriter
            oWriter = System.IO.File.CreateText(sFilePath)
            oWriter.Write(sContents)
            oWriter.Close()
        End If

    End Function

    ''' <summary>
    ''' The icon is placed at the offset and the children form a column to its right, starting at
    ''' the same Y, each one below the running union plus vertical spacing. The union is stored as
    ''' the hit-test area and returned.
    ''' </summary>
    Public Overrides Function CalculatePositions(ptOffset As Point) As RectangleF

        Dim rectfChild As RectangleF
        Dim rectTotal As RectangleF
        Dim oEventHandler As uiEventHandler

        mrectfElement = New RectangleF(ptOffset.X, ptOffset.Y, ui.elementWidth, ui.elementHeight)
        ' ptOffset is a ByVal structure, so these moves never reach the caller. Example: offset
        ' (0,0) with horizontal spacing 60 starts the children at X 60.
        ptOffset.X = ptOffset.X + ui.elementSpacingX

        'The rect for the click region is the bounds of all the elements
        With mrectfElement
            rectTotal = mrectfElement

            For Each oEventHandler In malEvents
                rectfChild = oEventHandler.CalculatePositions(ptOffset)
                ' An empty child box is left out of the union, but the next child's Y is still set
                ' from the current total.
                If Not rectfChild.IsEmpty Then
                    rectTotal = RectangleF.Union(rectTotal, rectfChild)
                End If
                ' Spacing is taken from the union rather than the last child, so a tall child
                ' pushes every later one down. Example: total bottom 30 and vertical spacing 10
                ' put the next child at Y 40; CInt rounds to the nearest integer.
                ptOffset.Y = CInt(rectTotal.Bottom + ui.elementSpacingY)
            Next
        End With

        mrectfHitTest = rectTotal
        Return rectTotal

    End Function

#Region "Create New Event Handler - both function and insert into doc"

    Public Function NewEventHandler(ByRef oEventClass As uiEventClass, _
                                                sValue As String, _
                                                ByRef oNewActionPlugIn As uiPlugInClass) As uiEventHandler

        Return New uiEventHandler(Me, oEventClass, sValue, oNewActionPlugIn)

    End Function

    Public Function NewEventHandler(ByRef oEventClass As uiEventClass, _
                                        sValue As String, _
                                        ByRef oFragment As Xml.XmlNode) As uiEventHandler
        Return New uiEventHandler(Me, oEventClass, sValue, oFragment)

    End Function

    Public Function AddEventHandler(ByRef oEventClass As uiEventClass, sValue As String, ByRef oNewActionPlugIn As uiPlugInClass) As uiAction
        Return AddEventHandler(NewEventHandler(oEventClass, sValue, oNewActionPlugIn))
    End Function

    Public Function AddEventHandler(ByRef oEventClass As uiEventClass, sValue As String, ByRef oFragment As Xml.XmlNode) As uiAction

        Return AddEventHandler(NewEventHandler(oEventClass, sValue, oFragment))

    End Function

    'Actually creates and inserts the event handler into the doc
    Public Function AddEventHandler(ByRef oUiEventHandler As uiEventHandler) As uiAction
        ' The new handler goes at the end of the list and the tool is marked dirty; its first
        ' action is returned to the caller.
        malEvents.Add(oUiEventHandler)
        Dim oAction As uiAction = oUiEventHandler.GetFirstAction
        MarkAsDirty()
        Return oAction
    End Function

#End Region

    Public Sub RemoveEventHandler(ByRef oEventHandler As uiEventHandler)
        ' The handler leaves the list before it is told to delete itself, and the tool is then
        ' marked dirty.
        malEvents.Remove(oEventHandler)
        oEventHandler.Delete()
        MarkAsDirty()
    End Sub

    ''' <summary>
    ''' Handlers are matched by event class name and every one is scanned, so with several matches
    ''' the last one's first action is returned, and with none the result is Nothing.
    ''' </summary>
    Public Function GetFirstAction(ByVal sEvent As String) As uiAction

        Dim oEvent As uiEventHandler
        For Each oEvent In malEvents
            If oEvent.EventClass.Name = sEvent Then
                GetFirstAction = oEvent.GetFirstAction()
            End If
        Next

    End Function

    Public Overrides Sub writeXML(ByVal xmlWriter As System.Xml.XmlTextWriter)

        ' After the base output, parameters then event handlers are written as the child content
        ' that InitParametersAndEvents later reads back by name.
        MyBase.WriteXML(xmlWriter)

        Dim oParam As uiParameterHandler
        Dim oEvent As uiEventHandler
        For Each oParam In malParameters
            oParam.writeXML(xmlWriter)
        Next
        For Each oEvent In malEvents
            oEvent.writeXML(xmlWriter)
        Next

    End Sub


#End Region

#Region " Mouse Commands "

    ''' <summary>
    ''' Inside the outer hit-test area, a point on the icon returns this tool; otherwise the first
    ''' child reporting a hit is returned. A point outside the area returns Nothing.
    ''' </summary>
    Public Overrides Function IsOver(ByVal ptPosition As PointF, ByRef oDrawOptions As uiDrawOptions) As uiElement

        'Search thru the children. If barely over the bounds of this item find the child which is closest / over it
        'else use the bounds of this element
        'NB This should really be the bounds of all the children (peers) since there is no opportunity for cast matching with this tool.
        Dim oItemOver As uiElement = Nothing

        With oDrawOptions
            If .IsPointInside(ptPosition, Me.mrectfHitTest) Then
                'Now see if is over the tool
                If .IsPointInside(ptPosition, Me.mrectfElement) Then
                    Return Me
                Else
                    Dim oEventHandler As uiEventHandler
                    'else check the children
                    For Each oEventHandler In malEvents
                        oItemOver = oEventHandler.IsOver(ptPosition, oDrawOptions)
                        If Not oItemOver Is Nothing Then
                            Return oItemOver
                        End If
                    Next
                End If
            End If
        End With

        Return oItemOver

    End Function

    Public Function IsOverTigger(ByVal ptPosition As PointF, ByRef oDrawOptions As uiDrawOptions) As Boolean

        ' Tests only the outer area, so a point over any child counts the same as one over the
        ' icon.
        IsOverTigger = oDrawOptions.IsPointInside(ptPosition, Me.mrectfHitTest)

    End Function

    Public Overrides Function CanDrop(bAction As Boolean) As Boolean

        ' Nothing can be dropped onto a tool through this check, whatever kind of item is being
        ' dragged.
        Return False

    End Function

#End Region

#Region " Client settings coding support"

    Public Sub WriteGroupHandler(sToolId As String, sGroupId As String, ByRef oClientSettingsHandler As ClientSettingsHandler)
        oClientSettingsHandler.WriteGroupStart(sToolId, sGroupId)
        ' The group is rendered from an "init" message with no value, and the validity flag is
        ' passed as the literal False, so the result is not kept.
        oClientSettingsHandler.Append(ProcessSettingsMessage(New SettingsGroupMessage(sToolId, sGroupId, "", Nothing, "init"), oClientSettingsHandler, False))
        oClientSettingsHandler.WriteGroupEnd()
    End Sub

    Public Structure update_param
        Public sName As String
        Public sComment As String
        Public oValue As Object
    End Structure

#End Region

End Class
