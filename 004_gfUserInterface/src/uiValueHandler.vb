' Links a value class to the tool it belongs to and a nesting level, indenting its display name by
' that level and comparing by the value class's name.
Imports gfInterface.Utils

Public NotInheritable Class uiValueHandler
    Implements IComparable

  Private moValueClass As uiValueClass
  Private moParentTool As uiTool
  Private miLevel As Integer

  Public Sub New(ByRef oValueClass As uiValueClass, ByRef oParentTool As uiTool, ByVal iLevel As Integer)
    moValueClass = oValueClass
    moParentTool = oParentTool
    miLevel = iLevel
  End Sub

  Public ReadOnly Property ValueClass() As uiValueClass
    Get
      Return moValueClass
    End Get
  End Property


  Public ReadOnly Property Parent() As uiTool
    Get
      Return moParentTool
    End Get
  End Property

  Public ReadOnly Property DisplayName() As String
    Get
      ' Level 1 gives no indent, and level 3 with name v gives two spaces then {v}; a level below
      ' 1 makes the count negative, which the String constructor rejects.
      Return New String(" "c, miLevel - 1) & "{" & moValueClass.Name & "}"
    End Get
  End Property


  Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
    If TypeOf (obj) Is String Then
      CompareTo = moValueClass.CompareTo(obj)
    End If
  End Function
End Class
