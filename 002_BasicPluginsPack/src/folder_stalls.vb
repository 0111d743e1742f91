' A timed trigger that reports watched directories whose matching file list gained no new names
' since the previous tick. Start stores the directory list, the extensions and the schedule. Each
' OnTimer builds a sorted snapshot of file names per directory and compares it with the snapshot
' kept from the last tick. It counts consecutive stalled ticks in an alert_count that is carried
' between ticks inside the stored XML. All stalled directories go into one stalled_directories
' value, and directory_stalled is raised once for a tick that has any.
Imports gfCore
Imports gfInterface.Utils

<System.ComponentModel.Description("Watch a directory for stalls"), GroupAttribute("File")> Public Class folder_stalls
    Inherits gfTrigger

    Private masDirs() As String
    Private msExtensions As String

    ''' <summary>
    ''' The previous tick's snapshot: a directory_snapshot element with one child per directory,
    ''' built by convertStringArrayToXML. It is Nothing before the first tick, so every file then
    ''' counts as added.
    ''' </summary>
    Private moDirectory_List As System.Xml.XmlNode

    <System.ComponentModel.Description("Raised for each directory that stalled")> Public directory_stalled As New gfEventClass("directory_stalled")
    <System.ComponentModel.Description("The file path, no filename/extension")> Public stalled_directories As New gfValueClass("stalled_directories")

    Public Function Start(<System.ComponentModel.Description("The directories to watch (separated by ;)")> ByVal Root_Directory As String, <System.ComponentModel.Description("File extensions (separated by ;)")> ByVal Extensions As String, <Units("seconds"), HandlerAttribute("client-WHEN"), System.ComponentModel.Description("How often to watch the folder")> ByVal Run_When As String) As folder_stalls.eReturnCode


        Dim mReturn As eReturnCode = eReturnCode.Started_OK

        Raise_Message(System.String.Format("{0}: {1}\{2}", ClassName, Root_Directory, Extensions), gfInterface.egfMessageCodes.Information_Low)

        ' Strips line breaks and tabs before splitting; each directory name is trimmed later, in
        ' OnTimer.
        Root_Directory = Root_Directory.Replace(Chr(10), "").Replace(Chr(13), "").Replace(Chr(9), "")
        masDirs = Root_Directory.Split(";")

        msExtensions = Extensions

        Me.RunWhen = Run_When


        Return mReturn

    End Function

    Public Overrides Sub OnTimer()

        Dim mXMLDoc As New System.Xml.XmlDocument
        Dim mxmlSnapshotDirectory As System.Xml.XmlNode

        Dim mxmlDirectory_Snapshot As System.Xml.XmlNode

        Dim mxmlDirectory As System.Xml.XmlNode

        Dim mxmlAlertCount As System.Xml.XmlAttribute
        Dim mlAlertCount As Long

        Dim mayDirectorySnapshot As ArrayList
        Dim mayDeleted As ArrayList
        Dim msDir As String

        Dim mayWatchedDirectories As New ArrayList
        Dim mayLastDirectory As ArrayList
        Dim mayAdded As ArrayList

        Try

            ' The new snapshot is built from scratch on every tick and only replaces the stored
            ' one at the end.
            mxmlDirectory_Snapshot = mXMLDoc.CreateNode(System.Xml.XmlNodeType.Element, "", "directory_snapshot", "")
            For Each msDir In masDirs
                msDir = msDir.Trim
                mayDirectorySnapshot = GetDirectorySnapShot(msDir, msExtensions)
                ' The streak count restarts at zero for each directory and survives only through
                ' the alert_count attribute read below.
                mlAlertCount = 0


                ' A directory with no matching files is never reported and is stored with count 0,
                ' which ends any running streak.
                If mayDirectorySnapshot.Count > 0 Then

                    If moDirectory_List Is Nothing Then
                        mayLastDirectory = New ArrayList
                    Else
                        ' The previous entry is found by its name attribute; if the directory was
                        ' not in the last snapshot, mxmlDirectory is Nothing.
                        mxmlDirectory = moDirectory_List.SelectSingleNode("dir[@name='" & msDir & "']")
                        mayLastDirectory = convertXMLtoStringArray(mxmlDirectory)
                    End If

                    ' Only the added list is used below: a directory stalls when no name appeared
                    ' that was absent last tick, so deletions alone do not count as progress.
                    CompareStringArray(mayLastDirectory, mayDirectorySnapshot, mayDeleted, mayAdded)

                    If mayAdded.Count = 0 Then
                        ' Requiring a non-empty previous list means the first tick that sees a
                        ' directory never reports it.
                        If mayLastDirectory.Count > 0 Then
                            If mayLastDirectory.Item(0) IsNot Nothing Then
                                If Not mxmlDirectory Is Nothing Then mxmlAlertCount = mxmlDirectory.SelectSingleNode("@alert_count")
                                If Not mxmlAlertCount Is Nothing Then mlAlertCount = CLng(mxmlAlertCount.Value)
                                ' The count is tested before it is incremented. Stalled ticks with
                                ' counts 0 to 5 report, 6 to 49 stay silent, 50 and 100 report
                                ' again, and higher counts stay silent. For example, the 51st
                                ' stalled tick in a row reports "warning 50".
                                If mlAlertCount <= 5 Or mlAlertCount = 50 Or mlAlertCount = 100 Then
                                    mayWatchedDirectories.Add(msDir.Replace("|", "\") & " - warning " & CStr(mlAlertCount))
                                End If
                                ' Incremented whether or not a warning was added, and stored in
                                ' the snapshot so the next tick continues the streak. Any tick
                                ' with added files stores 0.
                                mlAlertCount += 1
                            End If
                        End If
                    End If


                End If

                ' Every directory is written to the new snapshot with its current count, stalled
                ' or not.
                mxmlSnapshotDirectory = convertStringArrayToXML(mxmlDirectory_Snapshot, msDir, mayDirectorySnapshot, mlAlertCount)
                mxmlDirectory_Snapshot.AppendChild(mxmlSnapshotDirectory)

            Next

            If mayWatchedDirectories.Count > 0 Then
                ' All warning lines are joined into this one value by ConvertStringArrayToString
                ' before the single event fires.
                Raise_SetValue(stalled_directories, ConvertStringArrayToString(mayWatchedDirectories.ToArray), False, False)
                Raise_Event(directory_stalled, Nothing)
            End If

            ' Skipped if anything above throws, so the next tick compares against the older
            ' snapshot.
            moDirectory_List = mxmlDirectory_Snapshot

        Catch ex As Exception
            Raise_Error(FormatError(ex))
        End Try

    End Sub

    ''' <summary>
    ''' Returns the sorted file names, without their paths, found directly in sDirectory for each
    ''' extension. An extension with no dot becomes a wildcard, so "txt" becomes "*.txt". Entries
    ''' such as "*.log" are used as given. A file matched by two patterns is listed twice.
    ''' </summary>
    Private Function GetDirectorySnapShot(ByVal sDirectory As String, ByVal sExtensions As String) As ArrayList

        Dim mayReturn As New ArrayList
        Dim masExtensions() As String
        Dim maFiles() As String
        Dim msExtension As String
        Dim li As Integer

        masExtensions = sExtensions.Split(";")

        For Each msExtension In masExtensions
            If msExtension.IndexOf(".") < 0 Then msExtension = "*." & msExtension
            maFiles = System.IO.Directory.GetFiles(sDirectory, msExtension)
            For li = 0 To maFiles.Length - 1
                mayReturn.Add(maFiles(li).Substring(maFiles(li).LastIndexOf("\") + 1))
            Next
        Next

        ' Sorting makes the list independent of the order GetFiles returns, before it is compared
        ' and stored.
        mayReturn.Sort()

        Return mayReturn

    End Function

    ''' <summary>
    ''' Nothing is released here; moDirectory_List keeps the last snapshot.
    ''' </summary>
    Public Overrides Sub Stopping()
    End Sub

End Class
