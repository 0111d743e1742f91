' Wraps the Windows Forms clipboard as two nested actions. One copies the clipboard's text into a
' value named by the caller, and the other puts a given string onto the clipboard. Both log the
' call as an information message first and report any exception through Raise_Error. Each returns
' Return_KeepProcessing only when its whole Try body ran, and otherwise keeps the default
' Return_StopProcessingThis.
Imports gfCore
Imports gfInterface.Utils

Public Class PlugIn_Clipboard

    <System.ComponentModel.Description("Read the contents of the clipboard into a Value"), GroupAttribute("Clipboard")> Public Class read_from_clipboard
        Inherits gfAction

        Public Function Execute(<System.ComponentModel.Description("Name of Value to set.")> ByVal Value_Type As gfInterface.gfValue) As [read_from_clipboard].eReturnCode
            Dim mReturn As eReturnCode = eReturnCode.Return_StopProcessingThis
            Dim sContents As String
            Dim oDataObject As System.Windows.Forms.IDataObject

            Try

                ' Stays the empty string when the clipboard holds nothing convertible to text, so
                ' the target value is cleared rather than left unchanged.
                sContents = ""
                Raise_Message(System.String.Format("{0} {1}", ClassName, Value_Type), gfInterface.egfMessageCodes.Information)
                oDataObject = System.Windows.Forms.Clipboard.GetDataObject
                ' Passing True for autoConvert also accepts clipboard formats that can be
                ' converted to text, not only data stored exactly as Text.
                If oDataObject.GetDataPresent(System.Windows.Forms.DataFormats.Text, True) = True Then
                    sContents = oDataObject.GetData(System.Windows.Forms.DataFormats.Text, True)
                End If
                ' The target is a new gfValueClass built from the parameter's Name, so the value
                ' is set by name rather than through the object that was passed in.
                Raise_SetValue(New gfValueClass(Value_Type.Name), sContents, False, False)

                mReturn = eReturnCode.Return_KeepProcessing
            Catch ex As Exception

                Raise_Error(FormatError(ex))
            End Try

            Return mReturn
        End Function

    End Class

    <System.ComponentModel.Description("Set the content of the clipboard from a Value"), GroupAttribute("Clipboard")> Public Class paste_to_clipboard

        Inherits gfAction

        Public Function Execute(<System.ComponentModel.Description("Text to be pasted to the clipboard")> ByVal Value As String) As [paste_to_clipboard].eReturnCode
            Dim mReturn As eReturnCode = eReturnCode.Return_StopProcessingThis

            Try

                Raise_Message(System.String.Format("{0} {1}", ClassName, Value), gfInterface.egfMessageCodes.Information)
                ' Passing True keeps the text on the clipboard after this process exits.
                System.Windows.Forms.Clipboard.SetDataObject(Value, True)

                mReturn = eReturnCode.Return_KeepProcessing
            Catch ex As Exception

                Raise_Error(FormatError(ex))
            End Try

            Return mReturn
        End Function

    End Class

End Class
