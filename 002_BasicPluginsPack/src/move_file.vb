' Moves files by pairing a semicolon-separated source list with a destination list. The
' destinations either match the sources one to one, or a single destination acts as the directory
' that every source moves into. Each pair is handled inside its own Try. A missing source sets
' current_source_file and raises on_source_missing. An existing destination is deleted when
' Overwrite (default True) is set, or otherwise sets current_destination_file and raises
' on_destination_exists. The result is Return_KeepProcessing once at least one move has completed.
Imports gfCore
Imports gfInterface.Utils

<GroupAttribute("File"), System.ComponentModel.Description("Move a file")> _
Public Class move_file
    Inherits gfAction

    <System.ComponentModel.Description("Raised if the destination file already exists")> Public on_destination_exists As New gfEventClass("on_destination_exists")
    <System.ComponentModel.Description("Raised if the source file doesn't exist")> Public on_source_missing As New gfEventClass("on_source_missing")
    <System.ComponentModel.Description("The source file being processed.")> Public current_source_file As New gfValueClass("current_source_file")
    <System.ComponentModel.Description("The destination file being processed.")> Public current_destination_file As New gfValueClass("current_destination_file")


    Public Function Execute(<System.ComponentModel.Description("Source file, or files separated by ';'.")> ByVal From_File As String, _
                      <System.ComponentModel.Description("Destination file, or files separated by ';'.")> ByVal To_File As String, _
                      <System.ComponentModel.Description("If a file already exists, just overwrite it.")> Optional ByVal Overwrite As Boolean = True
                      ) As move_file.eReturnCode

        Dim mReturn As eReturnCode = eReturnCode.Return_StopProcessingThis

        Dim masSourceFile() As String
        Dim masDestinationFile() As String
        Dim li As Integer
        Dim msDestinationFile As String
        Dim msSourceFile As String

        Try

            ' Only the source list is stripped of line breaks and tabs; To_File is split as given.
            From_File = From_File.Replace(Chr(10), "").Replace(Chr(13), "").Replace(Chr(9), "")

            Raise_Message(System.String.Format("{0} FROM {1} TO {2}", ClassName, From_File, To_File), gfInterface.egfMessageCodes.Information)

            If From_File.Length = 0 Then
                Raise_Error("Please supply a source file.")
                Exit Function
            End If

            If To_File.Length = 0 Then
                Raise_Error("Please supply a destination file.")
                Exit Function
            End If

            masSourceFile = From_File.Split(";")
            masDestinationFile = To_File.Split(";")

            ' Mismatched counts are either the one-destination case below or an error. For
            ' example, three sources with two destinations is rejected, and so is one source with
            ' two destinations.
            If masDestinationFile.Length <> masSourceFile.Length Then
                ' With one destination and several sources, the destination is the directory
                ' they all move into, each keeping its file name.
                If masDestinationFile.Length = 1 And masSourceFile.Length > 1 Then
                    ReDim masDestinationFile(masSourceFile.Length - 1)
                    For li = 0 To masDestinationFile.Length - 1
                        ' With sources "a.txt;d\b.txt" and To_File "C:\out", the destinations
                        ' become "C:\out\a.txt" and "C:\out\b.txt". The ReDim discarded the old
                        ' single entry, but To_File still holds it.
                        masDestinationFile(li) = IO.Path.Combine(To_File, IO.Path.GetFileName(masSourceFile(li)))
                    Next
                Else
                    Raise_Error("Cannot move one file into multiple directories")
                    Exit Function
                End If
            End If

            ' The same index selects a source and its destination, so both arrays must have equal
            ' length here.
            For li = 0 To masSourceFile.Length - 1

                ' A failure on one pair is reported and the loop moves on to the next pair.
                Try

                    msDestinationFile = masDestinationFile(li)
                    msSourceFile = masSourceFile(li)

                    If Not System.IO.File.Exists(msSourceFile) Then
                        ' The value is set before the event so handlers can read which source was
                        ' missing.
                        Raise_SetValue(current_source_file, msSourceFile, False, False)
                        Raise_Event(on_source_missing, Nothing)
                        Continue For
                    End If

                    If Not gfInterface.Utils.CreateAllDirectories(msDestinationFile) Then
                        Raise_Error(ClassName & " Could not create destination directory " & msDestinationFile)
                        Continue For
                    End If

                    ' Checked after the directories exist, so a freshly created path simply has no
                    ' file yet.
                    If System.IO.File.Exists(msDestinationFile) Then
                        If Overwrite Then
                            System.IO.File.Delete(msDestinationFile)
                        Else
                            Raise_SetValue(current_destination_file, msDestinationFile, False, False)
                            ' The move is still attempted after this event. File.Move throws
                            ' IOException if the destination still exists, and the inner Catch
                            ' reports that.
                            Raise_Event(on_destination_exists, Nothing)
                        End If
                    End If

                    ' For a single pair the opening message already names both files, so per-file
                    ' messages appear only for several sources.
                    If masSourceFile.Length > 1 Then
                        Raise_Message(System.String.Format("{0} FROM {1} TO {2}", ClassName, msSourceFile, msDestinationFile), gfInterface.egfMessageCodes.Information)
                    End If

                    System.IO.File.Move(msSourceFile, msDestinationFile)

                    ' Set after each successful move, so one success is enough to continue
                    ' processing even if other pairs failed.
                    mReturn = eReturnCode.Return_KeepProcessing

                Catch ex As Exception
                    Raise_Error(FormatError(ex))
                End Try

            Next

        Catch ex As Exception

            Raise_Error(FormatError(ex))
        End Try

        ' Return_StopProcessingThis when nothing moved, including the early exits for empty input.
        Return mReturn

    End Function

End Class
