' Searches every running process whose name matches a pattern for top-level windows whose caption
' and class match wildcard patterns, and can also gather the text of matching child windows or of
' the owner or main window's children. Find walks the processes and their threads. The native
' enumeration callbacks read the current process, thread, search pattern and text buffer from
' instance fields, which Find and _EnumThreadWindowsProc set just before each enumeration, so the
' callbacks only work when reached through Find. Each hit comes back as a found_window value in an
' ArrayList.
Imports System.Diagnostics
''' <summary>
''' Record of one matched window. Init takes the process id second and the window text before the
''' caption, which differs from the field order, so positional callers must follow the parameter
''' list.
''' </summary>
Public Structure found_window

    Public mipWindowHandle As IntPtr
    Public msWindowCaption As String
    Public msWindowClass As String
    Public msWindowText As String
    Public msParentWindowText As String
    Public miProcessId As Integer
    Public Sub Init(ByVal ipWindowHandle As IntPtr, ByVal iProcessId As Integer, ByVal sWindowText As String, ByVal sWindowCaption As String, ByVal sWindowClass As String, ByVal sParentWindowText As String)
        mipWindowHandle = ipWindowHandle
        msWindowText = sWindowText
        msWindowCaption = sWindowCaption
        msWindowClass = sWindowClass
        msParentWindowText = sParentWindowText
        miProcessId = iProcessId
    End Sub
End Structure
Public Class FindWindows
    Private msProcessName As String
    Private msWindowCaption As String
    Private msWindowClass As String
    Private msWindowText As String
    Private msParentWindowText As String
    Private msDontCheckUntil As DateTime
    Private miCheckAgainAfter As Integer
    Private msTextDelimiter As String
    Private muFoundWindows As ArrayList
    Private msbWindowTextEnum As Text.StringBuilder
    Private msSearchWindowText As String
    Private moProcessThread As ProcessThread
    Private moParentCandidate As IntPtr
    Private moCurrentHwnd As IntPtr
    Private moCurrentProcess As Process
    Const MAX_CLASSNAME As Integer = 256
    Public Sub New(ByVal Application_Name As String, Optional ByVal Window_Caption As String = "", Optional ByVal Window_Class As String = "", Optional ByVal Window_Text As String = "", Optional ByVal Parent_Window_Text As String = "", Optional ByVal Text_Delimiter As String = " ")
        msProcessName = gfInterface.Utils.ToCaseInsensitiveWildcard(Application_Name)
        ' Whatever follows the last dot of the converted pattern is dropped, so a name given as
        ' something.exe is compared without its extension, the way Process.ProcessName reports
        ' names.
        If msProcessName.LastIndexOf(".") > -1 Then msProcessName = msProcessName.Substring(0, msProcessName.LastIndexOf("."))
        msWindowCaption = gfInterface.Utils.ToCaseInsensitiveWildcard(Window_Caption)
        msWindowClass = gfInterface.Utils.ToCaseInsensitiveWildcard(Window_Class)
        ' The text patterns are only lowercased, not converted, and are later compared with Like
        ' against lowercased window text. Without wildcards they must equal the whole text, so a
        ' pattern such as *ok* is needed to match part of a text.
        msWindowText = Window_Text.ToLower
        msParentWindowText = Parent_Window_Text.ToLower
        msTextDelimiter = Text_Delimiter
        msDontCheckUntil = New DateTime(0)

    End Sub
    Public Function Find() As ArrayList

        ' A fresh list is made on each call, so results from an earlier Find are not carried over.
        muFoundWindows = New ArrayList
        ' The delegate is held in a local for the whole loop so it stays referenced while native
        ' code calls it.
        Dim ocb As NativeWIN32.EnumThreadProc = AddressOf _EnumThreadWindowsProc
        Dim oProcess As Process
        Dim poProcesses() As Process = Process.GetProcesses()
        For Each oProcess In poProcesses
            Trace.WriteLine("PROCESS:" & oProcess.ProcessName)
            If ProcessNameMatches(oProcess, msProcessName) Then
                ' The callbacks read the process and thread from these fields, so they must be set
                ' before EnumThreadWindows runs.
                moCurrentProcess = oProcess
                Dim oProcessThread As ProcessThread
                For Each oProcessThread In oProcess.Threads
                    moProcessThread = oProcessThread
                    Try
                        Trace.WriteLine(" Thread:" & oProcessThread.StartTime & " " & oProcessThread.Id)
                    Catch ex As ComponentModel.Win32Exception
                        ' Another account's or an elevated process gives no start time.
                    Catch ex As InvalidOperationException
                        ' Nor does a thread that has ended.
                    End Try

                    ' Calls _EnumThreadWindowsProc once for each top-level window that belongs to
                    ' this thread.
                    NativeWIN32.EnumThreadWindows(oProcessThread.Id, ocb, IntPtr.Zero)

                Next
            End If
        Next
        ocb = Nothing

        Find = muFoundWindows
    End Function
    Function _EnumThreadWindowsProc(ByVal hwnd As IntPtr, ByVal lParam As IntPtr) As Boolean
        Dim ocb As NativeWIN32.EnumWindowsProc = AddressOf _EnumWindowsProc
        Dim MostLikelyMainWindow As IntPtr
        Dim sClassName As New Text.StringBuilder(MAX_CLASSNAME)
        Dim bSearchingForText As Boolean
        bSearchingForText = (msWindowText & msParentWindowText).Length > 0
        Dim sParentWindowText As String
        Dim sWindowText As String
        Dim sWindowTitle As String = NativeWIN32.GetWindowText(hwnd)
        Dim foundWindow As found_window
        Trace.WriteLine(" Window:" & sWindowTitle)
        NativeWIN32.GetClassName(hwnd.ToInt32, sClassName, MAX_CLASSNAME)


        ' Both values are lowercased before being compared with the patterns built in the
        ' constructor.
        If sWindowTitle.ToString.ToLower Like msWindowCaption AndAlso sClassName.ToString.ToLower Like msWindowClass Then
            sWindowText = ""
            If msWindowText.Length > 0 Then
                ' _EnumWindowsProc appends every descendant whose text matches msSearchWindowText,
                ' so the buffer and pattern must be reset before each enumeration. For example,
                ' pattern *ok* with children OK and Cancel and a space delimiter gives "OK ".
                msbWindowTextEnum = New Text.StringBuilder
                msSearchWindowText = msWindowText
                NativeWIN32.EnumChildWindows(hwnd, ocb, 0)
                sWindowText = msbWindowTextEnum.ToString
            End If
            sParentWindowText = ""
            If msParentWindowText.Length > 0 Then
                msbWindowTextEnum = New Text.StringBuilder
                msSearchWindowText = msParentWindowText
                ' The owner window is preferred. Without one, another visible non-popup window of
                ' the same thread is tried, and with neither the parent text stays empty.
                MostLikelyMainWindow = NativeWIN32.GetWindow(hwnd, NativeWIN32.GW_OWNER)
                If MostLikelyMainWindow.Equals(IntPtr.Zero) Then
                    MostLikelyMainWindow = GetMostLikelyMainWindow(hwnd)
                End If
                If Not (MostLikelyMainWindow.Equals(IntPtr.Zero)) Then
                    NativeWIN32.EnumChildWindows(MostLikelyMainWindow, ocb, 1)
                End If
                sParentWindowText = msbWindowTextEnum.ToString
            End If


            ' With no text patterns, every caption and class match is kept. Otherwise at least one
            ' collected text must be non-empty.
            If Not bSearchingForText Or sWindowText.Length > 0 Or sParentWindowText.Length > 0 Then
                foundWindow.Init(hwnd, moCurrentProcess.Id, sWindowText, sWindowTitle.ToString, sClassName.ToString, sParentWindowText)
                ' Adding boxes a copy of the structure into the list.
                muFoundWindows.Add(foundWindow)
            End If
        End If
        ocb = Nothing
        ' Returning True lets the thread enumeration go on to the next window.
        Return True


    End Function

    Function _EnumWindowsProc(ByVal hwnd As IntPtr, ByVal lParam As Integer) As Integer
        Dim Buffer As String = NativeWIN32.GetWindowText(hwnd)

        ' Matching uses the lowercased text, but the original text is appended, each followed by
        ' the delimiter, so a non-empty result ends with one delimiter.
        If Buffer.ToLower Like msSearchWindowText Then
            msbWindowTextEnum.Append(Buffer)
            msbWindowTextEnum.Append(msTextDelimiter)
        End If
        ' A non-zero return keeps EnumChildWindows going through all descendants.
        Return -1
    End Function
    ''' <summary>
    ''' Runs a nested enumeration over the windows of the thread now being searched. It returns the
    ''' last visible non-popup window other than hwnd, or IntPtr.Zero if there is none.
    ''' </summary>
    Private Function GetMostLikelyMainWindow(ByVal hwnd As IntPtr) As IntPtr
        moParentCandidate = IntPtr.Zero
        moCurrentHwnd = hwnd
        Dim oEnumCallBack As NativeWIN32.EnumThreadProc = AddressOf _EnumLookForMainWindow
        NativeWIN32.EnumThreadWindows(moProcessThread.Id, oEnumCallBack, IntPtr.Zero)
        Return moParentCandidate
    End Function
    Function _EnumLookForMainWindow(ByVal hwnd As IntPtr, ByVal lParam As IntPtr) As Boolean
        If Not moCurrentHwnd.Equals(hwnd) Then
            Dim iStyle As Integer
            Dim sWindowTitle As String = NativeWIN32.GetWindowText(hwnd)
            Trace.WriteLine("WINDOW :" & sWindowTitle)

            iStyle = NativeWIN32.GetWindowLong(hwnd, NativeWIN32.GWL_STYLE)
            If Not gfInterface.Utils.TestFlag(iStyle, NativeWIN32.WS_POPUP) And gfInterface.Utils.TestFlag(iStyle, NativeWIN32.WS_VISIBLE) Then
                Trace.WriteLine("Candidate")
                ' Later candidates overwrite earlier ones, so the last qualifying window in
                ' enumeration order wins.
                moParentCandidate = hwnd
            End If
        End If
        Return True
    End Function

End Class
