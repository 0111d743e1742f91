Imports SHDocVw
Imports mshtml ' Interop.mshtml.dll

''' <summary>
''' Sink for the older DWebBrowserEvents interface. Nothing in this class connects it to a
''' browser.
''' </summary>
Public Class IEEvents
    Implements DWebBrowserEvents


    'The above interface is a class interface afforded to container
    '       with the above implementing class.
    'Make sure requisite namespaces are imported to handle htmlDocument, etc.
    'Make sure the project is a Winforms project
    'Make an instance of this class. It will object-ize the ActiveX control
    '       that is hosted on the application
    'Write your methods associated with these events. Possibly handle the events as well
    '       through AddHandler

    'The class also provides a prototype for subscription to certain events used by the
    '  IE Browser Control
    Public Sub New()
        'constructor boilerplate
        MyBase.New()
    End Sub

    ''' <summary>
    ''' A modal message box appears on every navigation and blocks until dismissed. cancel is
    ''' left unchanged, so the navigation is not cancelled here.
    ''' </summary>
    Public Sub BeforeNavigate(ByVal url As String, ByVal flags As Integer, ByVal targetFrameName As String, ByRef postData As Object, ByVal headers As String, ByRef cancel As Boolean) Implements DWebBrowserEvents.BeforeNavigate
        MessageBox.Show("VB DWebBrowser::BeforeNavigate event fired!", "DWebBrowser Event")
    End Sub

    Public Sub FrameNewWindow(ByVal url As String, ByVal flags As Integer, ByVal targetFrameName As String, ByRef postData As Object, ByVal headers As String, ByRef processed As Boolean) Implements DWebBrowserEvents.FrameNewWindow
    End Sub

    ''' <summary>
    ''' These empty members exist because the interface requires every event to be implemented.
    ''' </summary>
    Public Sub DownloadComplete() Implements DWebBrowserEvents.DownloadComplete
    End Sub

    Public Sub WindowMove() Implements DWebBrowserEvents.WindowMove
    End Sub

    Public Sub DownloadBegin() Implements DWebBrowserEvents.DownloadBegin
    End Sub

    Public Sub WindowResize() Implements DWebBrowserEvents.WindowResize
    End Sub

    Public Sub CommandStateChange(ByVal command As Integer, ByVal enable As Boolean) Implements DWebBrowserEvents.CommandStateChange
    End Sub

    Public Sub WindowActivate() Implements DWebBrowserEvents.WindowActivate
        ' A modal message box appears each time the window is activated.
        MessageBox.Show("DWebBrowser::WindowActivate event fired!", "DWebBrowser Event")
    End Sub

    Public Sub ProgressChange(ByVal Progress As Integer, ByVal ProgressMax As Integer) Implements DWebBrowserEvents.ProgressChange
    End Sub

    Public Sub StatusTextChange(ByVal text As String) Implements DWebBrowserEvents.StatusTextChange
    End Sub

    Public Sub TitleChange(ByVal text As String) Implements DWebBrowserEvents.TitleChange
    End Sub

    Public Sub FrameBeforeNavigate(ByVal url As String, ByVal flags As Integer, ByVal targetFrameName As String, ByRef postData As Object, ByVal headers As String, ByRef cancel As Boolean) Implements DWebBrowserEvents.FrameBeforeNavigate
    End Sub

    Public Sub FrameNavigateComplete(ByVal url As String) Implements DWebBrowserEvents.FrameNavigateComplete
    End Sub

    Public Sub Quit(ByRef Cancel As Boolean) Implements DWebBrowserEvents.Quit

    End Sub

    Public Sub PropertyChange(ByVal myProperty As String) Implements DWebBrowserEvents.PropertyChange
    End Sub

    Public Sub NewWindow(ByVal url As String, ByVal flags As Integer, ByVal targetFrameName As String, ByRef postData As Object, ByVal headers As String, ByRef processed As Boolean) Implements DWebBrowserEvents.NewWindow

    End Sub

    Public Sub NavigateComplete(ByVal url As String) Implements DWebBrowserEvents.NavigateComplete
    End Sub


End Class
