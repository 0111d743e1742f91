Imports System
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Xml
Imports gfInterface

<Serializable()> Public Enum PluginTrustLevel
    [Full] = 1
    [Semi] = 2
End Enum

<Serializable()> Public Enum PluginCriteria
    [Interface] = 1
    [BaseClass] = 2
    [CustomAttribute] = 3
End Enum

Public Class gfPluginManager

    ''' <summary>
    ''' The member names are passed to Utils.GetEnumName to name the XML element, so renaming a
    ''' member changes the XML.
    ''' </summary>
    Private Enum plugin_type
        trigger = 0
        action = 1
    End Enum

    ''' <summary>
    ''' Both stay Nothing when the test constructor exits early. WriteXMLTypes skips a Nothing
    ''' array.
    ''' </summary>
    Private moTriggerPlugins() As System.Type
    Private moActionPlugins() As System.Type

    ''' <summary>
    ''' FullTrustPath must be set before LoadPluginTypes runs.
    ''' </summary>
    Public Sub New()
        PluginUtils.FullTrustPath = Me.PlugIns_Directory
        PluginUtils.LoadPluginTypes(PluginTrustLevel.Full, PluginCriteria.BaseClass, GetType(gfTrigger), moTriggerPlugins, PluginCriteria.BaseClass, GetType(gfAction), moActionPlugins)
    End Sub

    ''' <summary>
    ''' Test mode loads just the one tool. bIsTrigger is set only on success; after a message box it
    ''' keeps the caller's value.
    ''' </summary>
    Public Sub New(ByVal sTestAssembly As String, ByVal sTestTool As String, ByRef bIsTrigger As Boolean)
        'Need to explode the sTestTool name to find the namespace
        'Assume that the class is not contained inside any other class
        Dim sPieces() As String = sTestTool.Split(".")

        Dim oType As Type

        If Not File.Exists(sTestAssembly) Then
            MsgBox("Cannot find the assembly " & vbCrLf & sTestAssembly)
            Exit Sub
        End If

        Dim oAssembly As Assembly = Assembly.LoadFrom(sTestAssembly)
        ' throwOnError is False and ignoreCase is True, so sTestTool must be the
        ' namespace-qualified name. A miss gives Nothing.
        oType = oAssembly.GetType(sTestTool, False, True)

        If oType Is Nothing Then
            MsgBox("The assembly does not contain a tool class named " & sTestTool)
            Exit Sub
        ElseIf oType.IsSubclassOf(GetType(gfAction)) Then
            moActionPlugins = New System.Type() {oType}
            bIsTrigger = False

            'If we are dealing with an action there is no trigger associated
            'but since we want to create the xml for gftracks.xml, we need
            'some kind of trigger in there. Supply a Dummy_trigger
            'from the BasicPluginsPack

            oAssembly = Assembly.LoadFrom(IO.Path.Combine(PlugIns_Directory, "BasicPluginsPack.dll"))
            oType = oAssembly.GetType("BasicPluginsPack.dummy_trigger", False, True)

            moTriggerPlugins = New System.Type() {oType}

        ElseIf oType.IsSubclassOf(GetType(gfTrigger)) Then
            'We can't actually find out for sure if the target class in
            'the trigger is what we happen to be testing.  Our
            'two choices are to either check if it's a gfTrigger
            'or to check if it's a gfAction and not add the action
            'for Testing.  The later option is the most secure
            'as it protects against a crafted DLL posing as a trigger
            'that actually executes on test.
            moTriggerPlugins = New System.Type() {oType}
            bIsTrigger = True
        Else
            ''Class is not an action or a trgger.
            MsgBox("The class " & sTestTool & " is not a trigger or action.")
            Exit Sub
        End If

    End Sub

    Private ReadOnly Property PlugIns_Directory() As String
        Get
            ' The plugins folder sits beside the executable.
            Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "plugins")
        End Get
    End Property

    ''' <summary>
    ''' Matches on Type.Name: without the namespace, case-sensitive, first match wins. Returns
    ''' Nothing when nothing matches.
    ''' </summary>
    Private Function FindType(ByVal sTypeName As String, ByVal eType As plugin_type) As Type
        Dim oType As Type
        Dim types() As Type = getTypeArray(eType)
        ' A test-mode manager has no array for the kind of tool it was not given.
        If types Is Nothing Then Return Nothing

        'Iterate through all Actions until you find a name match
        For Each oType In types
            If oType.Name = sTypeName Then
                FindType = oType 'Found it, return the actual Type
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Returns Object. The field type is compared by Name only, so any type named gfEventClass
    ''' counts.
    ''' </summary>
    Public Function IsEvent(ByVal oPluginType As Type, ByVal sEventName As String)
        IsEvent = False

        Dim fInfo As FieldInfo = oPluginType.GetField(sEventName)
        'Recursively go through Event and base classes until found
        If fInfo Is Nothing Then
            If Not oPluginType.BaseType Is Nothing Then
                IsEvent = IsEvent(oPluginType.BaseType, sEventName)
            End If
        ElseIf fInfo.FieldType.Name = GetType(gfEventClass).Name Then
            IsEvent = True
        End If

    End Function

    ''' <summary>
    ''' A trigger wins over an action with the same name.
    ''' </summary>
    Public Function CreateTool(ByVal sToolName As String) As gfTool

        CreateTool = CreateTrigger(sToolName)
        If CreateTool Is Nothing Then
            CreateTool = CreateAction(sToolName)
        End If

    End Function

    Public Function CreateAction(ByVal sActionName As String) As gfAction
        Dim oType As Type = FindType(sActionName, plugin_type.action)
        If Not oType Is Nothing Then
            ' The plugin needs a public parameterless constructor, or Activator throws.
            CreateAction = DirectCast(Activator.CreateInstance(oType), gfAction)
        End If
    End Function

    Public Function CreateTrigger(ByVal sTriggerName As String) As gfTrigger
        Dim oType As Type = FindType(sTriggerName, plugin_type.trigger)
        If Not oType Is Nothing Then
            CreateTrigger = DirectCast(Activator.CreateInstance(oType), gfTrigger)
        End If
    End Function

    ''' <summary>
    ''' Produces &lt;plugins&gt; containing every trigger element followed by every action element.
    ''' </summary>
    Public Function GetXML() As String

        Dim xmlWriter As XmlTextWriter = Utils.GetInMemoryXMLWriter()
        xmlWriter.WriteStartDocument()
        xmlWriter.WriteStartElement("plugins")

        WriteXMLTypes(xmlWriter, plugin_type.trigger)
        WriteXMLTypes(xmlWriter, plugin_type.action)

        xmlWriter.WriteEndElement()

        GetXML = Utils.ConvertXmlTextWriterToString(xmlWriter)

    End Function

    Private Sub WriteXMLTypes(ByRef xmlWriter As XmlTextWriter, ByVal eType As plugin_type)

        Dim types() As Type = getTypeArray(eType)
        If types Is Nothing Then
            Exit Sub
        End If

        Dim oType As Type
        For Each oType In types
            WriteXMLTool(xmlWriter, oType, eType)
            ' Closes the trigger or action element that WriteXMLTool leaves open.
            xmlWriter.WriteEndElement()
        Next

    End Sub
    Private Sub WriteXMLTool(ByRef xmlWriter As XmlTextWriter, ByVal oPlugIn As Type, ByVal eType As plugin_type)

        ' Actions describe the parameters of Execute, triggers those of Start.
        Dim sStartFunction As String = IIf(eType = plugin_type.action, "Execute", "Start")

        xmlWriter.WriteStartElement(Utils.GetEnumName(eType))
        xmlWriter.WriteAttributeString("name", oPlugIn.Name)

        Utils.WriteAttributeIfNotNull(xmlWriter, "description", attributeLib.getDescriptionAttr(oPlugIn))
        Utils.WriteAttributeIfNotNull(xmlWriter, "group", attributeLib.getGroupAttr(oPlugIn))

        xmlWriter.WriteStartElement("image")

        ' Looks for an image named after the class in the assembly's "<AssemblyName>.gfResources"
        ' resource.
        Dim img As Image = Utils.getImageFromResx(oPlugIn.Assembly.GetName.Name + ".gfResources", oPlugIn.Name, oPlugIn.Assembly)
        xmlWriter.WriteCData(Utils.ConvertImageToBase64(img))
        If Not img Is Nothing Then
            img.Dispose()
        End If
        img = Nothing

        xmlWriter.WriteEndElement()

        xmlWriter.WriteStartElement("long_description")

        xmlWriter.WriteCData(attributeLib.getLongDescriptionAttr(oPlugIn))

        xmlWriter.WriteEndElement()

        ' The public instance Start or Execute that the plugin class, or else its nearest base
        ' class, declares.
        Dim mi As MethodInfo = gfHelper.GetDeclaredMethod(oPlugIn, sStartFunction)
        For Each param As ParameterInfo In mi.GetParameters

            xmlWriter.WriteStartElement("param")
            xmlWriter.WriteAttributeString("name", param.Name)
            xmlWriter.WriteAttributeString("type", param.ParameterType.FullName)
            ' The Boolean is written as "True" or "False".
            xmlWriter.WriteAttributeString("optional", param.IsOptional)

            Utils.WriteAttributeIfNotNull(xmlWriter, "units", attributeLib.getUnitsAttr(param))
            Utils.WriteAttributeIfNotNull2(xmlWriter, "default", param.DefaultValue)
            Utils.WriteAttributeIfNotNull(xmlWriter, "description", attributeLib.getCustomDescriptionAttribute(param))
            Utils.WriteAttributeIfNotNull(xmlWriter, "handler", attributeLib.getHandlerAttr(param))
            Utils.WriteAttributeIfNotNull(xmlWriter, "settings_format", attributeLib.getSettingsFormatAttr(param))

            xmlWriter.WriteEndElement()
        Next

        ' Public fields, inherited ones included. Events and values are recognised by type name.
        For Each fi As FieldInfo In oPlugIn.GetFields

            If fi.FieldType.Name = GetType(gfEventClass).Name Then
                xmlWriter.WriteStartElement("event")
                xmlWriter.WriteAttributeString("name", fi.Name)

                Utils.WriteAttributeIfNotNull(xmlWriter, "description", attributeLib.getCustomDescriptionAttribute(fi))
                Utils.WriteAttributeIfNotNull(xmlWriter, "allow_multiple", attributeLib.getCustomMultiAttribute(fi))
                Utils.WriteAttributeIfNotNull(xmlWriter, "exception", attributeLib.getCustomExceptionAttribute(fi))
                Utils.WriteAttributeIfNotNull(xmlWriter, "value_hint", attributeLib.getHintsAttr(fi))

                xmlWriter.WriteEndElement()
            ElseIf fi.FieldType.Name = GetType(gfValueClass).Name Then
                ' XML names are case-sensitive, so readers must look for "Value" here, not
                ' "value".
                xmlWriter.WriteStartElement("Value")
                xmlWriter.WriteAttributeString("name", fi.Name)

                Utils.WriteAttributeIfNotNull(xmlWriter, "description", attributeLib.getCustomDescriptionAttribute(fi))

                xmlWriter.WriteEndElement()
            End If
        Next
    End Sub

    Private Function getTypeArray(ByVal eType As plugin_type) As Type()

        Select Case eType
            Case plugin_type.action : Return moActionPlugins
            Case plugin_type.trigger : Return moTriggerPlugins
        End Select

    End Function

End Class
