Imports gfInterface.Utils
Imports System.IO
Imports System.Xml


''' <summary>
''' Abstract base for every flowchart element. It holds the name, label, hover comment and ID, the
''' links to the parent task and server, the time a blink ends, and a deleted flag that stops all
''' painting.
''' </summary>
Public MustInherit Class uiElement

#Region " Class Members "

  Private msComment As String
  Private msLabel As String
  Private msName As String
  Private mguidID As System.Guid
  Private moParentTask As uiTask
  Private moParentServer As uiServer
  Private mdtBlinkFinish As Date
  Private mbDeleted As Boolean  '	used to signal whether an action has been deleted

#End Region

#Region " Class methods "

  Public MustOverride Sub DeleteChildren()
  Public MustOverride Function CreateContextMenu(ByRef oMenu As uiContextMenu) As Boolean
  Public MustOverride Function IsOver(ByVal ptPosition As PointF, ByRef oDrawOptions As uiDrawOptions) As uiElement
  Public MustOverride Function CalculatePositions(ByVal ptOffset As Point) As RectangleF

#End Region

#Region " Constructors "

  ''' <summary>create an element and add it to the lookup table</summary>
  ''' <param name="oTask">The parent task</param>
  ''' <param name="sName">The name of the element</param>
  ''' <param name="sLabel">The lbl of the element</param>
  ''' <param name="sComment">the comment for mouse hover</param>
  ''' <param name="sID"> the GUID of the element</param>
  Public Sub New(ByVal oTask As uiTask, ByVal sName As String, _
                 ByVal sLabel As String, ByVal sComment As String, _
                 ByVal sID As String)
    ' Fields and ID are set first, so the element already has its name and ID when the server's
    ' quick lookup registers it below.
    element_shared_new(sName, sLabel, sComment, sID)
    moParentTask = oTask
    If Not oTask Is Nothing Then moParentServer = oTask.ParentServer()
    'this is very dodgy: we need to add a real element before we add a quickLookup 
    '  but the element constructor needs a guid
    If Not oTask Is Nothing Then
      If Not (oTask.ParentServer Is Nothing) Then
        oTask.ParentServer.AddQuickLookupElement(Me)
      End If
    End If
  End Sub

  ''' <summary>create the element within the server root</summary>
  Public Sub New(ByVal oServer As uiServer, ByVal sName As String, _
       ByVal sLabel As String, ByVal sComment As String, _
       ByVal sID As String)
    element_shared_new(sName, sLabel, sComment, sID)
    moParentServer = oServer
    ' The element is its own parent task here, so this constructor only works on an instance
    ' that is itself a uiTask. Any other type fails the conversion at run time.
    moParentTask = Me
  End Sub


  ''' <summary>from a class who owns this decendent and knows w</summary>
  Public Sub New(ByVal sName As String, ByVal sLabel As String, _
 ByVal sComment As String, ByVal sID As String)
    element_shared_new(sName, sLabel, sComment, sID)
    ' The element is its own server and ParentTask stays Nothing. Members that go through
    ' ParentTask, such as StartBlink and Blink, cannot be used on it.
    moParentServer = Me
  End Sub

  ''' <summary>
  ''' Used by the user interface model to create a new element without actually assigning it to anything
  ''' the object is then dropped (say from the palette), into a task and actually created.
  ''' There will only ever be one of these new objects
  ''' </summary>
  Public Sub New()
    ' No ID is parsed here, so ID stays Guid.Empty and writeXML leaves out the guid attribute.
    element_shared_new("", "", "", "")
  End Sub

  Public Sub element_shared_new(ByVal sName As String, _
      ByVal sLabel As String, ByVal sComment As String, _
      ByVal sID As String)
    msName = sName
    msLabel = sLabel
    msComment = sComment
    mbDeleted = False
    ' Date(0) means no blink is pending. IsBlinked and Blink both test against it.
    mdtBlinkFinish = New Date(0)
    ' A non-empty sID must be valid Guid text or the Guid constructor throws a FormatException.
    ' A Nothing sID fails on .Length.
    If sID.Length > 0 Then
      mguidID = New System.Guid(sID)
    End If
  End Sub

  ''' <summary>register the element as deleted, so it's not shown anymore</summary>
  Public Sub DeleteElement()
    ' The flag is set before the children are removed. Every Paint* entry point skips deleted
    ' elements, so this element stops drawing at once.
    mbDeleted = True
    DeleteChildren()
  End Sub


  ''' <summary>has this component been removed by the user?</summary>
  ''' <returns>true if deleted</returns>
  Public Function IsDeleted() As Boolean
    IsDeleted = mbDeleted
  End Function

#End Region

#Region " Basic Properties "


  Public ReadOnly Property ID() As System.Guid
    Get
      Return mguidID
    End Get
  End Property

  Public ReadOnly Property ParentTask() As uiTask
    Get
      Return moParentTask
    End Get
  End Property

  Public ReadOnly Property ParentServer() As uiServer
    Get
      Return moParentServer
    End Get
  End Property


  Public Property Comment() As String
    Get
      Return msComment
    End Get
    Set(ByVal Value As String)
      msComment = Value
    End Set
  End Property

  Public Property Label() As String
    Get
      Return msLabel
    End Get
    Set(ByVal Value As String)
      msLabel = Value
    End Set
  End Property

  Public ReadOnly Property Name() As String
    Get
      Return msName
    End Get
  End Property

  ''' <summary>
  ''' Is this element currently "blinking" with redness?
  ''' </summary>
  Public ReadOnly Property IsBlinked() As Boolean
    Get
      ' The sentinel check comes first, so an element that never blinked reports False without
      ' comparing against the clock.
      If mdtBlinkFinish > New Date(0) AndAlso Now < mdtBlinkFinish Then
        Return True
      Else : Return False
      End If
    End Get
  End Property

  Public ReadOnly Property TypeName() As String
    Get
      ' Drops the first two characters of the class name, so uiAction gives "Action". The result
      ' is used in prompts, as the XML element name and as a paste destination type. A class
      ' name shorter than two characters throws.
      Return Me.GetType().Name.Substring(2)
    End Get
  End Property


