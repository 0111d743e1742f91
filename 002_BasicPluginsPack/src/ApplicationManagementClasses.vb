' Watches and controls Windows processes for the plugin framework. Four triggers poll the process
' list on a timer and raise an event when a named application closes, stops responding, starts, or
' outlives a time limit. Two actions close or start a process. Each trigger's Start turns the name
' into a match pattern, drops any extension and sets RunWhen to an 'EVERY Ns' schedule; all but
' the timeout trigger also clear a back-off date. OnTimer then scans Process.GetProcesses through
' ProcessNameMatches, and the back-off set after an event holds later scans off for
' Check_Again_After seconds. WMIServices reads system uptime over WMI, and NativeWIN32 gathers
' Win32 declarations with a few wrappers for window text and error messages.
Imports gfCore
Imports gfInterface
Imports System.ComponentModel
Imports System.Threading
Imports System.Management
Imports System.Runtime.InteropServices

''' <summary>
''' Reads how long the local machine has been up by asking WMI for the operating system's last boot
''' time and turning that DMTF text into a Date.
''' </summary>
Public Class WMIServices
	Private Class Config
		Public Scope As ManagementScope
		Public Terse As Boolean
	End Class

	''' <summary>
	''' Connects to root\CIMV2 on the loopback address, takes the first CIM_OperatingSystem instance
	''' and returns Now minus its LastBootUpTime. The Return inside the loop ends after that one
	''' instance, and the Finally still disposes the collection and the searcher. If the query
	''' yields no instance, the loop never runs and the function returns its default, TimeSpan.Zero.
	''' If the boot time text is not 25 characters long, ToDateTime gives Date.MinValue and the span
	''' covers nearly the whole calendar.
	''' </summary>
	Public Shared Function GetUpTime() As TimeSpan

		Dim MachineName As String = "127.0.0.1"
		Dim Wmiscope As ManagementScope
		Dim WmiQuery As ObjectQuery
		Dim options As ConnectionOptions
		Dim Search As ManagementObjectSearcher
		Dim Results As ManagementObjectCollection
		options = New ConnectionOptions()

		Wmiscope = New ManagementScope(String.Format("\\{0}\root\CIMV2", MachineName, options))
		WmiQuery = New ObjectQuery("SELECT * FROM CIM_OperatingSystem")
		Search = New ManagementObjectSearcher(Wmiscope, WmiQuery)
		Results = Search.Get()
		Dim mo As ManagementObject
		Try
			For Each mo In Results
				Dim strDate As String = mo.GetPropertyValue("LastBootUpTime")
				Dim dtmLastBoot As Date = ToDateTime(strDate)
				Dim dtmSystemUpTime As System.TimeSpan = Date.Now.Subtract(dtmLastBoot)
				mo.Dispose()
				Return dtmSystemUpTime

			Next
		Finally
			Results.Dispose()
			Search.Dispose()
		End Try
	End Function


	''' <summary>
	''' Parses a DMTF datetime, the fixed 25-character form yyyymmddHHMMSS.mmmmmmsUUU, by fixed
	''' offsets. A field written as asterisks keeps its default: the current year, month 1, day 1,
	''' or zero for the time parts. Empty, Nothing or any other length returns Date.MinValue instead
	''' of throwing. The UTC offset in the last four characters is never read, so the digits are
	''' used as written with no time-zone shift.
	''' </summary>
	Private Shared Function ToDateTime(ByVal dmtfDate As String) As Date
		Dim year As Integer = Date.Now.Year
		Dim month As Integer = 1
		Dim day As Integer = 1
		Dim hour As Integer = 0
		Dim minute As Integer = 0
		Dim second As Integer = 0
		Dim millisec As Integer = 0
		Dim dmInput As String = dmtfDate
		Dim dmTemp As String = String.Empty

		If String.Empty = dmInput OrElse dmInput Is Nothing Then
			Return Date.MinValue
		End If
		If dmInput.Length <> 25 Then
			Return Date.MinValue
		End If
		dmTemp = dmInput.Substring(0, 4)
		If "****" <> dmTemp Then
			year = Int32.Parse(dmTemp)
		End If
		dmTemp = dmInput.Substring(4, 2)
		If "**" <> dmTemp Then
			month = Int32.Parse(dmTemp)
		End If
		dmTemp = dmInput.Substring(6, 2)
		If "**" <> dmTemp Then
			day = Int32.Parse(dmTemp)
		End If
		dmTemp = dmInput.Substring(8, 2)
		If "**" <> dmTemp Then
			hour = Int32.Parse(dmTemp)
		End If
		dmTemp = dmInput.Substring(10, 2)
		If "**" <> dmTemp Then
			minute = Int32.Parse(dmTemp)
		End If
		dmTemp = dmInput.Substring(12, 2)
		If "**" <> dmTemp Then
			second = Int32.Parse(dmTemp)
		End If

		' Offsets 15 to 17 are the first three of the six fraction digits after the dot at offset
		' 14, so '.123456' gives 123 milliseconds and the remaining microseconds are dropped.
		dmTemp = dmInput.Substring(15, 3)
		If "***" <> dmTemp Then
			millisec = Int32.Parse(dmTemp)
		End If
		Return New Date(year, month, day, hour, minute, second, millisec)

	End Function

End Class






''' <summary>
''' Groups Win32 declarations for process tokens, shutdown, window enumeration, window text and
''' system error text, plus managed wrappers for error messages and window titles. Several
''' SendMessage and GetClassName overloads differ only in parameter types, so the argument types at
''' each call decide which signature is used.
''' </summary>
Public Class NativeWIN32

	''' <summary>
	''' Holds the two 32-bit halves of a Win32 locally unique identifier, low half first, as
	''' LookupPrivilegeValue fills it.
	''' </summary>
	Public Structure LUID
		Public UsedPart As Integer
		Public IgnoredForNowHigh32BitPart As Integer
	End Structure

	''' <summary>
	''' Holds exactly one privilege entry, matching the single-element form of TOKEN_PRIVILEGES that
	''' AdjustTokenPrivileges reads and writes.
	''' </summary>
	Public Structure TOKEN_PRIVILEGES
		Public PrivilegeCount As Integer
		Public TheLuid As LUID
		Public Attributes As Integer
	End Structure

	''' <summary>
	''' Option flags for ExitWindowsEx, meant to be combined with Or.
	''' </summary>
	Public Const EWX_SHUTDOWN As Integer = &H1
	Public Const EWX_FORCE As Integer = &H4
	Public Const EWX_REBOOT As Int16 = &H2


