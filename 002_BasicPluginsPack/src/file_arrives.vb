' Watches a directory tree for arriving files, queues them, and on each timer tick hands the ready
' ones on through the for_each event. Start stores the settings and scans the existing tree when
' the directory is a queue. It then starts a FileSystemWatcher, whose Created handler appends
' records to the shared synchronized list from the watcher's thread. OnTimer sorts that list and
' walks it, testing each record in turn: inclusion, then validation, then readiness. Ready files
' get their per-file values published, the event raised and the values cleared. Files that are not
' yet ready stay queued for a later tick, and Stopping detaches the watcher.
Imports gfCore
Imports gfInterface
<System.ComponentModel.Description("Watch a directory for files")> _
<Group("File")> _
Public Class file_arrives
   Inherits gfTrigger

   ''' <summary>
   ''' Snapshot of one queued file. As a structure, every read from the list is a copy, so changes
   ''' made while testing it survive only if the copy is written back into the list.
   ''' </summary>
   Private Structure tFileRec
      Private msPath As String
      Private msFilename As String
      Private mlFilesize As Long
      Private mdLastModifiedDate As DateTime
      Private mdLastAccessedDate As DateTime
      Private mdFirstProcessedDate As DateTime
      Private mdStatusChangedDate As DateTime
      Private eTask_Status As eFile_state

      Enum eFile_state
         initialised
         validated
         ready
         ready_timedout
      End Enum

      ''' <summary>
      ''' Takes size, timestamps, name and directory from the FileInfo at queue time. The
      ''' last-access time is never refreshed afterwards.
      ''' </summary>
      Public Sub New(ByVal oFile As System.IO.FileInfo)
         mdLastAccessedDate = oFile.LastAccessTime
         mdLastModifiedDate = oFile.LastWriteTime
         mlFilesize = oFile.Length
         msFilename = oFile.Name
         msPath = oFile.DirectoryName

         ' The zero date means no readiness check has failed yet. testReadyTimeoutExpired replaces
         ' it with the time of the first failed check.
         mdFirstProcessedDate = New Date()
         ' Starting the stability clock at queue time means a file must wait Stable_For seconds
         ' after being queued, even if its size never changes.
         mdStatusChangedDate = Now
         eTask_Status = eFile_state.initialised
      End Sub

      Public ReadOnly Property FullFilename() As String
         Get
            Return IO.Path.Combine(msPath, msFilename)
         End Get
      End Property

      Public ReadOnly Property Filename() As String
         Get
            Return msFilename
         End Get
      End Property

      Public ReadOnly Property Path() As String
         Get
            Return msPath
         End Get
      End Property

      Public ReadOnly Property Size() As Long
         Get
            Return mlFilesize
         End Get
      End Property

      Public Function updateFilename(ByVal sFilename As String)
         msFilename = sFilename
      End Function

      ''' <summary>
      ''' Each change of size or write time restarts the stability clock that HasBeenStableFor
      ''' reads.
      ''' </summary>
      Public Function updateSize(ByVal lSize As Long)
         mlFilesize = lSize
         mdStatusChangedDate = Now
      End Function

      Public Function updateModifiedDate(ByVal dLastModifiedDate As DateTime)
         mdLastModifiedDate = dLastModifiedDate
         mdStatusChangedDate = Now
      End Function

      Public Property FirstProcessedDate() As DateTime
         Get
            Return mdFirstProcessedDate
         End Get
         Set(ByVal value As DateTime)
            mdFirstProcessedDate = value
         End Set
      End Property

      Public Property LastModifiedDate() As DateTime
         Get
            Return mdLastModifiedDate
         End Get
         Set(ByVal value As DateTime)
            value = mdLastModifiedDate
         End Set
      End Property

      Public ReadOnly Property LastAccessedDate() As DateTime
         Get
            Return mdLastAccessedDate
         End Get
      End Property

      ''' <summary>
      ''' Counts whole-second boundaries since the last recorded change. With Stable_For 5 and a
      ''' change at 12:00:00, this is false at 12:00:05 and true at 12:00:06. Stable_For 0 still
      ''' needs one boundary to pass.
      ''' </summary>
      Public Function HasBeenStableFor(ByVal lStable_For As Long) As Boolean
         Return DateDiff("s", Me.mdStatusChangedDate, Now) > lStable_For
      End Function

      Public Sub MakeReadOnly()
         Dim oFileAttribute As System.IO.FileInfo

         oFileAttribute = New System.IO.FileInfo(Me.FullFilename)
         oFileAttribute.Attributes = oFileAttribute.Attributes And Not System.IO.FileAttributes.ReadOnly
         oFileAttribute = Nothing
      End Sub
   End Structure

   ' Synchronized: the watcher's thread adds to the list while the timer's thread works through it.
   Private malFileList As ArrayList = ArrayList.Synchronized(New ArrayList())
   Private msRoot_Directory As String
   ''' <summary>
   ''' Holds upper-case extensions with any "*." prefix removed, as built in Start. An entry "*"
   ''' accepts every extension.
   ''' </summary>
   Private malExtensions As ArrayList
   Private msNot_In As String
   Private mdDated_After As DateTime
   Private mdDated_Before As DateTime
   Private mlDir_Level_From As Integer
   Private mlDir_Level_To As Integer
   Private mlStable_For As Integer
   Private mlNot_Modified_For As Integer
   ''' <summary>
   ''' Seconds a file may stay unready before ready_timed_out is raised. A value of 0 or less keeps
   ''' retrying with no limit.
   ''' </summary>
   Private mlReadyTimeOut As Long
   Private moLevel_Names As Object
   Private msProcess_List_When As String
   ''' <summary>
   ''' True unless Directory_Type is BIN. Only in that case are files already in the tree queued at
   ''' start.
   ''' </summary>
   Private mbQueueDirectory As Boolean
   Private moWatchFolder As System.IO.FileSystemWatcher
   Private mbMakeReadOnly As Boolean

   ''' <summary>
   ''' These events are raised per file from OnTimer, always with no arguments. Handlers therefore
   ''' read the file's details through the value fields below.
   ''' </summary>
   <System.ComponentModel.Description("Raised for each matching file that arrives")> Public for_each As New gfEventClass("for_each")
   <IsException(), System.ComponentModel.Description("Raised when a file is not accessible")> Public ready_timed_out As New gfEventClass("ready_timed_out")
   <IsException(), System.ComponentModel.Description("Raised when processing of a file fails")> Public processing_failed As New gfEventClass("processing_failed")
   <IsException(), System.ComponentModel.Description("Raised when a file is invalid")> Public invalid_file As New gfEventClass("invalid_file")
   <IsException(), System.ComponentModel.Description("Raised when a non matching file is found")> Public excluded_file As New gfEventClass("excluded_file")
   ''' <summary>
   ''' SetFileParams publishes these values just before for_each. ClearFileParams later blanks the
   ''' supplier, order and name values, while path, branch and mangled values keep the last file's
   ''' text until they are overwritten.
   ''' </summary>
   <System.ComponentModel.Description("The filename, no extension")> Public file As New gfValueClass("file")
   <System.ComponentModel.Description("The filename + extension")> Public filename As New gfValueClass("filename")
   <System.ComponentModel.Description("The path + filename + extension")> Public filepath As New gfValueClass("filepath")
   <System.ComponentModel.Description("The file extension (lower case)")> Public ext As New gfValueClass("ext")
   <System.ComponentModel.Description("The file path, no filename/extension")> Public path As New gfValueClass("path")
   <System.ComponentModel.Description("The part of the path after root path + filename")> Public filebranch As New gfValueClass("filebranch")
   <System.ComponentModel.Description("The branch and file, mangled into a single filename")> Public mangled_filename As New gfValueClass("mangled_filename")
   <System.ComponentModel.Description("The filename unmangled back to a path + filename")> Public unmangled_filename As New gfValueClass("unmangled_filename")
   <System.ComponentModel.Description("The supplier code")> Public supplier_code As New gfValueClass("supplier_code")
   <System.ComponentModel.Description("The new supplier code")> Public new_supplier_code As New gfValueClass("new_supplier_code")
   <System.ComponentModel.Description("The order urn")> Public order_urn As New gfValueClass("order_urn")
   <System.ComponentModel.Description("The audit id")> Public audit_id As New gfValueClass("audit_id")
   <System.ComponentModel.Description("The error code")> Public error_code As New gfValueClass("error_code")

   Public Function Start( _
      <System.ComponentModel.Description("The root directory to watch")> _
      ByVal Root_Directory As String, _
      <System.ComponentModel.Description("List of extensions to watch separated by ;")> _
      ByVal Extensions As String, _
      <System.ComponentModel.Description("How often to process pending files")> _
      <gfCore.Handler("client-WHEN"), gfCore.Units("seconds")> _
      ByVal Run_When As String, _
      <System.ComponentModel.Description("Only process if the file is not in this directory")> _
      Optional ByVal Not_In As String = "", _
      <System.ComponentModel.Description("Only process if dated after this date (dd-MMM-yyyy hh:nn)")> _
      Optional ByVal Dated_After As Date = #12:00:00 AM#, _
      <System.ComponentModel.Description("Only process if dated before this date (dd-MMM-yyyy hh:nn)")> _
      Optional ByVal Dated_Before As Date = #12:00:00 AM#, _
      <System.ComponentModel.Description("Only process subdirectories below this depth (root=1)")> _
      Optional ByVal Dir_Level_From As Integer = 0, _
      <System.ComponentModel.Description("Only process subdirectories above this depth (root=1)")> _
      Optional ByVal Dir_Level_To As Integer = 255, _
      <System.ComponentModel.Description("Time file must remain stable for"), gfCore.Units("seconds")> _
      Optional ByVal Stable_For As Integer = 0, _
      <System.ComponentModel.Description("Time file must not have been modified for"), gfCore.Units("seconds")> _
      Optional ByVal Not_Modified_For As Integer = 0, _
      <System.ComponentModel.Description("Timeout if not ready after"), gfCore.Units("seconds")> _
      Optional ByVal Ready_Timeout As Integer = 10, _
      <System.ComponentModel.Description("Array of subdirectory Values to populate")> _
      Optional ByVal Level_Names() As Object = Nothing, _
      <System.ComponentModel.Description("When to process the file list. (eg. EVERY 5s)")> _
      Optional ByVal Process_List_When As String = "10s", _
      <System.ComponentModel.Description("Make files read-only")> _
      Optional ByVal Make_ReadOnly As Boolean = True, _
      <System.ComponentModel.Description("Can be BIN or QUEUE")> _
      Optional ByVal Directory_Type As String = "QUEUE" _
      ) As gfTrigger.eReturnCode

      ' If the root directory is missing, Start raises a failure message and returns before any
      ' watcher is created.
      Start = eReturnCode.Started_OK

      Try
         msRoot_Directory = Root_Directory
         'Dont start if root directory doesnt exist
         If Not System.IO.Directory.Exists(msRoot_Directory) Then
            Me.Raise_Message(String.Format("Cannot start! The root directory {0} does not exist.", msRoot_Directory), egfMessageCodes.Failure)
            Exit Function
         End If

         ' Example: "*.csv;txt;*.*" becomes CSV, TXT and "*", and the last entry matches every
         ' file.
         Me.malExtensions = New ArrayList((Extensions.ToUpper.Replace("*.", "")).Split(";"))
         msNot_In = Not_In
         mdDated_After = Dated_After
         mdDated_Before = Dated_Before
         mlDir_Level_From = Dir_Level_From
         mlDir_Level_To = Dir_Level_To
         mlStable_For = Stable_For
         mlNot_Modified_For = Not_Modified_For
         mlReadyTimeOut = Ready_Timeout
         moLevel_Names = Level_Names
         msProcess_List_When = Process_List_When
         ' Any Directory_Type other than BIN, in any letter case, counts as a queue directory.
         mbQueueDirectory = Directory_Type.ToUpper <> "BIN"
         ' The timer schedule that drives OnTimer comes from Process_List_When.
         Me.RunWhen = Process_List_When
         mbMakeReadOnly = Make_ReadOnly
         Me.Raise_Message(String.Format("{0}: {1}\{2} {3}", Me.ClassName, Root_Directory, Extensions, IIf(Not_In.Length > 0, " EXCLUDE=" & Not_In, "")), egfMessageCodes.Task_Start)
         If mbQueueDirectory Then
            ' Queue mode first scans the existing tree, counting the root as level 1. BIN mode
            ' relies on the watcher alone, so only files created after start are picked up.
            GetFiles2Process(msRoot_Directory, 1, mlDir_Level_From, mlDir_Level_To, malFileList)
         End If
         StartWatchingFolder()
      Catch ex As Exception
         Me.Raise_Message(gfInterface.Utils.FormatError(ex), egfMessageCodes.Err)
      End Try
   End Function

   Public Overrides Sub OnTimer()
      Dim dLateStart As Date
      Dim lCount As Integer = 0
      Dim tFile As tFileRec
      Dim iIndex As Long
      Dim eAction_Status As gfAction.eReturnCode
      ' Each tick gets a budget of about 30 seconds, checked after every file. Anything left over
      ' waits for the next tick.
      dLateStart = Now.AddSeconds(30)
      Try
         Raise_Message(String.Format("Processing {0} pending files", malFileList.Count), egfMessageCodes.Task_Start)
         ' The sort is ascending by last write time and the walk runs from the end, so the most
         ' recently modified files come first. Walking backwards also lets RemoveAt drop the
         ' current entry without shifting the entries still to be visited.
         malFileList.Sort(New compareByFileDate)
         For iIndex = malFileList.Count - 1 To 0 Step -1
            tFile = malFileList.Item(iIndex)
            If mbMakeReadOnly Then
               tFile.MakeReadOnly()
            End If
            ' The order is inclusion (level and extension), then validation (non-empty, name
            ' cleanup, date range, Not_In), then readiness. Each failure raises its own event and
            ' removes the file from the queue.
            If Not testIncludeFile(tFile) Then
               Me.Raise_Event(excluded_file, Nothing)
               malFileList.RemoveAt(iIndex)
            ElseIf Not testValidateFile(tFile) Then
               Me.Raise_Event(invalid_file, Nothing)
               malFileList.RemoveAt(iIndex)
            ElseIf Not testFileReady(tFile) Then
               ' Not being ready is not a failure. The file stays queued until it becomes ready or
               ' Ready_Timeout seconds pass after its first unready check.
               If testReadyTimeoutExpired(mlReadyTimeOut, tFile) Then
                  Me.Raise_Event(ready_timed_out, Nothing)
                  malFileList.RemoveAt(iIndex)
               Else
                  ' Writing the copy back carries the refreshed size, write time, stability clock
                  ' and first-unready time over to the next tick.
                  malFileList.Item(iIndex) = tFile
               End If
            Else
               ' audit_id is reset to 0 before each file so that a value set for the previous file
               ' does not carry over.
               Me.Raise_SetValue(audit_id, 0, False, True)
               If SetFileParams(msRoot_Directory, tFile, moLevel_Names) Then
                  Try
                     ' An exception from the handlers is logged and treated as StopProcessingThis,
                     ' so one failing file does not end the tick.
                     eAction_Status = Me.Raise_Event(for_each, Nothing)
                  Catch ex As Exception
                     Me.Raise_Message(String.Format("{0}: Could not process {1} this will be skipped:{2}", Me.ClassName, tFile.FullFilename, gfInterface.Utils.FormatError(ex)), egfMessageCodes.Err)
                     eAction_Status = gfAction.eReturnCode.Return_StopProcessingThis
                  End Try

                  ' Both stop codes count as failure. In every case the file then leaves the
                  ' queue, so a failed file is not retried.
                  Select Case eAction_Status
                     Case gfAction.eReturnCode.Return_StopProcessingThis, gfAction.eReturnCode.Return_StopProcessingAll
                        Me.Raise_Event(processing_failed, Nothing)
                  End Select
                  malFileList.RemoveAt(iIndex)
                  lCount += 1
                  ClearFileParams(msRoot_Directory, tFile, moLevel_Names)
                  ' StopProcessingAll ends the tick after the values are cleared. Unvisited files
                  ' stay queued, and the "Processed" message is not raised.
                  If eAction_Status = gfAction.eReturnCode.Return_StopProcessingAll Then Exit Sub
               Else
                  ' A file whose values could not be set is not removed, so it is tried again on
                  ' the next tick.
                  Me.Raise_Message(String.Format("{0}: Couldn't set file parameters", Me.ClassName), egfMessageCodes.Err)
               End If
            End If

            If Now > dLateStart Then
               Me.Raise_Message("Pausing to allow other tasks processing time.", egfMessageCodes.Information)
               Exit For
            ElseIf Me.StopRequested Then
               Me.Raise_Message("Stopping - as requested.", egfMessageCodes.Information)
               Exit For
            End If


         Next
         Me.Raise_Message(String.Format("Processed {0} files", lCount), egfMessageCodes.Information)
      Catch ex As Exception
         ' tFile holds the last record read from the list when the exception occurred.
         Me.Raise_Message("Error processing " & tFile.Filename & " " & gfInterface.Utils.FormatError(ex), egfMessageCodes.Err)
      End Try
   End Sub

   Public Overrides Sub Stopping()
      StopWatchingFolder()
   End Sub

   ''' <summary>
   ''' Runs on the watcher's thread. Only the Created event is wired, so a file renamed inside the
   ''' tree is not queued.
   ''' </summary>
   Public Sub HandleFileChange(ByVal source As Object, _
ByVal e As System.IO.FileSystemEventArgs)

      ' A created directory is no file to queue; the files made in it raise their own events.
      If e.ChangeType = IO.WatcherChangeTypes.Created AndAlso IO.File.Exists(e.FullPath) Then
         ' The record is taken at event time, when the file may still be being written. OnTimer's
         ' stability and exclusive-open tests cover that case.
         Me.malFileList.Add(New tFileRec(New IO.FileInfo(e.FullPath)))
      End If
   End Sub

   Private Sub StartWatchingFolder()
      'Add watch event to add file to queue instead of searching through directories
      moWatchFolder = New System.IO.FileSystemWatcher
      moWatchFolder.Path = msRoot_Directory
      moWatchFolder.NotifyFilter = IO.NotifyFilters.FileName Or IO.NotifyFilters.DirectoryName Or IO.NotifyFilters.Attributes
      ' A single watcher covers every depth. The Dir_Level range is applied later, by
      ' testIncludeFile.
      moWatchFolder.IncludeSubdirectories = True
      AddHandler moWatchFolder.Created, AddressOf HandleFileChange
      moWatchFolder.EnableRaisingEvents = True
   End Sub

   Private Sub StopWatchingFolder()
      If Not moWatchFolder Is Nothing Then
         ' Disabling events first stops new Created callbacks from arriving while the handler is
         ' detached.
         moWatchFolder.EnableRaisingEvents = False
         RemoveHandler moWatchFolder.Created, AddressOf HandleFileChange
      End If
   End Sub

   ''' <summary>
   ''' Returns True only when every value is set without an exception. The default False makes
   ''' OnTimer log an error and keep the file queued.
   ''' </summary>
   Private Function SetFileParams(ByVal sRootDir As String, ByVal uFile As tFileRec, ByVal asLevelNames() As Object) As Boolean
      Dim iIndex As Long
      Dim sBranch As String
      Dim asBranch As Object
      Dim sFullNameNoExt As String
      Dim iPos As Integer
      Dim mangledFileName, unmangledFileName As Object
      Dim supplierCode, new_supplierCode, dirPath, orderUrn As String
      Dim asNameParts() As String

      Try
         'Ensure filepath var is correctly set
         dirPath = uFile.Path
         ' Trims a trailing separator so the path value, and the level split below, do not end
         ' with an empty part.
         If Microsoft.VisualBasic.Strings.Right(dirPath, 1) = "\" Then
            dirPath = Mid(dirPath, 1, Len(dirPath) - 1)
         End If
         Me.Raise_SetValue(filepath, IO.Path.Combine(dirPath, uFile.Filename), False, True)
         Me.Raise_SetValue(filename, uFile.Filename, False, True)
         ' The base name runs up to the last dot, so "a.b.csv" gives "a.b".
         iPos = uFile.Filename.LastIndexOf(".")
         If iPos > -1 Then
            sFullNameNoExt = uFile.Filename.Substring(0, iPos)
         Else
            sFullNameNoExt = uFile.Filename
         End If
         Me.Raise_SetValue(file, sFullNameNoExt, False, True)
         ' With no dot, LastIndexOf returns -1, so ext becomes the whole filename in lower case.
         Me.Raise_SetValue(ext, uFile.Filename.Substring(uFile.Filename.LastIndexOf(".") + 1).ToLower, False, True)
         Me.Raise_SetValue(path, dirPath, False, True)

         orderUrn = ""
         ' Example: for "F-12345678X.csv" the parts are "F" and "12345678X", giving supplier_code
         ' "F" and order_urn "12345678". The dash test checks the full name but the split uses the
         ' base name. A dash only in the extension therefore yields one part, which the UBound
         ' check handles.
         If InStr(1, uFile.Filename, "-") > 0 Then
            asNameParts = sFullNameNoExt.Split("-")
            supplierCode = asNameParts(0)
            new_supplierCode = ConvertSupplierCode(supplierCode)

            If UBound(asNameParts) > 0 Then
               orderUrn = Left(asNameParts(1), 8)
            End If
         Else
            supplierCode = ""
            new_supplierCode = ""
            ' Without a dash, order_urn is set only when the base name is exactly 8 characters
            ' long, as in "12345678.pdf".
            If sFullNameNoExt.Length = 8 Then
               orderUrn = sFullNameNoExt
            End If
         End If


         ' The branch is the directory after the root prefix, for example "\acme\2024" under root
         ' C:\in. A file in the root itself gives an empty branch.
         sBranch = uFile.Path.Substring(sRootDir.Length)
         Me.Raise_SetValue(filebranch, sBranch, False, True)

         'If you change the mangling code you MUST change the unmangling code too.
         mangledFileName = (sBranch & "\" & uFile.Filename).Replace("~", "~~").Replace("\", "~")
         unmangledFileName = (uFile.Filename).Replace("~", "\").Replace("~~", "~")

         Me.Raise_SetValue(mangled_filename, mangledFileName, False, True)
         Me.Raise_SetValue(unmangled_filename, unmangledFileName, False, True)
         Me.Raise_SetValue(supplier_code, supplierCode, False, True)
         Me.Raise_SetValue(new_supplier_code, new_supplierCode, False, True)
         Me.Raise_SetValue(order_urn, orderUrn, False, True)

         If Not asLevelNames Is Nothing Then
            ' For root C:\in and directory C:\in\acme\2024, Level_Names(0) gets "acme" and
            ' Level_Names(1) gets "2024". Branch parts beyond the supplied names are ignored.
            ' A file in the root itself gives an empty branch.
            sBranch = Mid(dirPath, Len(sRootDir) + 2)
            asBranch = sBranch.Split(IO.Path.DirectorySeparatorChar)
            For iIndex = 0 To UBound(asBranch)
               If UBound(asLevelNames) >= iIndex Then
                  Me.Raise_SetValue(New gfValueClass(asLevelNames(iIndex)), asBranch(iIndex), False, True)
               End If
            Next
         End If

         SetFileParams = True
      Catch ex As Exception
         Me.Raise_Message(gfInterface.Utils.FormatError(ex), egfMessageCodes.Err)
      End Try
   End Function

   ''' <summary>
   ''' Blanks the supplier, order and filename values that SetFileParams set for this file.
   ''' </summary>
   Private Sub ClearFileParams(ByVal sRootDir As String, ByVal uFile As tFileRec, ByVal asLevelNames() As Object)
      Dim iIndex As Long
      Dim sBranch As String
      Dim asBranch As Object
      Me.Raise_SetValue(supplier_code, "", False, True)
      Me.Raise_SetValue(new_supplier_code, "", False, True)
      Me.Raise_SetValue(order_urn, "", False, True)
      Me.Raise_SetValue(filepath, "", False, True)
      Me.Raise_SetValue(filename, "", False, True)
      Me.Raise_SetValue(file, "", False, True)
      Me.Raise_SetValue(ext, "", False, True)
      sBranch = Mid(uFile.FullFilename, Len(sRootDir))
      asBranch = Split(sBranch, " ")
      If Not asLevelNames Is Nothing Then
         For iIndex = 1 To UBound(asBranch)
            If UBound(asLevelNames) >= iIndex Then
               Me.Raise_SetValue(New gfValueClass(asLevelNames(iIndex)), asBranch(iIndex), False, True)
            End If
         Next
      End If
   End Sub

   ''' <summary>
   ''' Maps a one-letter code, trimmed and case-insensitive, to the value published as
   ''' new_supplier_code. Any other input, including an empty code, leaves the result as Nothing.
   ''' </summary>
   Private Function ConvertSupplierCode(ByVal sSupplierCode As String) As String
      Dim s As String = sSupplierCode.ToUpper.Trim()
      If s = "N" Then
         ConvertSupplierCode = "N"
      ElseIf s = "I" Then
         ConvertSupplierCode = "I"
      ElseIf s = "F" Then
         ConvertSupplierCode = "CMLW"
      ElseIf s = "G" Then
         ConvertSupplierCode = "CMLD"
      ElseIf s = "H" Then
         ConvertSupplierCode = "CMLH"
      ElseIf s = "L" Then
         ConvertSupplierCode = "CMLL"
      ElseIf s = "A" Then
         ConvertSupplierCode = "CMLA"
      ElseIf s = "J" Then
         ConvertSupplierCode = "JOHN"
      ElseIf s = "B" Then
         ConvertSupplierCode = "CMPA"
      ElseIf s = "C" Then
         ConvertSupplierCode = "CMPM"
      ElseIf s = "X" Then
         'Accounts that change monthly about 10 accounts
         ConvertSupplierCode = "X"
      End If
   End Function

   ''' <summary>
   ''' These tests need no file access. The directory level must be in range and the extension must
   ''' be listed.
   ''' </summary>
   Private Function testIncludeFile(ByVal uFile As tFileRec) As Boolean
      testIncludeFile = isDirectoryInRange(uFile, msRoot_Directory, mlDir_Level_From, mlDir_Level_To) AndAlso isExtensionsIncluded(uFile, malExtensions)
   End Function

   ''' <summary>
   ''' ByRef lets a filename renamed by isFilenameValid reach OnTimer's copy. AndAlso stops at the
   ''' first failing test, so a zero-length file is never renamed.
   ''' </summary>
   Private Function testValidateFile(ByRef uFile As tFileRec) As Boolean
      testValidateFile = isFileSizeNonZero(uFile) AndAlso isFilenameValid(uFile) AndAlso isDateInRange(uFile, mdDated_After, mdDated_Before) AndAlso isFileNotIn(uFile, msNot_In)
   End Function

   ''' <summary>
   ''' A file is ready only when it is stable, not recently accessed, and can be opened exclusively.
   ''' OrElse stops at the first failure: isStable always refreshes the record first, and the open
   ''' attempt happens only after the other two tests pass.
   ''' </summary>
   Private Function testFileReady(ByRef uFile As tFileRec) As Boolean
      testFileReady = If(Not CBool(isStable(uFile, mlStable_For)) OrElse _
         Not isNotModified(uFile, mlNot_Modified_For) OrElse _
         Not (Not isFileAlreadyOpen(uFile)), False, True)
   End Function

   ''' <summary>
   ''' Example with Ready_Timeout 10: the first unready check at 12:00:00 stamps that time and
   ''' returns False. A check at 12:00:11 gives 11 &gt; 10, so it returns True. A timeout of 0 never
   ''' expires.
   ''' </summary>
   Private Function testReadyTimeoutExpired(ByVal lReadyTimeOut As Long, ByRef uFile As tFileRec) As Boolean
      If lReadyTimeOut > 0 Then
         If uFile.FirstProcessedDate = New Date() Then
            uFile.FirstProcessedDate = Now
         ElseIf DateDiff(DateInterval.Second, uFile.FirstProcessedDate, Now) > mlReadyTimeOut Then
            testReadyTimeoutExpired = True
         End If
      End If
   End Function

   ''' <summary>
   ''' The level is the number of separator-split parts in the branch. Root C:\in with a file in
   ''' C:\in\acme\2024 gives "\acme\2024", with parts "", "acme" and "2024", so level 3. A file in
   ''' the root gives level 1, matching the scan's numbering.
   ''' </summary>
   Private Function isDirectoryInRange(ByVal uFile As tFileRec, ByVal sRoot As String, ByVal lProcessFromLevel As Long, ByVal lProcessToLevel As Long) As Boolean
      Dim sBranch As String
      Dim lLevel As Object

      sBranch = uFile.Path.Substring(sRoot.Length)
      lLevel = sBranch.Split(IO.Path.DirectorySeparatorChar).Length
      isDirectoryInRange = isDirectoryInRange(lLevel, lProcessFromLevel, lProcessToLevel)
   End Function

   ''' <summary>
   ''' Both bounds are inclusive. The defaults of 0 and 255 accept every depth up to 255.
   ''' </summary>
   Private Function isDirectoryInRange(ByVal lLevel As Long, ByVal lProcessFromLevel As Long, ByVal lProcessToLevel As Long) As Boolean
      'Check directory depth to only include those we want
      isDirectoryInRange = (lLevel >= lProcessFromLevel And lLevel <= lProcessToLevel)
   End Function

   Private Function isExtensionsIncluded(ByVal uFile As tFileRec, ByVal alExtensions As ArrayList) As Boolean
      Dim sExtension As Object
      ' A name with no dot is compared as a whole, in upper case.
      sExtension = uFile.Filename.Substring(uFile.Filename.LastIndexOf(".") + 1).ToUpper
      If alExtensions.Contains("*") Then Return True
      isExtensionsIncluded = alExtensions.Contains(sExtension)
   End Function

   Private Function isFileSizeNonZero(ByVal uFile As tFileRec) As Boolean
      ' Reads the current size from disk rather than the size held in the record.
      Dim oFile As New System.IO.FileInfo(uFile.FullFilename)
      isFileSizeNonZero = oFile.Length > 0
      oFile = Nothing
   End Function

   ''' <summary>
   ''' Characters outside printable ASCII (32 to 126), and "?", become "_", so "a?b.csv" is renamed
   ''' on disk to "a_b.csv". The result is always True. An exception from Move reaches OnTimer's
   ''' outer handler, which ends that tick.
   ''' </summary>
   Private Function isFilenameValid(ByRef uFile As tFileRec) As Boolean
      Dim lLoopVar As Long
      Dim lChar As Long
      Dim s As String
      Dim lLastVar As Long
      s = uFile.Filename
      lLastVar = Len(uFile.Filename)
      For lLoopVar = 1 To lLastVar
         lChar = Asc(Mid(s, CInt(lLoopVar), 1))
         If (lChar < 32 Or lChar > 126 Or lChar = Asc("?")) Then
            Mid(s, CInt(lLoopVar), 1) = "_"
         End If
      Next lLoopVar

      If s <> uFile.Filename Then
         System.IO.File.Move(uFile.FullFilename, IO.Path.Combine(uFile.Path, s))
         uFile.updateFilename(s)
      End If

      Return True
   End Function

   Private Function isDateInRange(ByRef uFile As tFileRec, ByRef dDatedAfter As Object, ByRef dDatedBefore As Object) As Boolean

      ' An unset Dated_After, the zero date that the default time-only literal produces, imposes
      ' no lower bound. When one is set, the write time must be strictly later.
      If dDatedAfter = New Date() Then
         isDateInRange = True
      Else
         isDateInRange = uFile.LastModifiedDate > dDatedAfter
      End If
      ' Nor, for Dated_Before, an upper one.
      If dDatedBefore <> New Date() AndAlso uFile.LastModifiedDate >= dDatedBefore Then isDateInRange = False
   End Function

   ''' <summary>
   ''' Refreshes size and write time from disk, and any difference restarts the stability clock. A
   ''' file that is still growing keeps failing until it stops changing for Stable_For seconds.
   ''' </summary>
   Private Function isStable(ByRef uFile As tFileRec, ByVal lStable_For As Long) As Object
      Dim oFile As New System.IO.FileInfo(uFile.FullFilename)

      If oFile.Length <> uFile.Size Then uFile.updateSize(oFile.Length)
      If oFile.LastWriteTime <> uFile.LastModifiedDate Then uFile.updateModifiedDate(oFile.LastWriteTime)

      isStable = uFile.HasBeenStableFor(lStable_For)
   End Function

   ''' <summary>
   ''' Measures from the last-access time captured when the record was queued. A limit of 0 turns
   ''' the test off.
   ''' </summary>
   Private Function isNotModified(ByVal uFile As tFileRec, ByVal lNotModifiedFor As Integer) As Boolean
      If lNotModifiedFor = 0 Or lNotModifiedFor = 0 Then
         isNotModified = True
      Else
         isNotModified = DateDiff("s", uFile.LastAccessedDate, Now) > lNotModifiedFor
      End If
   End Function

   ''' <summary>
   ''' Any failure to open for exclusive read-write, whether from a sharing violation or a missing
   ''' file, counts as open and sets error_code to "cant_open". A successful open leaves the default
   ''' False.
   ''' </summary>
   Private Function isFileAlreadyOpen(ByVal uFile As tFileRec) As Boolean
      Try
         Dim oFileStream As System.IO.FileStream = System.IO.File.Open(uFile.FullFilename, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None)
         oFileStream.Close()
      Catch ex As Exception
         Me.Raise_SetValue(error_code, "cant_open", False, True)
         isFileAlreadyOpen = True
      End Try
   End Function

   ''' <summary>
   ''' A file is excluded when a file of the same name already exists in the Not_In directory. An
   ''' empty Not_In turns the test off.
   ''' </summary>
   Private Function isFileNotIn(ByVal uFile As tFileRec, ByVal sNotIn As String) As Boolean
      Dim sNotInFile As String
      If sNotIn.Length > 0 Then
         sNotInFile = IO.Path.Combine(sNotIn, uFile.Filename)
         isFileNotIn = Not System.IO.File.Exists(sNotInFile)
      Else
         isFileNotIn = True
      End If
   End Function

   ''' <summary>
   ''' Orders records by directory path only, so files in the same directory compare as equal.
   ''' </summary>
   Private Class compareByFileName
      Implements System.Collections.IComparer
      Public Overridable Function Compare(ByVal file1 As Object, ByVal file2 As Object) As Integer _
          Implements System.Collections.IComparer.Compare

         Dim CompareFile1 As tFileRec = DirectCast(file1, tFileRec)
         Dim CompareFile2 As tFileRec = DirectCast(file2, tFileRec)

         Return String.Compare(CompareFile1.Path, CompareFile2.Path)
      End Function
   End Class

   ''' <summary>
   ''' Orders records by ascending last write time, which OnTimer then walks from newest to oldest.
   ''' </summary>
   Private Class compareByFileDate
      Implements System.Collections.IComparer
      Public Overridable Function Compare(ByVal file1 As Object, ByVal file2 As Object) As Integer _
          Implements System.Collections.IComparer.Compare

         Dim CompareFile1 As tFileRec = DirectCast(file1, tFileRec)
         Dim CompareFile2 As tFileRec = DirectCast(file2, tFileRec)
         Return Date.Compare(CompareFile1.LastModifiedDate, CompareFile2.LastModifiedDate)
      End Function
   End Class

   ''' <summary>
   ''' Files are added to atFilesToProcess recursively. Subdirectory paths are passed with a
   ''' trailing separator.
   ''' </summary>
   Private Function GetFiles2Process(ByVal sRootDir As String, ByVal lLevel As Long, ByVal lDirLevelFrom As Long, ByVal lDirLevelTo As Long, ByVal atFilesToProcess As ArrayList) As Boolean

      Dim oDirectory2Scan As New System.IO.DirectoryInfo(sRootDir)
      Dim aoFiles() As System.IO.FileInfo
      Dim aoDirectories() As System.IO.DirectoryInfo
      Dim oFile As System.IO.FileInfo
      Dim oDirectory As System.IO.DirectoryInfo

      GetFiles2Process = False

      ' The level check gates only this directory's own files, and the recursion continues
      ' regardless. With Dir_Level_From 2, the root's files are skipped but files in level-2
      ' subdirectories are still collected.
      If isDirectoryInRange(lLevel, lDirLevelFrom, lDirLevelTo) Then
         aoFiles = oDirectory2Scan.GetFiles()
         For Each oFile In aoFiles
            atFilesToProcess.Add(New tFileRec(oFile))
         Next
         aoFiles = Nothing
      End If

      aoDirectories = oDirectory2Scan.GetDirectories()
      For Each oDirectory In aoDirectories
         ' Each subdirectory is scanned one level deeper than its parent.
         If Not GetFiles2Process(oDirectory.FullName & IO.Path.DirectorySeparatorChar, lLevel + 1, lDirLevelFrom, lDirLevelTo, atFilesToProcess) Then Exit Function
      Next

      oDirectory = Nothing
      oDirectory2Scan = Nothing

      GetFiles2Process = True

   End Function
End Class
