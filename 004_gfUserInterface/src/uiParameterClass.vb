' Builds a read-only description of one plugin setting from the attributes of an XML node, so all
' state is set in the constructor and only read afterwards through the properties. The
' settings_format attribute is parsed once into numeric limits, a width, a row count and a
' two-column drop-down table. CompareTo lets a parameter be compared directly against a name
' string.
Imports System.Xml
Imports gfInterface

Public NotInheritable Class uiParameterClass
    Implements IComparable

    Private msName As String
    Private msDescription As String
    Private msUnits As String
    Private msType As String
    Private mbIsOptional As Boolean
    Private moDefaultValue As Object
    Private msSettingsHandlerGroup As String
    ''' <summary>
    ''' One row per drop-down entry, with column 0 holding the value and column 1 the caption shown
    ''' for it; stays Nothing unless settings_format supplies dropdownvalues.
    ''' </summary>
    Private masDropDown(,) As String = Nothing
    Private mbHasDefaultValue As Boolean
    ''' <summary>
    ''' Min, Max and Width stay -1 unless settings_format sets them, while Rows starts at 1.
    ''' </summary>
    Private miMin As Integer = -1
    Private miMax As Integer = -1
    Private miWidth As Integer = -1
    Private miRows As Integer = 1

    Public Sub New(ByRef oNode As XmlNode)

        'Changed to use the lowercase naming 
        'convention to be consistent with uiToken
        'Changed to use gfInterface Utility
        'functionality
        Me.msName = Utils.getAttribute(oNode, "name")
        Me.msDescription = Utils.getAttribute(oNode, "description")
        Me.msType = Utils.getAttribute(oNode, "type")
        ' The optional attribute text goes through CBool, so it must hold text that VB can convert
        ' to a Boolean.
        Me.mbIsOptional = CBool(Utils.getAttribute(oNode, "optional"))

        ' The default is recorded only when the attribute exists, so hasDefaultValue separates a
        ' missing default from one that is present but empty; the value is kept as the attribute's
        ' string.
        If Utils.hasAttribute(oNode, "default") Then
            moDefaultValue = Utils.getAttribute(oNode, "default")
            mbHasDefaultValue = True
        Else
            moDefaultValue = Nothing
            mbHasDefaultValue = False
        End If

        Me.msUnits = Utils.getAttribute(oNode, "units")
        Me.msSettingsHandlerGroup = Utils.getAttribute(oNode, "handler")

        ' Parsing runs after the plain attributes are read and only writes the limit, size and
        ' drop-down fields.
        Me.SetSettingsFormat(Utils.getAttribute(oNode, "settings_format"))

    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return Me.msName
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            Description = Me.msDescription
        End Get
    End Property

    Public ReadOnly Property Units() As String
        Get
            Return Me.msUnits
        End Get
    End Property

    Public ReadOnly Property DefaultValue() As Object
        Get
            Return Me.moDefaultValue
        End Get
    End Property

    Public ReadOnly Property hasDefaultValue() As Boolean
        Get
            Return Me.mbHasDefaultValue
        End Get
    End Property

    Public ReadOnly Property IsOptional() As Boolean
        Get
            Return Me.mbIsOptional
        End Get
    End Property

    Public ReadOnly Property TypeName() As String
        Get
            Return Me.msType
        End Get
    End Property

    Public ReadOnly Property SettingsHandlerGroup() As String
        Get
            Return Me.msSettingsHandlerGroup
        End Get
    End Property
    Public ReadOnly Property Min() As Integer
        Get
            Return Me.miMin
        End Get
    End Property
    Public ReadOnly Property Max() As Integer
        Get
            Return Me.miMax
        End Get
    End Property
    Public ReadOnly Property Width() As Integer
        Get
            Return Me.miWidth
        End Get
    End Property
    Public ReadOnly Property DropDown() As String(,)
        Get
            Return Me.masDropDown
        End Get
    End Property
    Public ReadOnly Property Rows() As Integer
        Get
            Return Me.miRows
        End Get
    End Property
    ''' <summary>
    ''' Compare the passed parameter to this parameters name
    ''' </summary>
    ''' <param name="obj">Name of parameter to compare to</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        ' Compares the stored name with a string through String.CompareTo, so the order is
        ' culture-sensitive; only a String argument reaches that comparison.
        If TypeOf obj Is String Then
            Return Me.msName.CompareTo(obj)
        End If
    End Function

    Private Sub SetSettingsFormat(ByVal sFormat As String)
        'viz: "dropdownvalues=val,val,val|dropdownlabels=label,label,label|
        'min=val|max=val|width=val|rows=val"
        Dim aVals() As String
        Dim aCaptions() As String
        Dim asParts() As String
        Dim i As Integer
        Dim sPart As String
        Dim iPos As Integer
        Dim sVals As String = ""
        Dim sLabels As String = ""
        ' Each pipe-separated part is split at its first '=' only, so a value may itself contain
        ' '='. Keys match case-insensitively through ToLower, parts without '=' and unknown keys
        ' are ignored, and a repeated key keeps its last value.
        If sFormat.Length > 0 Then
            asParts = sFormat.Split(New Char() {"|"})
            For Each sPart In asParts
                iPos = sPart.IndexOf("=")
                If iPos >= 0 Then
                    Dim sKey As String = (sPart.Substring(0, iPos)).ToLower
                    Dim sValue As String = sPart.Substring(iPos + 1)
                    Select Case sKey
                        Case "dropdownvalues"
                            sVals = sValue
                        Case "dropdownlabels"
                            sLabels = sValue
                        Case "min"
                            miMin = Utils.safeCInt(sValue)
                        Case "max"
                            miMax = Utils.safeCInt(sValue)
                        Case "width"
                            miWidth = Utils.safeCInt(sValue)
                        Case "rows"
                            miRows = Utils.safeCInt(sValue)
                    End Select
                End If
            Next
            'Populate the dropdown value and label
            If sVals.Length > 0 Then
                aVals = sVals.Split(New Char() {","})
                aCaptions = sLabels.Split(New Char() {","})
                ReDim masDropDown(aVals.Length - 1, 1)
                For i = 0 To aVals.Length - 1
                    masDropDown(i, 0) = aVals(i)
                    If sLabels.Length > 0 AndAlso i < aCaptions.Length Then
                        'The client specified different captions than the actual values
                        masDropDown(i, 1) = aCaptions(i)
                    Else
                        'There are no captions, so the captions is just the values
                        masDropDown(i, 1) = aVals(i)
                    End If
                Next
            End If
        End If
    End Sub
End Class