#Region "  WIN32 api declare statements"

	Declare Function GetCurrentProcess Lib "kernel32" () As Integer

	Declare Function OpenProcessToken Lib "advapi32" ( _
	ByVal ProcessHandle As Integer, _
	ByVal DesiredAccess As Integer, _
	ByRef TokenHandle As Integer) As Integer

	Declare Function LookupPrivilegeValue Lib "advapi32" Alias "LookupPrivilegeValueA" ( _
	ByVal lpSystemName As String, _
	ByVal lpName As String, _
	ByRef lpLuid As LUID) As Integer

	Declare Function AdjustTokenPrivileges Lib "advapi32" ( _
	ByVal TokenHandle As Integer, _
	ByVal DisableAllPrivileges As Integer, _
	ByRef NewState As TOKEN_PRIVILEGES, _
	ByVal BufferLength As Integer, _
	ByRef PreviousState As TOKEN_PRIVILEGES, _
	ByRef ReturnLength As Integer) As Integer

	Declare Function ExitWindowsEx Lib "user32" (ByVal dwOptions As Integer, ByVal dwReserved As Integer) As Integer

	Declare Auto Function SendMessage Lib "user32.dll" ( _
   ByVal hWnd As IntPtr, _
   ByVal msg As Integer, _
   ByVal wParam As Integer, _
   ByVal lParam As Integer) As Integer

	Declare Auto Function SendMessage Lib "user32.dll" ( _
  ByVal hWnd As IntPtr, _
  ByVal msg As Integer, _
  ByVal wParam As Integer, _
  ByVal lParam As IntPtr) As IntPtr

	Public Const WM_SYSCOMMAND As Integer = &H112
	Public Const SC_CLOSE As Integer = &HF060

	Delegate Function EnumWindowsProc(ByVal hwnd As IntPtr, ByVal lParam As Integer) As Integer
	Declare Function EnumWindows Lib "user32" (ByVal lpEnumFunc As EnumWindowsProc, ByVal lParam As Integer) As Integer

	Declare Function EnumChildWindows Lib "user32" (ByVal hWndParent As IntPtr, ByVal lpEnumFunc As EnumWindowsProc, ByVal lParam As Integer) As Integer

	Declare Function SetActiveWindow Lib "user32" (ByVal hwnd As IntPtr) As IntPtr
	''' <summary>
	''' VBByRefStr lets the API write into the String passed in, so the caller must size that string
	''' beforehand with room for the terminating null.
	''' </summary>
	Declare Auto Function GetWindowText Lib "user32" (ByVal hwnd As IntPtr, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpString As String, ByVal cch As Integer) As Integer

	Declare Function GetWindowTextLength Lib "user32" Alias "GetWindowTextLengthA" (ByVal hwnd As Integer) As Integer

	Declare Function FormatMessage Lib "kernel32" Alias "FormatMessageA" (ByVal dwFlags As Integer, ByVal lpSource As Integer, ByVal dwMessageId As Integer, ByVal dwLanguageId As Integer, ByVal lpBuffer As System.Text.StringBuilder, ByVal nSize As Integer, ByVal Arguments As Integer) As Integer

	Const FORMAT_MESSAGE_FROM_SYSTEM As Integer = &H1000
	Const MAX_MESSAGE_LENGTH As Integer = 512

	Public Const GWL_STYLE As Integer = (-16)
	Public Const GWL_EXSTYLE As Integer = (-20)
	Public Const WS_POPUP As Integer = &H80000000
	Public Const WS_VISIBLE As Integer = &H10000000

	Public Const GWW_HWNDPARENT As Integer = (-8)

	Declare Function GetWindowWord Lib "user32" (ByVal hwnd As Integer, ByVal nIndex As Integer) As Integer

	Declare Auto Function GetWindowLong Lib "user32" (ByVal hWnd As IntPtr, ByVal nIndex As Integer) As Integer

	Declare Function GetParent Lib "user32" (ByVal hwnd As Integer) As Integer

	Public Delegate Function EnumThreadProc(
   ByVal hwnd As IntPtr,
   ByVal lParam As IntPtr) As Boolean

	Public Declare Auto Function EnumThreadWindows Lib "user32.dll" (
   ByVal threadId As Integer,
   ByVal pfnEnum As EnumThreadProc,
   ByVal lParam As IntPtr) _
   As Boolean

	Public Declare Auto Function GetForegroundWindow Lib "user32.dll" _
	() As IntPtr

	Declare Function GetWindow Lib "user32" (ByVal hwnd As IntPtr, ByVal wcmd As Integer) As IntPtr
	Public Const GW_OWNER As Integer = 4


	''' <summary>
	''' Asks the system message table for the text of a Win32 error code, using a 512-character
	''' buffer. When FormatMessage writes nothing and returns 0, control reaches the end of the
	''' function and it returns Nothing.
	''' </summary>
	Shared Function GetAPIErrorMessageDescription(ByVal ApiErrNumber As Integer) As String

		Dim Result As Integer
		Dim Message As New System.Text.StringBuilder(MAX_MESSAGE_LENGTH)
		Result = FormatMessage(FORMAT_MESSAGE_FROM_SYSTEM, 0, ApiErrNumber, 0, Message, Message.Capacity, 0)
		If Result > 0 Then
			Return Message.ToString
		End If

	End Function

#End Region

	''' <summary>
	''' Reads the last Win32 error when it is constructed, so it has to be created straight after
	''' the failing API call, before another interop call can replace that code.
	''' </summary>
	Public Class ApiException
		Inherits ApplicationException

		Public Sub New()
			msMessage = GetAPIErrorMessageDescription(Marshal.GetLastWin32Error())
		End Sub

		Public Overrides ReadOnly Property Message() As String
			Get
				Return msMessage
			End Get
		End Property

		Private msMessage As String

	End Class


	' Declaration statements for Windows API calls.

	<StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
	Public Structure STRINGBUFFER
		''' <summary>
		''' Marshalled as a fixed 256-character inline buffer, so the structure always has the same
		''' size and longer text is cut.
		''' </summary>
		<System.Runtime.InteropServices.MarshalAs(UnmanagedType.ByValTStr, SizeConst:=256)> Public szText As String
	End Structure
	''' <summary>
	''' Reads a window's title through GetWindowText. When that reports 0 characters, it falls back
	''' to sending WM_GETTEXTLENGTH and WM_GETTEXT to the window itself.
	''' </summary>
	Public Shared Function GetWindowText(ByVal hwnd As System.IntPtr) As String
		Dim result As Integer
		Dim sWindowText As String

		' Adds one slot for the terminating null, so a 5-character title gets a 6-character
		' buffer.
		Dim windowTextLength As Integer = GetWindowTextLength(hwnd.ToInt32()) + 1
		sWindowText = New String(vbNullChar, windowTextLength)
		result = GetWindowText(hwnd, sWindowText, windowTextLength)

		' A result of 0 covers both an empty title and a failed read. The message route then uses
		' a StringBuilder one larger than the length the window reports.
		If result = 0 Then
			Dim length As Integer = SendMessage(hwnd, WM_GETTEXTLENGTH, _
			IntPtr.Zero, IntPtr.Zero)
			Dim sb As New System.Text.StringBuilder(length + 1)
			SendMessage(hwnd, WM_GETTEXT, sb.Capacity, sb)
			sWindowText = sb.ToString()
		Else
			' Cuts the buffer back to the length measured beforehand, so for a 5-character title
			' the null slot at index 5 is dropped. If the title got shorter between the two calls,
			' the leftover null characters stay in the string.
			sWindowText = sWindowText.Substring(0, windowTextLength - 1)
		End If
		Return sWindowText

	End Function

	''' <summary>
	''' This public overload takes the handle as an Integer; the private one below takes an IntPtr.
	''' Both fill a caller-sized StringBuilder with up to nMaxCount characters.
	''' </summary>
	Declare Unicode Function GetClassName _
	Lib "user32.dll" Alias "GetClassNameW" _
	(ByVal hwnd As Integer, _
	ByVal lpClassName As System.Text.StringBuilder, _
	ByVal nMaxCount As Integer) As Boolean

	Private Declare Auto Function GetClassName _
	Lib "user32" _
	(ByVal hWnd As IntPtr, _
	ByVal lpClassName As System.Text.StringBuilder, _
	ByVal nMaxCount As Integer) As Integer

	Const WM_GETTEXT As Integer = &HD
	Const WM_GETTEXTLENGTH As Integer = &HE

	Private Declare Auto Function SendMessage Lib "user32" _
	(ByVal hWnd As IntPtr, ByVal Msg As Integer, _
	ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Integer

	''' <summary>
	''' sWindowTitle is an IntPtr, so IntPtr.Zero can be passed to match any title while searching
	''' the children of parent after nextWindow.
	''' </summary>
	Declare Auto Function FindWindowEx _
		Lib "user32.dll" _
		(ByVal parent As IntPtr, _
		ByVal nextWindow As IntPtr, _
		ByVal sClassName As String, _
		ByVal sWindowTitle As IntPtr) As IntPtr

	Declare Auto Function FindWindow Lib "user32.dll" ( _
   ByVal sClassName As String, _
   ByVal sWindowTitle As String) As IntPtr

	Private Declare Auto Function SendMessage Lib "user32" _
	(ByVal hWnd As IntPtr, ByVal Msg As Integer, _
	ByVal wParam As Integer, ByVal lParam As System.Text.StringBuilder) As Integer

End Class


''' <summary>
''' Trigger that raises on_closed whenever a timer tick finds no running process whose name matches.
''' After firing, it waits Check_Again_After seconds before looking again.
''' </summary>
<Group("applications")> <Description("Fires when an application closes")> Public Class application_closes : Inherits gfTrigger

	<Description("Raised when the application closes.")> Public on_closed As New gfEventClass("on_closed")

	Public Function Start(<Description("The application name (as displayed in Task Manager's Processes tab). May include wild cards.")> ByVal Application_Name As String, _
	  <Units("seconds")> <Description("How often to check processes")> Optional ByVal Run_Every As Integer = 10, _
	  <Units("seconds")> <Description("If the application has closed, how long to wait before checking again")> Optional ByVal Check_Again_After As Integer = 5) As gfTrigger.eReturnCode

		Start = gfTrigger.eReturnCode.Started_OK
		Try
			msProcessName = ToCaseInsensitiveWildcard(Application_Name)
			' Cuts everything after the last dot, because Process.ProcessName carries no
			' extension; a pattern ending in .exe therefore still matches. A dot inside the name
			' itself cuts there as well.
			If msProcessName.LastIndexOf(".") > -1 Then msProcessName = msProcessName.Substring(0, msProcessName.LastIndexOf("."))
			' Builds the schedule in the framework's text form: Run_Every 10 gives 'EVERY 10s'.
			RunWhen = "EVERY " & Run_Every & "s"
			' A time-only literal means midnight on the first day of year 1, which is earlier than
			' any Now, so the first tick scans at once.
			msDontCheckUntil = #12:00:00 AM#
			miCheckAgainAfter = Check_Again_After
			Raise_Message(String.Format("{0}: Checking for {1} every {2} secs", ClassName, Application_Name, RunWhen), egfMessageCodes.Information_Low)
		Catch ex As Exception
			Raise_Message(gfInterface.FormatError(ex), egfMessageCodes.Err)
		End Try

	End Function

	''' <summary>
	''' Scans the whole process list and stops at the first match. With the defaults (a tick every
	''' 10 s, a 5 s back-off), the back-off has lapsed by the next tick. So on_closed is raised on
	''' every tick while the application stays closed; only a back-off longer than the tick interval
	''' skips ticks.
	''' </summary>
	Public Overrides Sub OnTimer()
		Dim lbIsRunning As Boolean = False

		If msDontCheckUntil < Now Then
			Dim oProcess As Process
			For Each oProcess In Process.GetProcesses
				If ProcessNameMatches(oProcess, msProcessName) Then
					lbIsRunning = True
					Exit For
				End If
			Next
			If Not lbIsRunning Then
				Raise_Event(on_closed, Nothing)
				msDontCheckUntil = Now().AddSeconds(miCheckAgainAfter)
			End If
		End If

	End Sub

	Public Overrides Sub Stopping()
	End Sub

	Private msProcessName As String
	''' <summary>
	''' Earliest time of the next scan; OnTimer does nothing before it.
	''' </summary>
	Private msDontCheckUntil As Date
	Private miCheckAgainAfter As Integer

