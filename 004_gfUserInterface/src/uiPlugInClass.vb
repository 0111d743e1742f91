' Describes one plugin, a trigger or an action, built from its XML node. The constructor reads the
' name, description and group attributes, decodes the base64 icon in the image child when it has
' text, and turns each param, event and Value child into the matching ui object held in its own
' list. The Get methods search those lists by name and throw when nothing matches. A separate list
' records which servers the plugin is defined for and changes only through AddServer and
' RemoveServer.
Imports gfInterface.gfComInterface
Imports gfInterface
Imports gfInterface.gfTaskDefinition

Public NotInheritable Class uiPlugInClass

    Public Enum PlugInType
        trigger
        action
    End Enum

    Private msName As String
    Private msDescription As String
    Private moType As PlugInType
    Private msGroup As String
    ''' <summary>
    ''' The four lists are created at the start of the constructor, so none of them is ever Nothing.
    ''' Each list holds objects built from one kind of child node, except malServers, which holds
    ''' server name strings.
    ''' </summary>
    Private malEvents As ArrayList
    Private malValues As ArrayList
    Private malParameters As ArrayList
    Private malServers As ArrayList
    ''' <summary>
    ''' The icon is scaled to ui.iconWidth by ui.iconHeight with white made transparent, while
    ''' moNonTransparentImage keeps the decoded image at its own size. Both stay Nothing when the
    ''' image text is empty, until the properties fill in a default.
    ''' </summary>
    Private moImage As Image
    Private moNonTransparentImage As Image
    Private mbAction As Boolean

    Public Sub New(ByRef oNode As Xml.XmlNode)

        malParameters = New ArrayList
        malEvents = New ArrayList
        malValues = New ArrayList
        malServers = New ArrayList

        msName = Utils.getAttribute(oNode, "name")
        msDescription = Utils.getAttribute(oNode, "description")

        msGroup = Utils.TidyString(Utils.getAttribute(oNode, "group"))
        ' An empty group or a group named "Default" is filed under "NORROFEN", so neither ever
        ' shows up as a group of its own.
        If (msGroup.Length = 0) OrElse (msGroup = "Default") Then
            msGroup = "NORROFEN"
        End If

        ' Any node name other than "action" counts as a trigger for IsAction and IsTrigger.
        mbAction = (oNode.Name = "action")

        Dim oImageNode As Xml.XmlNode
        ' The node must have an image child: if SelectSingleNode finds none it returns Nothing,
        ' and reading InnerText then fails.
        oImageNode = oNode.SelectSingleNode("image")

        Dim sImage As String
        sImage = oImageNode.InnerText
        If sImage.Length > 0 Then
            moNonTransparentImage = gfInterface.Utils.ConvertBase64ToImage(sImage)

            Dim oTempImage As Bitmap
            oTempImage = New Bitmap(moNonTransparentImage, New Size(ui.iconWidth, ui.iconHeight))

            ' Only pixels of exactly Color.White become transparent, and only in the scaled copy.
            oTempImage.MakeTransparent(Color.White)

            moImage = oTempImage
        End If

        ' Derived from the node name, the same source as mbAction.
        moType = Utils.SetEnumByName(moType, oNode.Name)

        ' Children whose names are not listed here, such as image, are skipped.
        For Each oChildNode As Xml.XmlNode In oNode.ChildNodes
            Select Case oChildNode.Name
                Case "param"
                    AddParameter(oChildNode)

                Case "event"
                    AddEvent(oChildNode)

                Case "Value"
                    AddValue(oChildNode)

            End Select
        Next

    End Sub

    ''' <summary>
    ''' Lower-cases the name attribute, so two plugins whose names differ only in case give the same
    ''' ID; the Name property keeps the original case.
    ''' </summary>
    Public Shared Function GetPluginIDFromNode(ByRef oNode As Xml.XmlNode)

        GetPluginIDFromNode = Utils.getAttribute(oNode, "name").ToLower

    End Function

    Public ReadOnly Property Name() As String
        Get
            Name = msName
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            Description = msDescription
        End Get
    End Property

    Public ReadOnly Property Group() As String
        Get
            Group = msGroup
        End Get
    End Property

    Public ReadOnly Property Type() As PlugInType
        Get
            Type = moType

        End Get
    End Property

    Public ReadOnly Property IsAction() As Boolean
        Get
            IsAction = mbAction
        End Get
    End Property

    Public ReadOnly Property IsTrigger() As Boolean
        Get
            IsTrigger = Not mbAction
        End Get
    End Property

    Public ReadOnly Property Parameters() As ArrayList
        Get
            Parameters = malParameters
        End Get
    End Property

    Public ReadOnly Property Events() As ArrayList
        Get
            Events = malEvents
        End Get
    End Property

    Public ReadOnly Property Values() As ArrayList
        Get
            Values = malValues
        End Get
    End Property

    ''' <summary>
    ''' When no image was decoded, falls back to a default icon of the same size and caches it in
    ''' moImage, so later reads return the same object.
    ''' </summary>
    Public ReadOnly Property Image() As Image
        Get
            If moImage Is Nothing Then
                If moImage Is Nothing Then
                    moImage = UIutils.GetDefaultImage(ui.iconWidth, ui.iconHeight)
                End If
            End If
            Image = moImage

        End Get
    End Property

    Public ReadOnly Property NonTransparentImage() As Image
        Get
            If moNonTransparentImage Is Nothing Then
                moNonTransparentImage = UIutils.GetDefaultImage(ui.iconWidth, ui.iconHeight)
            End If
            NonTransparentImage = moNonTransparentImage

        End Get
    End Property

    ''' <summary>
    ''' Throws rather than returning Nothing, so callers must ask only for names the plugin's XML
    ''' defines; GetEvent and GetValue behave the same way.
    ''' </summary>
    Public Function GetParameter(ByVal sName As String) As uiParameterClass
        Dim oParameter As uiParameterClass
        oParameter = Utils.UnsortedSearch(malParameters, sName)
        If oParameter Is Nothing Then Throw New Exception("Cannot find Parameter " & sName)
        GetParameter = oParameter
    End Function

    Public Function GetEvent(ByVal sName As String) As uiEventClass
        Dim oEvent As uiEventClass
        oEvent = Utils.UnsortedSearch(malEvents, sName)
        If oEvent Is Nothing Then Throw New Exception("Cannot find  Event  " & sName)
        GetEvent = oEvent
    End Function

    Public Function GetValue(ByVal sName As String) As uiValueClass
        Dim oValue As uiValueClass
        oValue = Utils.UnsortedSearch(malValues, sName)
        If oValue Is Nothing Then Throw New Exception("Cannot find Value " & sName)
        GetValue = oValue
    End Function

    Private Sub AddParameter(ByRef oChildNode As Xml.XmlNode)
        Dim oPar As uiParameterClass
        oPar = New uiParameterClass(oChildNode)
        Parameters.Add(oPar)
    End Sub

    Private Sub AddEvent(ByRef oChildNode As Xml.XmlNode)
        Dim oevent As uiEventClass
        oevent = New uiEventClass(oChildNode)
        malEvents.Add(oevent)
    End Sub

    Private Sub AddValue(ByRef oChildNode As Xml.XmlNode)
        Dim oValue As uiValueClass
        oValue = New uiValueClass(oChildNode)
        malValues.Add(oValue)
    End Sub

    ''' <summary>
    ''' Adding a server that is already present does nothing. ArrayList.Contains compares the names
    ''' exactly, case included.
    ''' </summary>
    Public Sub AddServer(ByVal sServer As String)
        If Not Me.IsDefinedForServer(sServer) Then
            malServers.Add(sServer)
        End If
    End Sub

    Public Sub RemoveServer(ByVal sServer As String)
        If (Me.IsDefinedForServer(sServer)) Then
            malServers.Remove(sServer)
        End If
    End Sub

    Public Function IsDefinedForServer(ByVal sServer As String) As Boolean
        Return malServers.Contains(sServer)
    End Function

    ''' <summary>
    ''' Adds one new uiValueHandler per value to the caller's list without clearing it, so repeated
    ''' calls append duplicates. iLevel is passed to each handler and is not changed here.
    ''' </summary>
    Public Sub AppendAllowedValues(ByRef alAllowedValues As ArrayList, _
                                  ByVal oParentTool As uiTool, _
                                  ByRef iLevel As Integer)

        For Each oValue As uiValueClass In malValues
            alAllowedValues.Add(New uiValueHandler(oValue, oParentTool, iLevel))
        Next

    End Sub

End Class
