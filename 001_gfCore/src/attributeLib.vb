' Reads the attributes declared in gfAttributes, plus the framework DescriptionAttribute, from
' plugin types, parameters and fields, and returns each one as a string or a flag. Each string
' getter joins the values of the matching attributes. If no matching attribute is applied, the
' result variable is never assigned and the getter returns Nothing. gfPluginManager.WriteXMLTool
' calls these getters while it writes a plugin's XML description.
Imports System
Imports System.Reflection
Imports gfInterface

Public Class attributeLib

    Public Shared Function getDescriptionAttr(ByVal oType As Type) As String
        ' Reads attributes declared on this class only, because inherit is False.
        getDescriptionAttr = getCustomDescriptionAttribute(oType)
    End Function

    ''' <summary>
    ''' Reads the class-level GroupAttribute. That attribute allows one use per class, so the loop
    ''' appends at most one group name.
    ''' </summary>
    Public Shared Function getGroupAttr(ByVal oType As Type) As String

        Dim attributes As Object() = oType.GetCustomAttributes(GetType(GroupAttribute), False)

        Dim sGroup As String
        For Each attr As GroupAttribute In attributes
            sGroup = sGroup + attr.Group
        Next

        getGroupAttr = sGroup

    End Function

    ''' <summary>
    ''' Reads the class-level LongDescriptionAttribute. If it is absent, the result is Nothing
    ''' rather than an empty string.
    ''' </summary>
    Public Shared Function getLongDescriptionAttr(ByVal oType As Type) As String

        Dim attributes As Object() = oType.GetCustomAttributes(GetType(LongDescriptionAttribute), False)

        Dim desc As String
        For Each attr As LongDescriptionAttribute In attributes
            desc = desc + attr.LongDescription
        Next

        getLongDescriptionAttr = desc

    End Function

    ''' <summary>
    ''' Reads the UnitsAttribute on a parameter. Because it allows one use, the loop yields that one
    ''' string or nothing.
    ''' </summary>
    Public Shared Function getUnitsAttr(ByVal piParam As ParameterInfo) As String

        Dim attributes As Object() = piParam.GetCustomAttributes(GetType(UnitsAttribute), False)

        Dim sUnits As String
        For Each attr As UnitsAttribute In attributes
            sUnits = sUnits + attr.Units
        Next

        getUnitsAttr = sUnits

    End Function

    Public Shared Function getHandlerAttr(ByVal piParam As ParameterInfo) As String
        Dim attributes As Object() = piParam.GetCustomAttributes(GetType(HandlerAttribute), False)

        Dim sHandler As String
        For Each attr As HandlerAttribute In attributes
            sHandler = sHandler + attr.Handler
            ' Exit For keeps only the first HandlerAttribute found, so the result is that one
            ' handler string or Nothing.
            Exit For
        Next

        getHandlerAttr = sHandler
    End Function

    Public Shared Function getSettingsFormatAttr(ByVal piParam As ParameterInfo) As String
        Dim attributes As Object() = piParam.GetCustomAttributes(GetType(SettingsFormatAttribute), False)

        Dim sFormat As String
        For Each attr As SettingsFormatAttribute In attributes
            sFormat = sFormat + attr.SettingsFormat
            ' As in getHandlerAttr, only the first SettingsFormatAttribute is read.
            Exit For
        Next

        getSettingsFormatAttr = sFormat

    End Function

    ''' <summary>
    ''' The parameter is typed Object, so one method serves Type, ParameterInfo and FieldInfo.
    ''' GetCustomAttributes is bound late at run time, so an argument without that method fails only
    ''' when the call is made.
    ''' </summary>
    Public Shared Function getCustomDescriptionAttribute(ByVal oObj As Object) As String

        Dim attributes As Object() = oObj.GetCustomAttributes(GetType(System.ComponentModel.DescriptionAttribute), False)

        Dim desc As String
        Dim attr As System.ComponentModel.DescriptionAttribute
        For Each attr In attributes
            desc = desc + attr.Description
        Next

        getCustomDescriptionAttribute = desc

    End Function

    Public Shared Function getCustomMultiAttribute(ByVal oObj As Object) As Boolean
        ' The marker carries no data, so whether it is present is the whole answer.
        getCustomMultiAttribute = oObj.IsDefined(GetType(AllowMultipleAttribute), False)
    End Function

    Public Shared Function getCustomExceptionAttribute(ByVal oObj As Object) As Boolean
        getCustomExceptionAttribute = oObj.IsDefined(GetType(IsExceptionAttribute), False)
    End Function

    ''' <summary>
    ''' Reads the ValueHintAttribute on an event field. Like the other getters, it returns Nothing
    ''' when the field has none.
    ''' </summary>
    Public Shared Function getHintsAttr(ByVal oObj As Object) As String

        Dim attributes As Object() = oObj.GetCustomAttributes(GetType(ValueHintAttribute), False)

        Dim sHint As String
        For Each attr As ValueHintAttribute In attributes
            sHint = sHint + attr.Hint
        Next

        getHintsAttr = sHint


    End Function

End Class