End Class

''' <summary>
''' Trigger that raises on_stopped for hung processes whose names match. Its Start setup and
''' back-off work the same way as in application_closes.
''' </summary>
<Group("applications")> <Description("Fires when an application stops responding to Windows control")> Public Class application_stops : Inherits gfTrigger

	<Description("Raised when the application stops responding.")> Public on_stopped As New gfEventClass("on_stopped")

	Public Function Start(<Description("The application name (as displayed in Task Manager's Processes tab). May include wild cards.")> ByVal Application_Name As String, _
	  <Units("seconds")> <Description("How often to check processes")> Optional ByVal Run_Every As Integer = 10, _
	  <Units("seconds")> <Description("If the application has stopped, how long to wait before checking again")> Optional ByVal Check_Again_After As Integer = 5) As gfTrigger.eReturnCode

		Start = gfTrigger.eReturnCode.Started_OK
		Try
			msProcessName = ToCaseInsensitiveWildcard(Application_Name)
			If msProcessName.LastIndexOf(".") > -1 Then msProcessName = msProcessName.Substring(0, msProcessName.LastIndexOf("."))
			RunWhen = "EVERY " & Run_Every & "s"
			msDontCheckUntil = #12:00:00 AM#
			miCheckAgainAfter = Check_Again_After
			Raise_Message(String.Format("{0}: Checking for {1} every {2} secs", ClassName, Application_Name, RunWhen), egfMessageCodes.Information_Low)
		Catch ex As Exception
			Raise_Message(gfInterface.FormatError(ex), egfMessageCodes.Err)
		End Try

	End Function

	Public Overrides Sub OnTimer()

		If msDontCheckUntil < Now Then
			Dim oProcess As Process
			For Each oProcess In Process.GetProcesses
				' on_stopped is raised once for each matching process that is not responding.
				' A Return_StopProcessingAll result leaves the loop before the back-off time is set.
				If ProcessNameMatches(oProcess, msProcessName) AndAlso Not oProcess.Responding Then
					If Raise_Event(on_stopped, Nothing) = gfAction.eReturnCode.Return_StopProcessingAll Then Exit For
					msDontCheckUntil = Now().AddSeconds(miCheckAgainAfter)
				End If
			Next
		End If

	End Sub

	Public Overrides Sub Stopping()
	End Sub

	Dim msProcessName As String
	Dim msDontCheckUntil As Date
	Dim miCheckAgainAfter As Integer

