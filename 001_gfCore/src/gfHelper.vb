' Turns a table of named settings into the argument list for a method, and builds XPath
' expressions that locate an XmlNode. ProcessArgs walks the method's parameters and fills each one
' from the settings after checkValue has replaced {name} tokens from the value table. It then
' converts the value to the parameter's type, or falls back to a declared default, or throws.
' GetDeclaredMethod finds the method to inspect. GetPathFromNode uses GetQName to write one
' indexed step per ancestor element.
#Region "Imports"

Imports System
Imports System.ComponentModel
Imports System.Collections
Imports System.Drawing
Imports System.IO
Imports System.Reflection
Imports System.Xml

#End Region

Public Class gfHelper

    ''' <summary>
    ''' oArgs is resized to one slot per parameter and filled in place. The result is True once
    ''' every parameter is handled. A missing required setting or a failed conversion surfaces as an
    ''' exception instead of False.
    ''' </summary>
    Public Shared Function ProcessArgs(ByRef oParams As Hashtable, ByRef miMethod As MethodInfo, ByRef htValues As Hashtable, ByRef oArgs() As Object) As Boolean

        Dim params() As ParameterInfo
        Dim param As ParameterInfo

        Dim i As Integer = -1

        Dim oType As Type
        Dim oValue As Object

        Dim bReturn As Boolean = False

        Try
            params = miMethod.GetParameters()

            ' For a method with no parameters, GetUpperBound(0) is -1, so oArgs becomes an empty
            ' array and the loop does not run.
            ReDim oArgs(params.GetUpperBound(0))

            For i = 0 To params.Length - 1

                param = params(i)
                ' The argument slot is the parameter's declared Position, which matches its index
                ' in the array GetParameters returns.
                i = param.Position
                oArgs(i) = Nothing

                oType = param.ParameterType
                ' Parameters whose type name contains "[]" (arrays) are never filled from
                ' settings. They can only take a declared default or raise the required-setting
                ' error.
                If InStr(oType.ToString, "[]") <= 0 Then
                    If oParams.ContainsKey(param.Name) Then

                        oType = param.ParameterType
                        ' Tokens are resolved before conversion, so a setting may name a stored
                        ' value instead of holding a literal.
                        oValue = checkValue(oParams.Item(param.Name), htValues)

                        Try

                            ' An Object parameter takes the value untouched, so a value that is
                            ' exactly one token keeps its stored type.
                            If oType.Name = "Object" Then
                                oArgs(i) = oValue
                            ElseIf oType Is GetType(gfInterface.gfValue) Then
                                ' A value-name setting such as "result" names the value to set.
                                oArgs(i) = New gfInterface.gfValue With {.Name = CStr(oValue)}
                            Else
                                ' A setting of "250" for an Integer parameter becomes 250. A
                                ' setting of "abc" throws and is reported below with the setting's
                                ' name.
                                oArgs(i) = Convert.ChangeType(oValue, oType)
                            End If

                        Catch ex As Exception
                            Throw New Exception(String.Format("Setting {0} is {1} type.  The value of '{2}' could not be converted.", param.Name, oType.ToString, oValue))
                        End Try
                    End If
                End If

                ' This branch is reached when the setting was absent, when the parameter is an
                ' array, or when an Object parameter resolved to Nothing. All three fall through
                ' to the default-or-required check.
                If oArgs(i) Is Nothing Then
                    If param.IsOptional Then
                        ' An optional parameter without a recorded default reports Missing as its
                        ' DefaultValue.
                        If TypeOf param.DefaultValue Is Missing Then
                            Throw New Exception(String.Format("{0} missing, but has no default.", param.Name))
                        End If

                        oType = param.ParameterType
                        ' Defaults also go through token substitution, so a string default can
                        ' name a stored value.
                        oValue = checkValue(param.DefaultValue, htValues)

                        Try
                            ' A Nothing default is passed as it is, without going through
                            ' ChangeType.
                            If oType.Name = "Object" OrElse oValue Is Nothing Then
                                oArgs(i) = oValue
                            Else
                                oArgs(i) = Convert.ChangeType(oValue, oType)
                            End If
                        Catch ex As Exception
                            Throw New Exception(String.Format("Default Setting {0} is {1} type.  The value of '{2}' could not be converted.", param.Name, oType.ToString, oValue))
                        End Try

                    Else
                        Throw New Exception(String.Format("{0} is a required setting, but it was not supplied.", param.Name))
                    End If
                End If

            Next

            bReturn = True
        Catch ex As Exception
            Throw ex
        End Try

        ProcessArgs = bReturn

    End Function

    ''' <summary>
    ''' Replaces {name} tokens with entries from htValues, whose names match ignoring case. A
    ''' value that is exactly one token becomes the stored object and keeps its type. Otherwise the
    ''' tokens are replaced as text. With count=5, "{Count}" gives 5 and "n={count}" gives "n=5".
    ''' Braces that name no value, such as the regex quantifier \d{3}, are left as they are.
    ''' </summary>
    Private Shared Function checkValue(ByVal tocheck As Object, ByVal htValues As Hashtable) As Object

        ' A token is one or more word characters inside braces. "{a b}" and "{}" are not tokens.
        Dim vars As New System.Text.RegularExpressions.Regex("{\w+}")
        Dim m As System.Text.RegularExpressions.Match
        Dim varname As String = ""

        ' Non-string inputs are returned unchanged, and so is every input when htValues is
        ' Nothing.
        If Not htValues Is Nothing AndAlso TypeOf tocheck Is String Then
            For Each m In vars.Matches(tocheck)
                ' Strips the braces, so "{Count}" looks up "Count".
                varname = findValueName(htValues, m.ToString.Substring(1, Len(m.ToString) - 2))
                If varname Is Nothing Then
                    ' No value has that name: the braces stay.
                ElseIf m.ToString = tocheck Then
                    ' The whole string is one token, so the stored object replaces it outright and
                    ' may no longer be a String.
                    tocheck = htValues.Item(varname)
                Else
                    ' Replaces every occurrence of this token as text. With a=1 and b=2,
                    ' "{a}-{b}-{a}" gives "1-2-1".
                    tocheck = Replace(tocheck, m.ToString, htValues.Item(varname))
                End If
            Next
        End If

        vars = Nothing
        m = Nothing

        checkValue = tocheck

    End Function

    ''' <summary>
    ''' The key of htValues equal to sName ignoring case (Raise_SetValue keeps names as written),
    ''' or Nothing.
    ''' </summary>
    Private Shared Function findValueName(ByVal htValues As Hashtable, ByVal sName As String) As String
        For Each sKey As String In htValues.Keys
            ' Returns the first match in the table's enumeration order. If both "Count" and
            ' "count" are stored, which one wins depends on that order.
            If String.Compare(sKey, sName, True) = 0 Then Return sKey
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The public instance method sName that oType declares, or else the nearest base class that
    ''' declares one; Nothing if none does.
    ''' </summary>
    Shared Function GetDeclaredMethod(ByVal oType As Type, ByVal sName As String) As MethodInfo
        Dim mi As MethodInfo = Nothing
        Do While mi Is Nothing AndAlso oType IsNot Nothing
            ' DeclaredOnly checks each level separately, so a declaration lower down hides one
            ' above it. More than one overload named sName at the same level makes GetMethod throw
            ' AmbiguousMatchException.
            mi = oType.GetMethod(sName, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
            oType = oType.BaseType
        Loop
        Return mi
    End Function

    ''' <summary>
    ''' Writes a single XPath step that selects the node by name and namespace. Attribute steps are
    ''' prefixed with "@".
    ''' </summary>
    Private Shared Function GetQName(ByVal node As XmlNode) As String

        Dim qname As String = String.Empty

        ' CompareTo returns a nonzero Integer, read as True, when the namespace URI is not empty.
        If node.NamespaceURI.CompareTo(String.Empty) Then
            If node.Prefix.CompareTo(String.Empty) Then
                If node.NodeType = XmlNodeType.Attribute Then
                    qname = "@"
                End If
                qname = qname + node.Prefix + ":" _
                      + node.LocalName
            Else
                ' In a default namespace there is no prefix to write, so the step matches on local
                ' name and namespace URI, for example node()[local-name() = 'item' and
                ' namespace-uri()='ns'].
                If node.NodeType = XmlNodeType.Attribute Then
                    qname = "@*[local-name() = '" + node.LocalName + _
                    "' and namespace-uri()='" + node.NamespaceURI + "']"
                Else
                    qname = "node()[local-name() = '" + node.LocalName + _
                    "' and namespace-uri()='" + node.NamespaceURI + "']"
                End If
            End If
        Else
            If node.NodeType = XmlNodeType.Attribute Then
                qname = "@" + node.Name
            Else
                qname = node.Name
            End If
        End If
        Return qname
    End Function

    ''' <summary>
    ''' Builds an absolute XPath that selects baseNode by name and position from the root element
    ''' downward.
    ''' </summary>
    Shared Function GetPathFromNode(ByVal baseNode As XmlNode) As String

        Dim path As String = ""
        Dim nodeList As XmlNodeList = Nothing

        If baseNode.NodeType = XmlNodeType.Attribute Then
            ' For an attribute, the ancestor axis starts at its owner element. The attribute's own
            ' step is appended after the loop.
            nodeList = baseNode.SelectNodes("ancestor::*")
        Else
            nodeList = baseNode.SelectNodes("ancestor-or-self::*")
        End If

        Dim iCount As Integer
        For Each node As XmlNode In nodeList
            ' The 1-based position among preceding siblings with the same local name and
            ' namespace. For example, the third <b> under root <a> yields "/a[1]/b[3]".
            iCount = node.SelectNodes("preceding-sibling::*[local-name()='" + _
                node.LocalName + "' and namespace-uri()='" + node.NamespaceURI + _
                "']").Count + 1
            path = path + "/" + GetQName(node) + ("[" + iCount.ToString + "]")
        Next

        If baseNode.NodeType = XmlNodeType.Attribute Then
            ' The attribute step carries no index, because an element holds at most one attribute
            ' with a given name.
            path = path + "/" + GetQName(baseNode)
        End If

        Return path

    End Function
End Class
