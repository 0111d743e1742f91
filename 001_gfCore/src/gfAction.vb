' Base for actions that a trigger runs. Initialise keeps the owning trigger before handing setup
' to gfTool. ProcessExecute binds the configured values to the concrete class's Execute by
' reflection and calls it. Messages pass through the trigger, tagged with this action's ID, so
' Initialise must come first.
Imports gfInterface

Public MustInherit Class gfAction
    Inherits gfTool

    Public Enum eReturnCode
        Return_StopProcessingThis
        Return_KeepProcessing
        Return_StopProcessingAll
    End Enum
    Private moTrigger As gfTrigger

    Public Sub New()
        ' The public Execute that the concrete action, or else its nearest base class, declares.
        ExecuteMethodInfo = gfHelper.GetDeclaredMethod(Me.GetType(), "Execute")
    End Sub

    Public Sub Initialise(ByRef oObjectNode As Xml.XmlNode, ByRef oPlugInManager As gfPluginManager, ByRef htValues As Hashtable, ByRef oTrigger As gfTrigger)

        moTrigger = oTrigger

        MyBase.Initialise(oObjectNode, oPlugInManager, htValues, oTrigger)
    End Sub

    Public Function ProcessExecute() As eReturnCode
        Dim lafArgs() As Object = Nothing
        ' Returned when arguments can't be bound or Execute throws.
        Dim lrRetVal As eReturnCode = eReturnCode.Return_StopProcessingThis

        Try
            If gfHelper.ProcessArgs(Parameters, ExecuteMethodInfo, Values, lafArgs) Then
                lrRetVal = CType(ExecuteMethodInfo.Invoke(Me, lafArgs), eReturnCode)
            End If

        Catch e As Exception
            Raise_Message(gfInterface.Utils.FormatError(e), egfMessageCodes.Err)
        End Try

        Return lrRetVal
    End Function


    Public Overrides Sub Raise_Message(ByVal sMessage As String, ByVal eSeverity As egfMessageCodes)
        ' Before Initialise, moTrigger is Nothing and this call throws.
        moTrigger.Raise_Message(sMessage, ID, eSeverity)
    End Sub

End Class
