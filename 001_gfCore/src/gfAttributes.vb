' Declares the metadata attributes that go on tool classes, on the parameters of their entry
' methods and on their fields, which attributeLib reads back. Each attribute keeps one string,
' given to its constructor and exposed through a read-only property. The exceptions are the two
' field markers, which carry nothing. Every attribute allows one use per member and is not
' inherited by derived classes, so a lookup finds at most one on each member.
Imports System
Imports System.ComponentModel

''' <summary>
''' A field marker with no data. attributeLib.getCustomMultiAttribute tests only whether it is
''' present.
''' </summary>
<AttributeUsage(AttributeTargets.Field, Inherited:=False, AllowMultiple:=False)> _
Public Class AllowMultipleAttribute
    Inherits Attribute

    Public Sub New()
    End Sub
End Class
''' <summary>
''' A field marker with no data. attributeLib.getCustomExceptionAttribute tests only whether it is
''' present.
''' </summary>
<AttributeUsage(AttributeTargets.Field, Inherited:=False, AllowMultiple:=False)> _
Public Class IsExceptionAttribute
    Inherits Attribute

    Public Sub New()
    End Sub
End Class
''' <summary>
''' Class-level group name. It appears in the plugin XML as the "group" attribute.
''' </summary>
<AttributeUsage(AttributeTargets.Class, Inherited:=False, AllowMultiple:=False)> _
Public Class GroupAttribute
    Inherits Attribute
    Private msGroupName As String

    Public Sub New(ByVal sGroupName As String)
        msGroupName = sGroupName
    End Sub

    Public ReadOnly Property Group() As String
        Get
            Return msGroupName
        End Get
    End Property
End Class
<AttributeUsage(AttributeTargets.Class, Inherited:=False, AllowMultiple:=False)> _
Public Class LongDescriptionAttribute
    Inherits Attribute
    Private msLongDescription As String

    Public Sub New(ByVal sLongDescription As String)
        msLongDescription = sLongDescription
    End Sub

    Public ReadOnly Property LongDescription() As String
        Get
            Return msLongDescription
        End Get
    End Property
End Class
''' <summary>
''' Applies to parameters. Its text becomes the "units" attribute of a param element.
''' </summary>
<AttributeUsage(AttributeTargets.Parameter, Inherited:=False, AllowMultiple:=False)> _
Public Class UnitsAttribute
    Inherits Attribute

    Private msUnits As String

    Public Sub New(ByVal sUnits As String)
        msUnits = sUnits
    End Sub

    Public ReadOnly Property Units() As String
        Get
            Return msUnits
        End Get
    End Property
End Class
''' <summary>
''' Applies to fields. Its text is written as "value_hint" for event fields.
''' </summary>
<AttributeUsage(AttributeTargets.Field, Inherited:=False, AllowMultiple:=False)> _
Public Class ValueHintAttribute
    Inherits Attribute

    Private msHint As String

    Public Sub New(ByVal sHint As String)
        msHint = sHint
    End Sub

    Public ReadOnly Property Hint() As String
        Get
            Return msHint
        End Get
    End Property
End Class
''' <summary>
''' Unlike the other attributes, this one may go on any target, but attributeLib reads it only from
''' parameters.
''' </summary>
<AttributeUsage(AttributeTargets.All, Inherited:=False, AllowMultiple:=False)> _
Public Class SettingsFormatAttribute
    Inherits Attribute
    Private msSettingsFormat As String

    Public Sub New(ByVal sSettingsFormat As String)
        msSettingsFormat = sSettingsFormat
    End Sub

    Public ReadOnly Property SettingsFormat() As String
        Get
            Return msSettingsFormat
        End Get
    End Property
End Class
''' <summary>
''' Applies to parameters. attributeLib.getHandlerAttr reads only the first one found.
''' </summary>
<AttributeUsage(AttributeTargets.Parameter, Inherited:=False, AllowMultiple:=False)> _
Public Class HandlerAttribute
    Inherits Attribute

    Private msHandler As String

    Public Sub New(ByVal sHandler As String)
        msHandler = sHandler
    End Sub

    Public ReadOnly Property Handler() As String
        Get
            Return msHandler
        End Get
    End Property
End Class
