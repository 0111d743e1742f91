' Describes one event type, read once from the attributes of an XML node and read-only afterwards.
' ValueHint fills a single {parameter} placeholder from a tool's parameter value. CompareTo
' matches the name against a string so that events can be looked up by name.
Imports gfInterface.Utils

Public NotInheritable Class uiEventClass
    Implements IComparable

    Private msName As String 'name of event eg LoadFile
    Private msDescription As String 'Summary of event
    Private mbAllowMultiple As Boolean 'Allow multiple handlers to be attached to this event
    Private mbIsException As Boolean 'error handling event. Needed to ordering event handlers
    Private msValueHint As String

    Public Sub New(ByRef oNode As Xml.XmlNode)
        msName = getAttribute(oNode, "name")
        msDescription = getAttribute(oNode, "description")
        ' Both flags need attribute text that CBool accepts, such as True or False; any other text
        ' makes the constructor throw.
        mbAllowMultiple = CBool(getAttribute(oNode, "allow_multiple"))
        mbIsException = CBool(getAttribute(oNode, "exception"))
        msValueHint = getAttribute(oNode, "value_hint")
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return msName
        End Get
    End Property


    Public ReadOnly Property Description() As String
        Get
            Return msDescription
        End Get
    End Property


    ''' <summary>
    ''' Only the first { and the first } count, and the } must come after the {. With the hint "Rows
    ''' of {table}" and the tool's table parameter set to orders, the result is "Rows of orders".
    ''' </summary>
    Public ReadOnly Property ValueHint(ByVal oParentObj As uiTool) As String
        'this does not reevaluate
        Get
            Dim i As Integer
            Dim j As Integer
            Dim sParam As String
            Dim sValueHint As String
            i = msValueHint.IndexOf("{")
            If i > -1 Then
                j = msValueHint.IndexOf("}")
                sParam = msValueHint.Substring(i + 1, j - i - 1)
                sValueHint = oParentObj.GetParameterValue(sParam)
                Return msValueHint.Substring(0, i) & sValueHint & msValueHint.Substring(j + 1)
            Else
                Return msValueHint
            End If
        End Get
    End Property

    Public ReadOnly Property AllowMultiple() As Boolean
        Get
            Return mbAllowMultiple
        End Get
    End Property


    Public ReadOnly Property IsException() As Boolean
        Get
            Return mbIsException
        End Get
    End Property


    ''' <summary>
    ''' Only a string argument is compared, against the name; any other argument gets Integer's
    ''' default, 0.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        If TypeOf (obj) Is String Then
            Return msName.CompareTo(obj)
        End If
    End Function

End Class
