' Declares two enums of Win32 window style bits: the WS_ values for ordinary styles and the WS_EX_
' values for extended styles, meant to be combined with Or. Only the extended set carries the
' Flags attribute, so only its combined values print as lists of names.
Namespace vbAccelerator.Components.Win32

    Public Enum WindowStyleFlags As Long
        ''' <summary>
        ''' Zero means no style bits at all, so Or-ing it into a combination changes nothing.
        ''' </summary>
        WS_OVERLAPPED = &H0
        WS_POPUP = &H80000000
        WS_CHILD = &H40000000
        WS_MINIMIZE = &H20000000
        WS_VISIBLE = &H10000000
        WS_DISABLED = &H8000000
        WS_CLIPSIBLINGS = &H4000000
        WS_CLIPCHILDREN = &H2000000
        WS_MAXIMIZE = &H1000000
        WS_BORDER = &H800000
        WS_DLGFRAME = &H400000
        WS_VSCROLL = &H200000
        WS_HSCROLL = &H100000
        WS_SYSMENU = &H80000
        WS_THICKFRAME = &H40000
        WS_GROUP = &H20000
        WS_TABSTOP = &H10000
        ''' <summary>
        ''' In Win32 these share bits with WS_GROUP and WS_TABSTOP. The meaning depends on the
        ''' window: minimize and maximize boxes on top-level windows, and grouping and tab stops on
        ''' dialog controls.
        ''' </summary>
        WS_MINIMIZEBOX = &H20000
        WS_MAXIMIZEBOX = &H10000
    End Enum


    <Flags()> _
Public Enum ExtendedWindowStyleFlags As Integer
        WS_EX_DLGMODALFRAME = &H1
        WS_EX_NOPARENTNOTIFY = &H4
        WS_EX_TOPMOST = &H8
        WS_EX_ACCEPTFILES = &H10
        WS_EX_TRANSPARENT = &H20
        WS_EX_MDICHILD = &H40
        WS_EX_TOOLWINDOW = &H80
        WS_EX_WINDOWEDGE = &H100
        WS_EX_CLIENTEDGE = &H200
        WS_EX_CONTEXTHELP = &H400
        WS_EX_RIGHT = &H1000
        ''' <summary>
        ''' The zero-valued members name the default side of a pair such as WS_EX_RIGHT, and testing
        ''' for them with And always yields zero.
        ''' </summary>
        WS_EX_LEFT = &H0
        WS_EX_RTLREADING = &H2000
        WS_EX_LTRREADING = &H0
        WS_EX_LEFTSCROLLBAR = &H4000
        WS_EX_RIGHTSCROLLBAR = &H0
        WS_EX_CONTROLPARENT = &H10000
        WS_EX_STATICEDGE = &H20000
        WS_EX_APPWINDOW = &H40000
        WS_EX_LAYERED = &H80000
        WS_EX_NOINHERITLAYOUT = &H100000
        WS_EX_LAYOUTRTL = &H400000
        WS_EX_COMPOSITED = &H2000000
        WS_EX_NOACTIVATE = &H8000000
    End Enum


End Namespace
