' Holds a named value class read from the name and description attributes of an XML node,
' displayed in braces, so name x shows as {x}.
Imports System.Xml
Imports gfInterface.Utils

Public NotInheritable Class uiValueClass
  Implements IComparable

  Private msName As String
  Private msDescription As String

  Public ReadOnly Property Name() As String
    Get
      Return msName
    End Get
  End Property

  Public ReadOnly Property DisplayName() As String
    Get
      Return "{" & msName & "}"
    End Get
  End Property


  Public ReadOnly Property Description() As String
    Get
      Return msDescription
    End Get
  End Property


  Public Sub New(ByRef oNode As XmlNode)
    msName = getAttribute(oNode, "name")
    msDescription = getAttribute(oNode, "description")
  End Sub

  Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
    ' Only string arguments are compared, against the name, so these objects can be matched by
    ' name.
    If TypeOf (obj) Is String Then
      CompareTo = msName.CompareTo(obj)
    End If
  End Function
End Class
