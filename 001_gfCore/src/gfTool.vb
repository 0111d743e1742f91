Imports gfInterface
Imports gfInterface.Utils
Imports gfInterface.gfComInterface
Imports System.Reflection
Imports System.Xml

''' <summary>
''' Abstract tool built from an XML object node; subclasses supply Raise_Message and can override
''' HandleSettingsGroup.
''' </summary>
Public MustInherit Class gfTool
    Private mhtParameters As Hashtable
    Private malEventHandlers As ArrayList
    ''' <summary>
    ''' Stays Nothing until Initialise runs, so Values, Raise_SetValue and Raise_ReadValue need
    ''' Initialise to have been called first.
    ''' </summary>
    Private mhtValues As Hashtable
    Private mmiExecute As System.Reflection.MethodInfo
    Private mguidID As Guid
    <ValueHint("Error Number"), IsException(), System.ComponentModel.Description("Raised when an error occurs"), AllowMultiple()> _
      Public on_error As New gfEventClass("on_error")

    Public Sub New()
        mhtParameters = New Hashtable
        malEventHandlers = New ArrayList
        ' A fresh ID is made here so that Initialise can replace it with one stored in the node.
        mguidID = Guid.NewGuid
    End Sub
    Public ReadOnly Property Parameters() As Hashtable
        Get
            Parameters = mhtParameters
        End Get
    End Property
    Public ReadOnly Property Values() As Hashtable
        Get
            Values = mhtValues
        End Get
    End Property
    Public ReadOnly Property EventHandlers() As ArrayList
        Get
            EventHandlers = malEventHandlers
        End Get
    End Property
    Public ReadOnly Property ID() As Guid
        Get
            Return mguidID
        End Get
    End Property
    Public Property ExecuteMethodInfo() As System.Reflection.MethodInfo
        Get
            ExecuteMethodInfo = mmiExecute
        End Get
        Set(ByVal Value As System.Reflection.MethodInfo)
            mmiExecute = Value
        End Set
    End Property
    Public Sub Initialise(ByRef oObjectNode As XmlNode, ByRef oPlugInManager As gfPluginManager, ByRef htValues As Hashtable, ByRef oTrigger As gfTrigger)
        Dim oEventNode As XmlNode
        Dim ParamNode As XmlNode

        'before we go making up our own guid we need to see if one was set in the node parameters...

        'If it was created from the workload then it should already have an id, if it isn't create one
        'If it was created in a figure definition it will need to be passed one from the invocation form.

        If htValues Is Nothing Then
            ' When no table is passed in, the tool keeps its values privately; otherwise it reads
            ' and writes the caller's table.
            mhtValues = New Hashtable
        Else
            mhtValues = htValues
        End If
        ' A stored guid overrides the generated one; the ID is then written back, so a node that
        ' lacked one carries the new ID afterwards.
        If getAttribute(oObjectNode, "guid").Length > 0 Then mguidID = New Guid(getAttribute(oObjectNode, "guid"))
        addAttribute(oObjectNode, "guid", mguidID.ToString)

        For Each ParamNode In oObjectNode.SelectNodes("param")
            ' An empty param element has no child nodes and is skipped. A repeated name makes
            ' Hashtable.Add throw.
            If ParamNode.ChildNodes.Count > 0 Then
                mhtParameters.Add(getAttribute(ParamNode, "name"), ParamNode.InnerText)
            End If
        Next ParamNode

        For Each oEventNode In oObjectNode.SelectNodes("on_event")
            ' Handlers keep the order of their on_event elements. Raise_Event depends on that
            ' order because only the first match runs.
            malEventHandlers.Add(New gfEventHandler(Me, oEventNode, oPlugInManager, mhtValues, oTrigger))
        Next oEventNode
    End Sub
    Public ReadOnly Property ClassName() As String
        Get
            ' GetType reports the runtime type, so this gives the concrete subclass's name.
            Return MyClass.GetType.Name
        End Get
    End Property
    Public Overridable Function HandleSettingsGroup(ByRef oMessages As SettingsGroupMessage, ByRef oValues As Object(), ByRef bValid As Boolean) As String
        ' Default reply when a subclass does not handle the group. It leaves bValid untouched.
        Return "There is no handler defined for settings group " & oMessages.GroupId
    End Function
    Public Sub Raise_Error(ByVal sMessage As String)
        ' The message is reported before any on_error handler runs.
        Raise_Message(sMessage, egfMessageCodes.Err)
        Raise_Event(on_error, sMessage)
    End Sub
    Public MustOverride Sub Raise_Message(ByVal sMessage As String, ByVal eSeverity As egfMessageCodes)
    ''' <summary>
    ''' Runs only the first handler that matches the event name and value, and returns that
    ''' handler's code. With no match it returns KeepProcessing.
    ''' </summary>
    Public Function Raise_Event(ByVal oEvent As gfEventClass, Optional ByVal sValue As String = Nothing) As gfAction.eReturnCode
        Dim bRaiseIt As Boolean = False
        Dim EvtHandler As gfEventHandler

        For Each EvtHandler In malEventHandlers
            ' Example: raising on_error with "7" against handlers valued "5" and then "" skips the
            ' first and runs the second.
            If EvtHandler.EventClassName = oEvent.Name Then
                If EvtHandler.IsMultiValued Then
                    ' A handler with no value takes every value of the event (on_error's messages too).
                    If sValue = EvtHandler.Value OrElse EvtHandler.Value = "" Then bRaiseIt = True
                Else
                    bRaiseIt = True
                End If
            End If
            ' Leaving the loop here keeps EvtHandler pointing at the matched handler for the
            ' Execute call below.
            If bRaiseIt Then Exit For
        Next EvtHandler

        If bRaiseIt Then
            Return EvtHandler.Execute()
        End If
        Return gfAction.eReturnCode.Return_KeepProcessing
    End Function
    Public Sub Raise_SetValue(ByVal oValueClass As gfValueClass, ByVal oValue As Object, Optional ByVal b1 As Boolean = False, Optional ByVal b2 As Boolean = False)
        ' Removing before adding replaces an existing entry instead of letting Add throw. Passing
        ' Nothing clears the entry.
        If mhtValues.ContainsKey(oValueClass.Name) Then mhtValues.Remove(oValueClass.Name)
        If oValue IsNot Nothing Then
            mhtValues.Add(oValueClass.Name, oValue)
        End If
    End Sub
    Public Function Raise_ReadValue(ByVal oValueClass As gfValueClass) As Object
        ' A missing name falls through, so the function returns Nothing.
        If mhtValues.ContainsKey(oValueClass.Name) Then
            Return mhtValues(oValueClass.Name)
        End If
    End Function
End Class
