' Copies one file to a destination path after creating any directories that path needs. If the
' destination already exists, it is deleted when Overwrite is True; otherwise on_file_exists is
' raised. In both cases the copy is still attempted. Exceptions are reported through Raise_Error
' and leave the return at Return_StopProcessingThis.
Imports gfCore
Imports gfInterface.Utils

<System.ComponentModel.Description("Copy a file"), GroupAttribute("File")> _
Public Class copy_file
    Inherits gfAction

    ''' <summary>
    ''' Raised from Execute only when the destination exists and Overwrite is False; no data is
    ''' attached to it.
    ''' </summary>
    <System.ComponentModel.Description("Raised if the file already exists")> Public on_file_exists As New gfEventClass("on_file_exists")

    Public Function Execute(<System.ComponentModel.Description("Source file")> ByVal From_File As String, _
                      <System.ComponentModel.Description("Destination file")> ByVal To_File As String, _
                      <System.ComponentModel.Description("If the file already exists, just overwrite it.")> Optional ByVal Overwrite As Boolean = False
                      ) As copy_file.eReturnCode

        Dim mReturn As eReturnCode = eReturnCode.Return_StopProcessingThis

        Try

            Raise_Message(System.String.Format("{0} FROM {1} TO {2}", ClassName, From_File, To_File), gfInterface.egfMessageCodes.Information)

            ' Failure is logged as a message, not raised as an error, and returns
            ' Return_StopProcessingThis.
            If Not gfInterface.Utils.CreateAllDirectories(To_File) Then
                Raise_Message(ClassName & " Could not create destination directory.", gfInterface.egfMessageCodes.Err)
                Exit Function
            End If

            If System.IO.File.Exists(To_File) Then
                If Overwrite Then
                    System.IO.File.Delete(To_File)
                Else
                    ' Control continues to the copy after the event. The two-argument File.Copy
                    ' throws IOException if the destination still exists, and the Catch below
                    ' reports that.
                    Raise_Event(on_file_exists, Nothing)
                End If
            End If

            ' This overload never overwrites, which is why an existing target must already be gone
            ' at this point.
            System.IO.File.Copy(From_File, To_File)

            mReturn = eReturnCode.Return_KeepProcessing

        Catch ex As Exception
            Raise_Error(FormatError(ex))
        End Try

        Return mReturn

    End Function

End Class
