' Defines named event slots that a tool class declares as public fields, and handlers built from
' XML that run plug-in actions for such an event. A gfEventClass built by name uses reflection to
' find the field of that name on its calling class, and reads the field's attributes from there. A
' gfEventHandler resolves its XML node's name to the gfEventClass object held in that field of the
' parent tool. It then turns each child node into an initialised action, and Execute later runs
' those actions in order.
Imports gfInterface

Public NotInheritable Class gfEventClass

    Private msName As String
    Private mbHasValues As Boolean

    Private msDescription As String

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Frame 1 of the stack trace is the method that called this constructor, such as the declaring
    ''' class's field initializer. The field is looked up on that method's class with GetField,
    ''' which sees only public fields, so sName must match a public field there. Constructing from
    ''' code in any other class throws.
    ''' </summary>
    Public Sub New(ByVal sName As String)
        msName = sName

        Dim loField As System.Reflection.FieldInfo
        Dim loStackFrame As System.Diagnostics.StackFrame

        ' Get a stack trace for this thread from Me back to the caller

        Dim loStackTrace As New System.Diagnostics.StackTrace(True)

        ' Get the StackFrame for the code that called the internal (this) class
        loStackFrame = loStackTrace.GetFrame(1)

        ' Lookup the class declared variable that created this object - return eror if not there
        ' So that we can check if it has the MultipleValues Attribute set
        loField = loStackFrame.GetMethod().ReflectedType.GetField(sName)

        If loField Is Nothing Then
            Throw New Exception("Could not find the Public Variable representing " & sName & ". Check the variable name is the same as the Name parameter passed in New")
        End If
        ' HasValues is decided once, here, by whether the field carries AllowMultipleAttribute;
        ' IsMultiValued on each handler reads it back.
        If Utils.GetCustomAttributeFlag(loField, GetType(AllowMultipleAttribute)) Then
            mbHasValues = True
        Else
            mbHasValues = False
        End If

        msDescription = attributeLib.getCustomDescriptionAttribute(loField)
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return msName
        End Get
    End Property

    Public ReadOnly Property HasValues() As Boolean
        Get
            Return mbHasValues
        End Get
    End Property
End Class

Public NotInheritable Class gfValueClass

    Private msName As String

    Public Sub New(ByVal sName As String)
        msName = sName
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return msName
        End Get
    End Property
End Class

Public Class gfEventHandler

    Private moEventClass As gfEventClass
    Private msLabel As String
    Private msValue As String
    Private malActionList As ArrayList
    Private msComment As String
    Private moParent As gfTool


    Public Sub New(ByRef oParentObj As gfTool, ByRef oEventNode As System.Xml.XmlNode, ByRef oPlugInManager As gfPluginManager, ByRef htValues As Hashtable, ByRef oTrigger As gfTrigger)

        ' The event is resolved before any action is built, so an unknown or wrongly typed event
        ' name throws before the plug-in manager is used.
        moEventClass = getEvent(oParentObj, Utils.getAttribute(oEventNode, "name"))

        msLabel = Utils.getAttribute(oEventNode, "label")
        msValue = Utils.getAttribute(oEventNode, "value")
        msComment = Utils.getAttribute(oEventNode, "comment")

        Dim loAction As gfAction
        Dim loChildNode As Xml.XmlNode
        Dim lsName As String

        malActionList = New ArrayList
        ' The action list keeps child order, which becomes execution order. Each action gets the
        ' same plug-in manager, values table and trigger.
        For Each loChildNode In oEventNode.ChildNodes
            ' Create instance of this object and add to list
            ' It should be only an action at the moment
            lsName = Utils.getAttribute(loChildNode, "name")
            loAction = oPlugInManager.CreateAction(lsName)
            ' Initialise it passing data we have been passed
            loAction.Initialise(loChildNode, oPlugInManager, htValues, oTrigger)
            malActionList.Add(loAction)
        Next

    End Sub

    Public ReadOnly Property EventClassName() As String
        Get
            Return moEventClass.Name
        End Get
    End Property
    Public ReadOnly Property IsMultiValued() As Boolean
        Get
            Return moEventClass.HasValues
        End Get
    End Property

    Public ReadOnly Property Value() As String
        Get
            Return msValue
        End Get
    End Property

    ''' <summary>
    ''' Returns the object currently stored in the tool's public field of that name, so the field
    ''' must already hold its gfEventClass.
    ''' </summary>
    Private Function getEvent(ByRef oParentObj As gfTool, ByVal sEventName As String) As gfEventClass
        Dim loEventFieldInfo As System.Reflection.FieldInfo = oParentObj.GetType().GetField(sEventName)

        If loEventFieldInfo Is Nothing Then
            Throw New Exception("Event " & sEventName & " not found.")
        End If
        ' Only the type's short name is compared, not the full type.
        If loEventFieldInfo.FieldType.Name <> GetType(gfEventClass).Name Then
            Throw New Exception("Event " & sEventName & " .")
        End If

        ' its all ok !

        Return CType(loEventFieldInfo.GetValue(oParentObj), gfEventClass)

    End Function

    ''' <summary>
    ''' Runs the actions in list order. The first one to return StopProcessingThis or
    ''' StopProcessingAll ends the loop, and its code is passed back unchanged, so the caller can
    ''' tell the two apart. For actions returning Keep, StopThis, Keep, the third never runs. An
    ''' empty list, or one where no action stops, gives KeepProcessing.
    ''' </summary>
    Public Function Execute() As gfAction.eReturnCode
        Dim lrRetVal As gfAction.eReturnCode

        For Each loAction As gfAction In malActionList
            lrRetVal = loAction.ProcessExecute
            Select Case lrRetVal
                Case gfAction.eReturnCode.Return_StopProcessingThis, gfAction.eReturnCode.Return_StopProcessingAll
                    Return lrRetVal
            End Select
        Next
        Return gfAction.eReturnCode.Return_KeepProcessing
    End Function


End Class
