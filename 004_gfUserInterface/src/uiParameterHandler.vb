' Holds one tool parameter: the definition looked up from its plug-in, the current value, a
' comment, a label and the owning tool. Most read-only properties pass straight through to that
' definition. Changing Value, Comment or Label marks the parent tool dirty, and a new Value must
' first pass IsValid or an exception is thrown. writeXML writes the same param element shape that
' the XML constructor reads.
Imports System.Xml

Public NotInheritable Class uiParameterHandler
    Implements IComparable

    Private moParameterClass As uiParameterClass
    Private moValue As Object
    Private msComment, msLabel As String
    Private moUiPlugIn As uiPlugInClass
    Private moParentTool As uiTool
    ''' <summary>
    ''' Only stored and returned within this class.
    ''' </summary>
    Private miBufferIndex As Integer

    Public Sub New(ByRef oParamClass As uiParameterClass, ByVal oValue As Object, ByVal sComment As String, ByVal sLabel As String, ByRef oUiPlugIn As uiPlugInClass, ByVal oParentTool As uiTool)
        moParameterClass = oParamClass
        moValue = oValue
        msComment = sComment
        msLabel = sLabel
        moUiPlugIn = oUiPlugIn
        moParentTool = oParentTool
    End Sub

    ''' <summary>
    ''' Reads &lt;param name label comment&gt;value&lt;/param&gt;; the plug-in gives the parameter's class.
    ''' </summary>
    Public Sub New(ByRef oNode As XmlNode, ByRef oUiPlugIn As uiPlugInClass, ByVal oParentTool As uiTool)
        ' The name attribute selects the definition from the plug-in, and the element's inner text
        ' becomes the value, kept as a string.
        Me.New(oUiPlugIn.GetParameter(gfInterface.Utils.getAttribute(oNode, "name")), oNode.InnerText, _
               gfInterface.Utils.getAttribute(oNode, "comment"), gfInterface.Utils.getAttribute(oNode, "label"), oUiPlugIn, oParentTool)
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return moParameterClass.Name
        End Get
    End Property

    ''' <summary>
    ''' Underscores become spaces, so max_rows shows as "max rows".
    ''' </summary>
    Public ReadOnly Property PrettyName() As String
        Get
            Return moParameterClass.Name.Replace("_", " ")
        End Get
    End Property


    Public ReadOnly Property Units() As String
        Get
            Return moParameterClass.Units
        End Get
    End Property

    Public ReadOnly Property TypeName() As String
        Get
            Return moParameterClass.TypeName
        End Get
    End Property

    Public ReadOnly Property DefaultValue() As Object
        Get
            Return moParameterClass.DefaultValue
        End Get
    End Property
    Public ReadOnly Property hasDefaultValue() As Boolean
        Get
            Return moParameterClass.hasDefaultValue
        End Get
    End Property
    Public ReadOnly Property IsOptional() As Boolean
        Get
            Return moParameterClass.IsOptional
        End Get
    End Property
    Public ReadOnly Property Description() As String
        Get
            Return moParameterClass.Description
        End Get
    End Property

    Public ReadOnly Property Min() As Integer
        Get
            Return moParameterClass.Min
        End Get
    End Property
    Public ReadOnly Property Max() As Integer
        Get
            Return moParameterClass.Max
        End Get
    End Property
    Public ReadOnly Property Width() As Integer
        Get
            Return moParameterClass.Width
        End Get
    End Property

    Public ReadOnly Property DropDown() As String(,)
        Get
            Return moParameterClass.DropDown
        End Get
    End Property

    Public ReadOnly Property Rows() As Integer
        Get
            Return moParameterClass.Rows
        End Get
    End Property

    Public ReadOnly Property Parent() As uiTool
        Get
            Return moParentTool
        End Get
    End Property

    Public ReadOnly Property ParentLabel() As String
        Get
            Return moParentTool.Label
        End Get
    End Property

    ''' <summary>
    ''' The setter stores only values that IsValid accepts and then tells the parent tool. A
    ''' rejected value leaves the old one in place and throws with the parameter name and the
    ''' reason.
    ''' </summary>
    Public Property Value() As Object
        Get
            Return moValue
        End Get
        Set(ByVal Value As Object)
            Dim sError As String
            If IsValid(Value, sError) Then
                moValue = Value
                moParentTool.MarkAsDirty() ' report changes
            Else
                Throw New Exception(Name & ": " & sError)
            End If
        End Set
    End Property

    Public Property BufferIndex() As Integer
        Get
            Return miBufferIndex
        End Get
        Set(ByVal Value As Integer)
            miBufferIndex = Value
        End Set
    End Property

    ''' <summary>
    ''' Checks run in order: empty value, text containing { codes, then conversion to the
    ''' definition's type. Value is ByRef, so an empty optional value is handed back to the caller
    ''' as "".
    ''' </summary>
    Public Function IsValid(ByRef Value As Object, ByRef sError As String) As Boolean
        IsValid = False
        sError = ""
        Dim sValue As String = gfInterface.Utils.safeCString(Value)

        ' Nothing and empty text are treated alike: a required parameter fails, and an optional
        ' one passes as "".
        If Value Is Nothing OrElse sValue = "" Then
            If Not moParameterClass.IsOptional Then
                sError = String.Format("This setting is required.", sValue)
            Else
                Value = ""
                IsValid = True
            End If
            Exit Function
        End If

        ' Any { marks replacement codes; such text is only checked for balanced braces, with no
        ' type conversion.
        If sValue.IndexOf("{") > -1 Then
            'Ok, some literal text with replacement codes. simply check for matching brackets 
            If Not gfInterface.Utils.checkBracesMatch(sValue) Then
                sError = String.Format("The value '{0}' does not have matching number of braces.", sValue)
            Else
                IsValid = True
            End If
        Else
            Try
                ' The converted value is discarded, because only success matters. Type.GetType
                ' needs the full type name: with System.Int32, "12" passes and "abc" is reported
                ' as an error.
                System.Convert.ChangeType(Value, Type.GetType(moParameterClass.TypeName))
                IsValid = True
            Catch ex As Exception
                ' Only {1} and {2} appear in the message, and the type is shown without its
                ' System. prefix, for example "could not be converted to type Int32".
                sError = String.Format("The value '{2}' could not be converted to type {1}.", Label, moParameterClass.TypeName.Replace("System.", ""), sValue)
            End Try
        End If
    End Function

    Public Property Comment() As String
        Get
            Return msComment
        End Get
        Set(ByVal Value As String)
            msComment = Value
            moParentTool.MarkAsDirty() ' report changes
        End Set
    End Property


    ''' <summary>
    ''' An empty label falls back to PrettyName.
    ''' </summary>
    Public Property Label() As String
        Get
            If msLabel.Length = 0 Then
                Return PrettyName
            Else
                Return msLabel
            End If
        End Get
        Set(ByVal Value As String)
            msLabel = Value
            moParentTool.MarkAsDirty() ' report changes
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing when the handler has no definition.
    ''' </summary>
    Public ReadOnly Property SettingsHandlerGroup() As String
        Get
            If moParameterClass IsNot Nothing Then
                Return moParameterClass.SettingsHandlerGroup
            End If
        End Get
    End Property

    ''' <summary>
    ''' Writes nothing while the value is Nothing. A label equal to the parameter name is left out,
    ''' and the value is written as its ToString text.
    ''' </summary>
    Public Sub writeXML(ByVal xmlWriter As XmlTextWriter)
        If moValue IsNot Nothing Then
            xmlWriter.WriteStartElement("param")
            gfInterface.Utils.WriteAttributeIfNotNull(xmlWriter, "name", moParameterClass.Name)
            If msLabel <> moParameterClass.Name Then
                gfInterface.Utils.WriteAttributeIfNotNull(xmlWriter, "label", msLabel)
            End If
            gfInterface.Utils.WriteAttributeIfNotNull(xmlWriter, "comment", msComment)
            xmlWriter.WriteString(moValue.ToString)
            xmlWriter.WriteEndElement()
        End If
    End Sub
    ''' <summary>
    ''' Only string arguments are compared, through the definition's CompareTo; any other argument
    ''' returns 0.
    ''' </summary>
    Public Overloads Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        If TypeOf obj Is String Then
            Return moParameterClass.CompareTo(obj)
        End If
    End Function
End Class
