' Stand-in for the Internet Explorer browser control's interop types (SHDocVw and mshtml), which
' cannot be had here. Written for this project from the designer's calls (ClientSettingsHandler.vb,
' IEEvents.vb, IEEvents2.vb): the event interfaces its sinks implement, the browser and document
' interfaces it reads, and a connection point that keeps the advised sinks. The control itself
' and its document are in Browser.vb.
Imports System.Runtime.InteropServices

Namespace Global.SHDocVw

    <Guid("34A715A0-6587-11D0-924A-0020AFC7AC4D")>
    Public Interface DWebBrowserEvents2
        Sub BeforeNavigate2(ByVal pDisp As Object, ByRef URL As Object, ByRef Flags As Object, ByRef TargetFrameName As Object, ByRef PostData As Object, ByRef Headers As Object, ByRef Cancel As Boolean)
        Sub TitleChange(ByVal Text As String)
        Sub ClientToHostWindow(ByRef CX As Integer, ByRef CY As Integer)
        Sub CommandStateChange(ByVal Command As Integer, ByVal Enable As Boolean)
        Sub DocumentComplete(ByVal pDisp As Object, ByRef URL As Object)
        Sub DownloadBegin()
        Sub DownloadComplete()
        Sub FileDownload(ByRef Cancel As Boolean)
        Sub NavigateComplete2(ByVal pDisp As Object, ByRef URL As Object)
        Sub NavigateError(ByVal pDisp As Object, ByRef URL As Object, ByRef Frame As Object, ByRef StatusCode As Object, ByRef Cancel As Boolean)
        Sub NewWindow2(ByRef ppDisp As Object, ByRef Cancel As Boolean)
        Sub OnFullScreen(ByVal FullScreen As Boolean)
        Sub OnMenuBar(ByVal MenuBar As Boolean)
        Sub OnQuit()
        Sub OnStatusBar(ByVal StatusBar As Boolean)
        Sub OnTheaterMode(ByVal TheaterMode As Boolean)
        Sub OnToolBar(ByVal ToolBar As Boolean)
        Sub OnVisible(ByVal Visible As Boolean)
        Sub PrintTemplateInstantiation(ByVal pDisp As Object)
        Sub PrintTemplateTeardown(ByVal pDisp As Object)
        Sub PrivacyImpactedStateChange(ByVal bImpacted As Boolean)
        Sub ProgressChange(ByVal Progress As Integer, ByVal ProgressMax As Integer)
        Sub PropertyChange(ByVal szProperty As String)
        Sub SetSecureLockIcon(ByVal SecureLockIcon As Integer)
        Sub StatusTextChange(ByVal Text As String)
        Sub UpdatePageStatus(ByVal pDisp As Object, ByRef nPage As Object, ByRef fDone As Object)
        Sub WindowClosing(ByVal IsChildWindow As Boolean, ByRef Cancel As Boolean)
        Sub WindowSetHeight(ByVal Height As Integer)
        Sub WindowSetLeft(ByVal Left As Integer)
        Sub WindowSetResizable(ByVal Resizable As Boolean)
        Sub WindowSetTop(ByVal Top As Integer)
        Sub WindowSetWidth(ByVal Width As Integer)
        Sub NewWindow3(ByRef ppDisp As Object, ByRef Cancel As Boolean, ByVal dwFlags As UInteger, ByVal bstrUrlContext As String, ByVal bstrUrl As String)
    End Interface

    <Guid("EAB22AC2-30C1-11CF-A7EB-0000C05BAE0B")>
    Public Interface DWebBrowserEvents
        Sub BeforeNavigate(ByVal url As String, ByVal flags As Integer, ByVal targetFrameName As String, ByRef postData As Object, ByVal headers As String, ByRef cancel As Boolean)
        Sub FrameNewWindow(ByVal url As String, ByVal flags As Integer, ByVal targetFrameName As String, ByRef postData As Object, ByVal headers As String, ByRef processed As Boolean)
        Sub DownloadComplete()
        Sub WindowMove()
        Sub DownloadBegin()
        Sub WindowResize()
        Sub CommandStateChange(ByVal command As Integer, ByVal enable As Boolean)
        Sub WindowActivate()
        Sub ProgressChange(ByVal Progress As Integer, ByVal ProgressMax As Integer)
        Sub StatusTextChange(ByVal text As String)
        Sub TitleChange(ByVal text As String)
        Sub FrameBeforeNavigate(ByVal url As String, ByVal flags As Integer, ByVal targetFrameName As String, ByRef postData As Object, ByVal headers As String, ByRef cancel As Boolean)
        Sub FrameNavigateComplete(ByVal url As String)
        Sub Quit(ByRef Cancel As Boolean)
        Sub PropertyChange(ByVal myProperty As String)
        Sub NewWindow(ByVal url As String, ByVal flags As Integer, ByVal targetFrameName As String, ByRef postData As Object, ByVal headers As String, ByRef processed As Boolean)
        Sub NavigateComplete(ByVal url As String)
    End Interface

    ''' <summary>
    ''' The real IWebBrowser2 has many more members, such as Navigate2, Busy and LocationURL; this
    ''' stub declares only Document.
    ''' </summary>
    Public Interface IWebBrowser2
        ReadOnly Property Document As Object
    End Interface

End Namespace

Namespace Global.mshtml

    ''' <summary>
    ''' Empty here, whereas the real IHTMLEventObj exposes members such as srcElement, type and
    ''' returnValue.
    ''' </summary>
    Public Interface IHTMLEventObj
    End Interface

    <Guid("3050F613-98B5-11CF-BB82-00AA00BDCE0B")>
    Public Interface HTMLDocumentEvents2
        Sub onactivate(ByVal pEvtObj As IHTMLEventObj)
        Sub onafterupdate(ByVal pEvtObj As IHTMLEventObj)
        Function onbeforeactivate(ByVal pEvtObj As IHTMLEventObj) As Boolean
        Function onbeforedeactivate(ByVal pEvtObj As IHTMLEventObj) As Boolean
        Sub onbeforeeditfocus(ByVal pEvtObj As IHTMLEventObj)
        Function onbeforeupdate(ByVal pEvtObj As IHTMLEventObj) As Boolean
        Sub oncellchange(ByVal pEvtObj As IHTMLEventObj)
        Function onclick(ByVal pEvtObj As IHTMLEventObj) As Boolean
        Function oncontextmenu(ByVal pEvtObj As IHTMLEventObj) As Boolean
        Function oncontrolselect(ByVal pEvtObj As IHTMLEventObj) As Boolean
        Sub ondataavailable(ByVal pEvtObj As IHTMLEventObj)
        Sub ondatasetchanged(ByVal pEvtObj As IHTMLEventObj)
        Sub ondatasetcomplete(ByVal pEvtObj As IHTMLEventObj)
        Function ondblclick(ByVal pEvtObj As IHTMLEventObj) As Boolean
        Sub ondeactivate(ByVal pEvtObj As IHTMLEventObj)
        Function ondragstart(ByVal pEvtObj As IHTMLEventObj) As Boolean
        Function onerrorupdate(ByVal pEvtObj As IHTMLEventObj) As Boolean
        Sub onfocusin(ByVal pEvtObj As IHTMLEventObj)
        Sub onfocusout(ByVal pEvtObj As IHTMLEventObj)
        Function onhelp(ByVal pEvtObj As IHTMLEventObj) As Boolean
        Sub onkeydown(ByVal pEvtObj As IHTMLEventObj)
        Function onkeypress(ByVal pEvtObj As IHTMLEventObj) As Boolean
        Sub onkeyup(ByVal pEvtObj As IHTMLEventObj)
        Sub onmousedown(ByVal pEvtObj As IHTMLEventObj)
        Sub onmousemove(ByVal pEvtObj As IHTMLEventObj)
        Sub onmouseout(ByVal pEvtObj As IHTMLEventObj)
        Sub onmouseover(ByVal pEvtObj As IHTMLEventObj)
        Sub onmouseup(ByVal pEvtObj As IHTMLEventObj)
        Function onmousewheel(ByVal pEvtObj As IHTMLEventObj) As Boolean
        Sub onpropertychange(ByVal pEvtObj As IHTMLEventObj)
        Sub onreadystatechange(ByVal pEvtObj As IHTMLEventObj)
        Sub onrowenter(ByVal pEvtObj As IHTMLEventObj)
        Function onrowexit(ByVal pEvtObj As IHTMLEventObj) As Boolean
        Sub onrowsdelete(ByVal pEvtObj As IHTMLEventObj)
        Sub onrowsinserted(ByVal pEvtObj As IHTMLEventObj)
        Sub onselectionchange(ByVal pEvtObj As IHTMLEventObj)
        Function onselectstart(ByVal pEvtObj As IHTMLEventObj) As Boolean
        Function onstop(ByVal pEvtObj As IHTMLEventObj) As Boolean
    End Interface

    ''' <summary>
    ''' Empty here, whereas the real HTMLDocumentEvents2_Event declares an event for each method of
    ''' HTMLDocumentEvents2.
    ''' </summary>
    Public Interface HTMLDocumentEvents2_Event
    End Interface

End Namespace

Namespace Global.Stubs

    ''' <summary>
    ''' Keeps the sinks advised for one event interface and hands them to the object that raises
    ''' the events.
    ''' </summary>
    Public Class ConnectionPoint
        Implements UCOMIConnectionPointContainer, UCOMIConnectionPoint

        Private ReadOnly mtEvents As Type
        Private ReadOnly mSinks As New Dictionary(Of Integer, Object)
        Private miNextCookie As Integer = 1

        Public Sub New(ByVal tEvents As Type)
            mtEvents = tEvents
        End Sub

        ''' <summary>The advised sinks of the event interface.</summary>
        Public Function Sinks(Of T)() As List(Of T)
            Return mSinks.Values.OfType(Of T).ToList()
        End Function

        Public Sub FindConnectionPoint(ByRef riid As Guid, ByRef ppCP As UCOMIConnectionPoint) Implements UCOMIConnectionPointContainer.FindConnectionPoint
            If riid <> mtEvents.GUID Then Throw New COMException("No such connection point.", &H80040200)
            ppCP = Me
        End Sub

        Public Sub EnumConnectionPoints(ByRef ppEnum As UCOMIEnumConnectionPoints) Implements UCOMIConnectionPointContainer.EnumConnectionPoints
            ' Throws here, whereas a real connection point container hands back an enumerator of
            ' its connection points.
            Throw New NotSupportedException()
        End Sub

        Public Sub Advise(ByVal pUnkSink As Object, ByRef pdwCookie As Integer) Implements UCOMIConnectionPoint.Advise
            ' A sink of the wrong type throws InvalidCastException here; a real connection point
            ' fails with CONNECT_E_CANNOTCONNECT, which reaches .NET as a COMException.
            If Not mtEvents.IsInstanceOfType(pUnkSink) Then Throw New InvalidCastException("The sink does not implement " & mtEvents.Name & ".")
            pdwCookie = miNextCookie
            mSinks.Add(pdwCookie, pUnkSink)
            miNextCookie += 1
        End Sub

        Public Sub Unadvise(ByVal dwCookie As Integer) Implements UCOMIConnectionPoint.Unadvise
            ' An unknown cookie is silently ignored here, while a real connection point fails with
            ' CONNECT_E_NOCONNECTION.
            mSinks.Remove(dwCookie)
        End Sub

        Public Sub GetConnectionInterface(ByRef pIID As Guid) Implements UCOMIConnectionPoint.GetConnectionInterface
            pIID = mtEvents.GUID
        End Sub

        ''' <summary>
        ''' Hands back this object rather than the document or browser that handed out the point,
        ''' unlike a real connection point, which returns its owning container.
        ''' </summary>
        Public Sub GetConnectionPointContainer(ByRef ppCPC As UCOMIConnectionPointContainer) Implements UCOMIConnectionPoint.GetConnectionPointContainer
            ppCPC = Me
        End Sub

        Public Sub EnumConnections(ByRef ppEnum As UCOMIEnumConnections) Implements UCOMIConnectionPoint.EnumConnections
            Throw New NotSupportedException()
        End Sub

    End Class

End Namespace