#End Region

#Region " Do Menu "

  Public Overridable Sub DoCommand(ByRef oMenuItem As uiMenuItem)

  End Sub

  ''' <summary>
  ''' Open a dialog box to allow selection of a NorroFen-defined actions file
  ''' from disk. The file may contain a single action, a set of actions, a condition or
  ''' or a full task.
  ''' </summary>
  ''' <param name="oXML">An XML doc that contains the contents of the file</param>
  ''' <returns>True if file loaded OK</returns>
  Friend Function GetNorroFenFragmentFromFile(ByRef oXML As XmlDocument) As Boolean
    Dim oOFD As New OpenFileDialog()
    Dim sFile As String
    Dim oException As XmlException
    Dim oIOException As IOException
    ' Returns True only when a file was chosen, parsed and has a norrofen_fragment root. oXML can
    ' still hold a parsed document when the result is False.
    GetNorroFenFragmentFromFile = False

    oOFD.InitialDirectory = ui.GetLibraryDirectory()
    oOFD.Filter = "task files (*.xml)|*.xml"
    oOFD.DefaultExt = "xml"
    oOFD.CheckFileExists = True
    oOFD.CheckPathExists = True
    oOFD.Title = "Load from File"
    oOFD.ValidateNames = True

    If oOFD.ShowDialog() = DialogResult.OK Then
      sFile = oOFD.FileName
      oXML = New XmlDocument()
      ' With no resolver, external DTDs and entities referenced by the file are not fetched
      ' while loading.
      oXML.XmlResolver = Nothing
      ' Only IOException and XmlException are reported here. Any other exception from Load
      ' reaches the caller.
      Try
        oXML.Load(sFile)
        If Not IsNorroFenFragment(oXML) Then
          MsgBox(Path.GetFileName(sFile) & " is not a NORROFEN library file.", _
              MsgBoxStyle.OKOnly)
        Else : GetNorroFenFragmentFromFile = True
        End If
      Catch oIOException
        MsgBox("The following File error occured while trying to load " & _
          Path.GetFileName(sFile) & vbCrLf & _
             oIOException.Message)
      Catch oException
        MsgBox("The following XML error occured while trying to load " & _
            Path.GetFileName(sFile) & vbCrLf & _
            oException.Message)
      End Try
    End If
  End Function


  Friend Function GetNorroFenFragmentFromClipboard(ByRef oXML As XmlDocument) As Boolean
    Dim clipboardData As IDataObject
    Dim clipboardText As String
    Dim oException As XmlException
    clipboardData = Clipboard.GetDataObject()
    GetNorroFenFragmentFromClipboard = False
    ' Only the text format is read. With no text on the clipboard, oXML is left untouched and
    ' the result is False.
    If clipboardData.GetDataPresent(DataFormats.Text) Then
      clipboardText = clipboardData.GetData(DataFormats.Text)
      oXML = New XmlDocument()
      oXML.XmlResolver = Nothing
      Try
        oXML.LoadXml(clipboardText)
        If Not IsNorroFenFragment(oXML) Then
          MsgBox("The clipboard doesn't contain NORROFEN information.", _
              MsgBoxStyle.OKOnly)
        Else : GetNorroFenFragmentFromClipboard = True
        End If
      Catch oException
        MsgBox("The following XML error occured while trying to paste " & vbCrLf & _
               oException.Message)
      End Try
    End If
  End Function

  ''' <summary>
  ''' Figure out what type of single action is in the given XmlFragment.
  ''' The fragment that is passed in can be an action, a condition or
  ''' a task.  This method will determine what kind of thing is in this fragment
  ''' and return the kind of thing it is.  The thing that is returned should be
  ''' one of the following four values: "Event", or "Condition" or
  ''' "Task" or "Action"
  ''' </summary>
  ''' <param name="oXml">An XML doc of the fragment to return type of</param>
  Friend Function GetFragmentType(ByRef oXml As XmlDocument) As String
    ' Returns the root's "type" attribute. When it is missing, the attribute lookup gives
    ' Nothing and .Value throws, so the function ends without a Return and yields Nothing.
    Try
      Return oXml.DocumentElement.Attributes("type").Value
    Catch
      'probably it has no attribute, and is simply an Action or a Condition element
    End Try
  End Function

  ''' <summary>
  ''' Determine whether an Xml document is actually a NorroFen fragment.
  ''' </summary>
  ''' <param name="oXml">Xml string to be checked</param>
  ''' <returns>true of Xml is a norrofen fragment</returns>
  Friend Function IsNorroFenFragment(ByRef oXml As XmlDocument) As Boolean
    If (oXml Is Nothing) Then
      Return False
    End If
    ' The root element name must match "norrofen_fragment" exactly.
    Return (oXml.DocumentElement.Name = "norrofen_fragment")
  End Function

  ''' <summary>
  ''' Default code for replacing a single action with something else
  ''' </summary>
  ''' <param name="oMenuItem">The menu item that was chosen</param>
  ''' <param name="oFragment">An empty document object, that will be filled by a clipboard or file object</param>
  ''' <param name="sDestinationType">The name of the type of object that we should be replacing by. E.G. if this is 
  ''' a .DoReplace (not a trigger) then it will be "Event" or "Condition". If this is a task trigger then we will be able to 
  ''' replace by e.g OnDocumentChanged or ByEmail as well as "EventFired" or "ConditionCheck"</param>
  Public Overridable Function DoReplace(ByRef oMenuItem As uiMenuItem, ByRef oFragment As System.Xml.XmlDocument, ByVal sDestinationType As String, ByVal bConfirmed As Boolean) As Boolean
    ' Confirmation comes before any reading, so a declined prompt loads nothing. bConfirmed =
    ' True skips the prompt. Without clipboard or file as a source, only confirmation is asked
    ' and oFragment is not touched.
    Dim bOK As Boolean = False
    Dim sOperationName As String
    sOperationName = GetEnumName(oMenuItem.Mode)
    If oMenuItem.FromClipboard Then
      If ConfirmOperation(sOperationName & " from Clipboard", bConfirmed) Then
        If GetNorroFenFragmentFromClipboard(oFragment) AndAlso CanPasteFragment(oFragment, sDestinationType) Then
          bOK = True
        End If
      End If
    ElseIf oMenuItem.FromFile Then
      If ConfirmOperation(sOperationName & " from File", bConfirmed) Then
        If GetNorroFenFragmentFromFile(oFragment) AndAlso CanPasteFragment(oFragment, sDestinationType) Then
          bOK = True
        End If
      End If
    Else
      bOK = ConfirmOperation("Replace", bConfirmed)
    End If
    Return bOK
  End Function


  ''' <summary>
  ''' Determine whether a given XML fragment can be placed in the specified destination parent
  ''' </summary>
  ''' <param name="oXMLFragment">A XmlDoc that contains the fragment to copy. The only thing that cares about this is triggers -
  ''' a condition or action can get it's destination from the element name, but triggers can have many types - OnActionFired as well as OnTimer </param>
  ''' <param name="sDestinationType">The destination type - 'Condition','Action' or 'Trigger'</param>
  Public Function CanPasteFragment(ByVal oXMLFragment As Xml.XmlDocument, ByVal sDestinationType As String) As Boolean
    Dim sType As String
    Dim bReturn As Boolean = False
    sType = Me.GetFragmentType(oXMLFragment)
    ' Only "Trigger" and "Action" destinations can succeed. Any other destination returns False
    ' without a message. A fragment with no type attribute gives Nothing, which is not equal to
    ' "Action" or "Trigger", so it is refused with a message.
    If sDestinationType = "Trigger" Then
      If sType <> "Trigger" And sType <> "Task" Then
        MsgBox("You can only place triggers here.")
      Else : Return True
      End If
    ElseIf sDestinationType = "Action" Then
      If sType <> "Action" Then
        MsgBox("You can only place actions here.")
      Else : Return True
      End If
    End If
    Return bReturn
  End Function

  Friend Function ConfirmOperation(ByVal sOperation As String, ByVal bConfirmed As Boolean) As Boolean
    If bConfirmed Then
      Return True
    End If
    ConfirmOperation = False
    ' Example: sOperation "Replace from Clipboard" on a uiAction asks "Are you sure that you
    ' want to replace from clipboard this Action ?". When CheckForChildren is True, a line about
    ' removing child actions is added.
    If MessageBox.Show( _
                          "Are you sure that you want to " & sOperation.ToLower _
                          & " this " & Me.TypeName & " ?" _
                          & IIf(Me.CheckForChildren(), vbCrLf & "All child actions will be removed.", "") _
                        , sOperation & " " & Me.TypeName, MessageBoxButtons.YesNo) = DialogResult.Yes Then
      Return True
    End If

  End Function


  Public Overridable Function CanDrop(ByVal bAction As Boolean) As Boolean
    Return False
  End Function

#End Region

#Region " Misc commands"

  Public Overridable Sub AppendAllSettings(ByRef oParameters As ArrayList)

  End Sub


  Public Overridable Sub AppendSettings(ByRef oParameters As ArrayList)

  End Sub


#End Region

#Region "XML"

  ''' <summary>save in xml format</summary>
  Public Overridable Sub writeXML(ByVal xmlWriter As XmlTextWriter)
    WriteAttributeIfNotNull(xmlWriter, "name", Name)
    ' A label equal to the name is not written.
    If msLabel <> msName Then
      WriteAttributeIfNotNull(xmlWriter, "label", msLabel)
    End If
    WriteAttributeIfNotNull(xmlWriter, "comment", msComment)
    If mguidID.Equals(System.Guid.Empty) = False Then  'this seems like a good way to avoid writing unrequired GUIDs
      WriteAttributeIfNotNull(xmlWriter, "guid", mguidID.ToString)
    End If
  End Sub