End Class

''' <summary>
''' Trigger that raises on_started for each matching process found once the back-off has lapsed. A
''' running application is therefore reported again on each such tick, not only when it first
''' appears.
''' </summary>
<Group("applications")> <Description("Fires when an application starts running")> Public Class application_starts : Inherits gfTrigger

	<Description("Raised when the application starts running.")> Public on_started As New gfEventClass("on_started")

	Public Function Start(<Description("The application name (as displayed in TaskManager's Processes list). May include wild cards.")> ByVal Application_Name As String,
	  <Units("seconds")> <Description("How often to check processes")> Optional ByVal Run_Every As Integer = 10,
	  <Units("seconds")> <Description("When the process has stopped, how long to wait before checking again")> Optional ByVal Check_Again_After As Integer = 5) As gfTrigger.eReturnCode

		Start = gfTrigger.eReturnCode.Started_OK
		Try
			msProcessName = ToCaseInsensitiveWildcard(Application_Name)
			If msProcessName.LastIndexOf(".") > -1 Then msProcessName = msProcessName.Substring(0, msProcessName.LastIndexOf("."))
			msDontCheckUntil = #12:00:00 AM#
			miCheckAgainAfter = Check_Again_After
			RunWhen = "EVERY " & Run_Every & "s"
			' The log line shows the converted pattern rather than the name as given.
			Raise_Message(String.Format("{0}: Checking for {1}", ClassName, msProcessName), egfMessageCodes.Information_Low)
		Catch ex As Exception
			Raise_Message(gfInterface.FormatError(ex), egfMessageCodes.Err)
		End Try

	End Function

	Public Overrides Sub OnTimer()

		If msDontCheckUntil < Now Then
			Dim oProcess As Process
			For Each oProcess In Process.GetProcesses
				If ProcessNameMatches(oProcess, msProcessName) Then
					' The back-off is set before raising the event, so it still applies when
					' the handler answers Return_StopProcessingAll.
					msDontCheckUntil = Now().AddSeconds(miCheckAgainAfter)
					If Raise_Event(on_started, Nothing) = gfAction.eReturnCode.Return_StopProcessingAll Then Exit For
				End If
			Next
		End If
	End Sub

	Public Overrides Sub Stopping()
	End Sub

	Private msProcessName As String
	Private msDontCheckUntil As Date
	Private miCheckAgainAfter As Integer

End Class

''' <summary>
''' Trigger that raises on_timed_out for each matching process that has run longer than
''' Maximum_Run_Time seconds. It has no back-off, so an over-age process is reported on every tick
''' until it ends or a handler answers Return_StopProcessingAll.
''' </summary>
<Group("applications")> <Description("Fires when an application has been running for too long")> Public Class application_timesout : Inherits gfTrigger

	<Description("Raised when the application has timed out")> Public on_timed_out As New gfEventClass("on_timed_out")

	Public Function Start(<Description("The application name (as displayed in Task Manager's Processes tab). May include wild cards.")> ByVal Application_Name As String, _
	  <Units("seconds")> <Description("The maximum time the application can run for.")> ByVal Maximum_Run_Time As Integer, _
	  <Units("seconds")> <Description("How often to check processes")> Optional ByVal Run_Every As Integer = 10) As gfTrigger.eReturnCode

		Start = gfTrigger.eReturnCode.Started_OK
		Try
			msProcessName = ToCaseInsensitiveWildcard(Application_Name)
			If msProcessName.LastIndexOf(".") > -1 Then msProcessName = msProcessName.Substring(0, msProcessName.LastIndexOf("."))
			RunWhen = "EVERY " & Run_Every & "s"
			miMaximum_Run_Time = Maximum_Run_Time
			Raise_Message(String.Format("{0}: Checking for {1} every {2} secs", ClassName, Application_Name, RunWhen), egfMessageCodes.Information_Low)
		Catch ex As Exception
			Raise_Message(gfInterface.FormatError(ex), egfMessageCodes.Err)
		End Try

	End Function

	Public Overrides Sub OnTimer()

		Dim oProcess As Process
		For Each oProcess In Process.GetProcesses
			If ProcessNameMatches(oProcess, msProcessName) Then
				' DateDiff counts the second boundaries crossed, so with Maximum_Run_Time 60 a
				' process started 61 s ago fires. An unreadable start time comes back as Now,
				' which gives 0, so such a process never fires unless the limit is negative.
				If DateDiff(DateInterval.Second, ProcessStartTime(oProcess), Now) > miMaximum_Run_Time Then
					If Raise_Event(on_timed_out, Nothing) = gfAction.eReturnCode.Return_StopProcessingAll Then Exit For
				End If
			End If
		Next

	End Sub

	Public Overrides Sub Stopping()
	End Sub

	Dim msProcessName As String
	Dim miMaximum_Run_Time As Integer

