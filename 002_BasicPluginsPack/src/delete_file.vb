' Deletes every file named in a semicolon-separated list, one at a time. Each deletion has its own
' Try, so a failure on one name does not stop the rest. Skip_Errors only controls whether those
' per-file failures are reported.
Imports gfCore
Imports gfInterface.Utils

<System.ComponentModel.Description("Delete a file"), GroupAttribute("File")> _
Public Class delete_file
    Inherits gfAction


    Public Function Execute(<System.ComponentModel.Description("Filename(s) separated by ;")> ByVal From_File As String, _
                            <System.ComponentModel.Description("If true, if the file cannot be deleted no errors are raised.")> ByVal Skip_Errors As Boolean
                            ) As delete_file.eReturnCode

        Dim mReturn As eReturnCode = eReturnCode.Return_StopProcessingThis
        Dim masFiles() As String
        Dim msFile As String

        Try

            ' Removes line feeds, carriage returns and tabs so a list typed over several lines
            ' splits cleanly. For example, "a.txt;" & vbCrLf & " b.txt" becomes "a.txt; b.txt",
            ' and each piece is then trimmed.
            From_File = From_File.Replace(Chr(10), "").Replace(Chr(13), "").Replace(Chr(9), "")

            Raise_Message(System.String.Format("{0} FROM {1} SKIP {2}", ClassName, From_File, Skip_Errors), gfInterface.egfMessageCodes.Information)

            masFiles = From_File.Split(";")
            For Each msFile In masFiles
                Try
                    ' File.Delete does not throw for a file that does not exist, so missing names
                    ' pass silently. An empty piece, as from a trailing ";", throws on the empty
                    ' path and is reported unless Skip_Errors is True.
                    System.IO.File.Delete(msFile.Trim)
                Catch ex As Exception
                    If Not Skip_Errors Then Raise_Error(System.String.Format("{0} {1} error {2}", ClassName, msFile, FormatError(ex)))
                End Try
            Next


            ' Reached even when some deletions failed, so the action continues either way.
            mReturn = eReturnCode.Return_KeepProcessing

        Catch ex As Exception
            Raise_Error(FormatError(ex))
        End Try

        Return mReturn

    End Function

End Class