#End Region


#Region " Blink "

  Public Sub StartBlink()
    ' The blink lasts 1000 ms from now. This needs a parent task with a server.
    mdtBlinkFinish = Now.AddMilliseconds(1000)
    ' we need to repaint after we blink
    moParentTask.ParentServer.RepaintElement(Me)
  End Sub

  ''' <summary>
  ''' Make the element appear "blinked out"
  ''' </summary>
  ''' <returns>True if the object is now blinking, false otherwise</returns>
  Public Overridable Function Blink(ByVal panFlowchart As Panel) As Boolean
    ' An element that never blinked returns at once and causes no repaint.
    If mdtBlinkFinish = New Date(0) Then
      Return False
    End If
    ' Once the time has passed, the sentinel is restored before the repaint. Only the first call
    ' after expiry repaints, and later calls return at the check above.
    If Now > mdtBlinkFinish Then
      mdtBlinkFinish = New Date(0)
      ' we need to repaint after we blink
      ParentTask.ParentServer.RepaintElement(Me)
      Return False
    Else
      Return True
    End If
  End Function

#End Region

  ''' <summary>
  ''' Mark the server as being dirty, meaning that somebody did something
  ''' that changed the XML.
  ''' </summary>
  ''' <remarks>This cascades up the data tree</remarks>
  Public Overridable Sub MarkAsDirty()
    ' The dirty state is held by the server, not by the element.
    Me.ParentServer.SetDirty()
  End Sub


  Public Overridable Function CheckForChildren() As Boolean
    Return False
  End Function

#Region " PAINTING "

  Public Overridable Sub PaintBackground(ByRef oCanvas As Graphics, ByRef oSelected As uiElement, ByRef oHovered As uiElement)
    ' Here the element background is drawn before the child backgrounds. Paint uses the reverse
    ' order.
    If Not IsDeleted() Then
      PaintElementBackground(oCanvas, oSelected, oHovered)
      PaintChildBackground(oCanvas, oSelected, oHovered)
    End If
  End Sub

  Public Overridable Sub PaintElementContainer(ByRef oCanvas As Graphics, ByRef oSelected As uiElement, ByRef oHovered As uiElement)
    ' default method when there's no child container boxes
  End Sub

  Public Overridable Sub PaintElementBackground(ByRef oCanvas As Graphics, ByRef oSelected As uiElement, ByRef oHovered As uiElement)
    ' default method when there's no child blocking box
  End Sub

  Public Overridable Sub PaintChildContainer(ByRef oCanvas As Graphics, ByRef oSelected As uiElement, ByRef oHovered As uiElement)
    ' needs to be called before drawing children - but many controls don't have children / these methods are dummy
  End Sub

  Public Overridable Sub PaintChildBackground(ByRef oCanvas As Graphics, ByRef oSelected As uiElement, ByRef oHovered As uiElement)
    ' simply a dummy for the default case - treat the object like a black box which doesn't have a background and doesn't need to draw its existing children
  End Sub

  Public Overridable Sub PaintForeground(ByRef oCanvas As Graphics, ByRef oSelected As uiElement, ByRef oHovered As uiElement)
    If Not IsDeleted() Then
      'VB.net sometimes draws things in the right order
      PaintChildForeground(oCanvas, oSelected, oHovered)
      PaintElementForeground(oCanvas, oSelected, oHovered)
    End If
  End Sub

  Public Overridable Sub PaintChildForeground(ByRef oCanvas As Graphics, ByRef oSelected As uiElement, ByRef oHovered As uiElement)
    ' default case - no children
  End Sub

  Public Overridable Sub PaintElementForeground(ByRef oCanvas As Graphics, ByRef oSelected As uiElement, ByRef oHovered As uiElement)
    ' default as there is no elementans
  End Sub

  Public Overridable Sub Paint(ByRef oCanvas As Graphics, ByRef oSelected As uiElement, ByRef oHovered As uiElement)
    ' this paints the object without any elements on top of other objects
    If Not IsDeleted() Then
      ' Order is containers, then backgrounds, then foregrounds. Each layer covers the one
      ' before it across both element and children.
      PaintElementContainer(oCanvas, oSelected, oHovered)
      PaintChildContainer(oCanvas, oSelected, oHovered)

      PaintChildBackground(oCanvas, oSelected, oHovered)
      PaintElementBackground(oCanvas, oSelected, oHovered)

      PaintChildForeground(oCanvas, oSelected, oHovered)
      PaintElementForeground(oCanvas, oSelected, oHovered)
    End If
  End Sub

  ''' <summary>
  ''' Draw the container for both the parent element and the child element next to 
  ''' the "parent element", regardless of area available.
  ''' Row and column spans of the container will be adjusted in DrawBackground accordingly.
  ''' </summary>
  Public Sub PaintContainer(ByRef oCanvas As Graphics, ByRef oSelected As uiElement, ByRef oHovered As uiElement)
    ' this paints the object without any elements on top of other objects
    If Not IsDeleted() Then
      PaintElementContainer(oCanvas, oSelected, oHovered)
      PaintChildContainer(oCanvas, oSelected, oHovered)
    End If
  End Sub

  ''' <summary>
  ''' Draw the background and foreground of the parent element only, 
  ''' leaving space for the child element next to it.
  ''' </summary>
  Public Sub PaintElement(ByRef oCanvas As Graphics, ByRef oSelected As uiElement, ByRef oHovered As uiElement)
    If Not IsDeleted() Then
      PaintElementBackground(oCanvas, oSelected, oHovered)
      PaintElementForeground(oCanvas, oSelected, oHovered)
    End If
  End Sub


  ''' <summary>
  ''' Draw the background and foreground of the child element only,
  ''' regardless of space available.
  ''' Row and column spans of the container will be adjusted in DrawBackground accordingly.
  ''' </summary>
  Public Sub PaintChild(ByRef oCanvas As Graphics, ByRef oSelected As uiElement, ByRef oHovered As uiElement)
    If Not IsDeleted() Then
      PaintChildBackground(oCanvas, oSelected, oHovered)
      PaintChildForeground(oCanvas, oSelected, oHovered)
    End If
  End Sub

#End Region
End Class