End Class

''' <summary>
''' Action that asks each chosen process to close through its main window and kills it if that fails
''' or takes too long, then returns Return_KeepProcessing. Any exception is reported and leaves the
''' result at Return_StopProcessingThis.
''' </summary>
<Group("applications")> <Description("Kill an application.  Try a 'gentle' close first.  If that doesn't work force the application to shut down.")> Public Class close_application : Inherits gfAction

	Public Function Execute(<Description("The name of the Application to kill.")> Optional ByVal Application_Name As String = "",
						 <Description("OR: The Process Id of the application.")> Optional ByVal Process_Id As Integer = 0,
						 <Units("seconds")> <Description("How long to wait for the application to close.")> Optional ByVal Wait_For As Integer = 10) As eReturnCode

		Execute = gfAction.eReturnCode.Return_StopProcessingThis
		Try
			Raise_Message(String.Format("{0} PROCESS {1}{2} WAIT FOR {3}secs", ClassName, Application_Name, Process_Id, Wait_For), egfMessageCodes.Information)
			Dim aoProcess() As Process
			' A non-zero Process_Id takes priority over Application_Name. GetProcessById
			' throws when no such process exists, and the catch turns that into
			' Return_StopProcessingThis. A name matching nothing gives an empty array and
			' succeeds without doing anything.
			If Process_Id <> 0 Then
				ReDim aoProcess(0)
				aoProcess(0) = Process.GetProcessById(Process_Id)
			Else
				' GetProcessesByName takes the bare name without an extension and applies no
				' wildcards, unlike the triggers' patterns.
				aoProcess = Process.GetProcessesByName(Application_Name)
			End If

			Dim luTimeout As System.DateTime
			Dim oProcess As Process
			For Each oProcess In aoProcess
				' Kill runs whenever CloseMainWindow returns False (no main window) or the
				' process has not exited within Wait_For seconds of the close.
				If Not oProcess.CloseMainWindow OrElse Not oProcess.WaitForExit(Wait_For * 1000) Then
					' After Kill, this polls every half second for up to Wait_For more seconds. If
					' the process still has not exited, the loop gives up without an error and
					' moves to the next process. With Wait_For 10, one process can take about 20
					' s: up to 10 s waiting after the close, then up to 10 s after the kill.
					luTimeout = Now.AddSeconds(Wait_For)
					oProcess.Kill()
					Do
						Thread.Sleep(500)
					Loop Until oProcess.HasExited = True Or Now > luTimeout

				End If
			Next
			Execute = gfAction.eReturnCode.Return_KeepProcessing

		Catch ex As System.Exception
			Raise_Error(gfInterface.FormatError(ex))
		End Try
	End Function

End Class
''' <summary>
''' Action that launches a program with the given arguments and working directory. It publishes the
''' new process id through new_process_id, or 0 when it waited for the program to finish.
''' </summary>
<Group("applications")> <Description("Start an application and store the Process ID")> Public Class start_application : Inherits gfAction

	<Description("ID of the process just started.")> Public new_process_id As New gfValueClass("new_process_id")

	Public Function Execute(<Description("Application Path + EXE")> ByVal Application As String, _
							<Description("Command line arguments")> ByVal Arguments As String, _
							<Description("Application's working directory")> Optional ByVal Working_Directory As String = "", _
							<Description("True if the action should wait for the application to finish")> Optional ByVal Wait_For_Finish As Boolean = False, _
							<Description("How long to wait for the application to finish")> <gfCore.Units("seconds")> Optional ByVal Wait_For_TimeOut As Integer = 10) As eReturnCode

		Execute = gfAction.eReturnCode.Return_StopProcessingThis
		Try
			Raise_Message(String.Format("{0} PROCESS {1} {2} IN {3}", ClassName, Application, Arguments, Working_Directory), egfMessageCodes.Information)
			Dim oStartInfo As New ProcessStartInfo
			oStartInfo.FileName = Application
			oStartInfo.Arguments = Arguments
			oStartInfo.WorkingDirectory = Working_Directory
			' Process.Start can return Nothing when no new process is created. oProcess.Id then
			' throws, and the catch reports an error.
			Dim oProcess As System.Diagnostics.Process = System.Diagnostics.Process.Start(oStartInfo)
			If Wait_For_Finish Then
				Dim liWaitMilliseconds As Integer = Wait_For_TimeOut
				' Converts seconds to milliseconds in Long and caps the result at
				' Integer.MaxValue: 10 gives 10000, while 3000000 would give 3000000000 and is cut
				' to 2147483647. Zero and negative values pass through unchanged, so 0 returns at
				' once and -1 waits without limit.
				If Wait_For_TimeOut > 0 Then liWaitMilliseconds = CInt(Math.Min(CLng(Wait_For_TimeOut) * 1000, Integer.MaxValue))
				oProcess.WaitForExit(liWaitMilliseconds)
				' After a wait, the id is published as 0 whether or not the program actually
				' finished within the timeout.
				Raise_SetValue(new_process_id, 0, False, False)
			Else
				Raise_SetValue(new_process_id, oProcess.Id, False, False)
			End If
			' Dispose frees only this Process object's handle; the started program keeps running.
			oProcess.Dispose()
			Execute = gfAction.eReturnCode.Return_KeepProcessing
		Catch ex As System.Exception
			Raise_Error(gfInterface.FormatError(ex))
		End Try

	End Function

End Class

''' <summary>
''' Helpers the triggers share so that a process ending mid-scan, or one whose details cannot be
''' read, does not abort OnTimer.
''' </summary>
Friend Module ProcessNames
	''' <summary>
	''' Whether the lower-cased process name is Like the pattern. A process that ended after it was
	''' listed matches nothing (Mono reads the name only when asked, and then throws).
	''' </summary>
	Function ProcessNameMatches(ByVal oProcess As Process, ByVal sPattern As String) As Boolean
		Try
			' Only the process name is lower-cased, so a pattern written in lower case matches the
			' name whatever its letter case.
			Return oProcess.ProcessName.ToLower Like sPattern
		Catch ex As InvalidOperationException
			Return False
		End Try
	End Function

	''' <summary>
	''' The process's start time, or Now where it cannot be read (a process of another account or an
	''' elevated one, or one that has ended), so that it does not time out.
	''' </summary>
	Function ProcessStartTime(ByVal oProcess As Process) As Date
		Try
			Return oProcess.StartTime
		Catch ex As ComponentModel.Win32Exception
			Return Now
		Catch ex As InvalidOperationException
			Return Now
		End Try
	End Function
End Module
