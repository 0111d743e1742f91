Imports SHDocVw
Imports System.Runtime.InteropServices
Imports mshtml 'IHTMLButtonElement
Imports System.Web.UI
Imports gfInterface.gfComInterface
Imports System.Text

''' <summary>
''' COM event sink for the browser control. It is connected through a connection point in the
''' constructor, and it turns form posts and title changes into FormSubmit, FormFeedBack and
''' FormError events.
''' </summary>
Public Class IEEvents2
    Implements DWebBrowserEvents2
    'The above interface is a class interface afforded to container
    '       with the above implementing class.
    'Make sure requisite namespaces are imported to handle htmlDocument, etc.
    'Make sure the project is a Winforms project
    'Make an instance of this class. It will object-ize the ActiveX control
    '       that is hosted on the application

    'The class also provides a prototype for subscription to certain events used by the
    '  IE Browser Control


    'For getting the event from IE
    Public Event FormSubmit(ByRef htAllSubmission As Hashtable)
    Public Event FormFeedBack(ByRef oMessage As SettingsGroupMessage)
    Public Event FormError()


    Dim icp As UCOMIConnectionPoint
    ''' <summary>
    ''' Holds the value returned by Advise and stays -1 until the constructor has connected.
    ''' </summary>
    Dim cookie As Integer = -1
    Private m_ie As AxSHDocVw.AxWebBrowser
    Public fm As frmToolProperties
    Private mbEventSetup As Boolean = False

    'Takes an object of the Web Browser control and cooks it to be included in
    'the List of IUnknown objects in the form
    Public Sub New(ByRef ie As AxSHDocVw.AxWebBrowser)
        'Set up this object
        m_ie = ie
        Dim cpc As UCOMIConnectionPointContainer

        ' GetOcx returns the underlying ActiveX object, which is used here as its connection
        ' point container.
        cpc = ie.GetOcx()
        Dim iid As Guid = GetType(DWebBrowserEvents2).GUID
        'find the connection point for the browser
        cpc.FindConnectionPoint(iid, icp)
        ' Passing Me through the event interface makes the browser call this class's methods.
        Dim objdwe As DWebBrowserEvents2 = Me
        'establsih an advisory (container - Browser control) conenction between this object and the web browser control so that events can be raise in the former
        icp.Advise(objdwe, cookie)
        'Show or Hide the web browser control
        ie.Visible = True
    End Sub

    Public Sub BeforeNavigate2(ByVal pDisp As Object, ByRef URL As Object, ByRef Flags As Object, ByRef TargetFrameName As Object, ByRef PostData As Object, ByRef Headers As Object, ByRef Cancel As Boolean) Implements DWebBrowserEvents2.BeforeNavigate2
        Dim htAllSubmission As New Hashtable
        Dim oGroupMessage As SettingsGroupMessage
        Dim oItem As SettingsGroupMessage
        Dim sParameters() As String
        Dim sPostBody As String
        Dim strParameter As String


        'Get the feedback and do nothing more
        Try
            'We need to transmit the information to the interpreter.
            'Intercept to present to the interpreter
            If Not URL = "about:blank" Then
                ' Every navigation other than about:blank is cancelled, so the page never
                ' leaves and form posts reach the host as events instead. Cancel is set before
                ' parsing, so it also holds if parsing throws.
                Cancel = True
            End If

            'The following code produces an AllSubmission: A hashtable of the elements
            ' that will become part of an array (Arraylist, flexarray) in the interpreter.
            If TypeOf URL Is String Then
                ' Only URLs containing "submit" carry form data to decode.
                If InStr(CStr(URL), "submit") > 0 Then
                    If TypeOf PostData Is System.Array Then
                        sPostBody = Encoding.UTF8.GetString(PostData)
                        ' The last character of the decoded body is dropped before splitting
                        ' on "&". An empty body makes Substring throw, which ends in the Catch
                        ' below.
                        sPostBody = sPostBody.Substring(0, sPostBody.Length - 1)
                        sParameters = sPostBody.Split("&")
                        For Each strParameter In sParameters
                            oItem = ClientSettingsHandler.DecodeFormSubmitLine(strParameter)
                            If oItem IsNot Nothing Then
                                ' Items are grouped by HandlerGroup. The first item for a
                                ' group becomes the table entry, and later items are added to
                                ' it.
                                If htAllSubmission.Contains(oItem.HandlerGroup) Then
                                    oGroupMessage = htAllSubmission.Item(oItem.HandlerGroup)
                                    oGroupMessage.Add(oItem)
                                Else
                                    htAllSubmission.Add(oItem.HandlerGroup, oItem)
                                End If
                            End If
                        Next

                        ' Handlers run inside this browser callback, before the cancelled
                        ' navigation returns to the control.
                        RaiseEvent FormSubmit(htAllSubmission)
                        Cancel = True
                    End If
                End If
            End If
        Catch ex As Exception
            ' On any failure the error is shown, navigation stays cancelled and FormError
            ' tells the host.
            ui.PresentError(ex, "")
            Cancel = True
            RaiseEvent FormError()
        End Try
    End Sub

    ''' <summary>
    ''' Only titles whose first character is "%" are decoded as feedback. An empty title is none.
    ''' </summary>
    Public Sub TitleChange(ByVal Text As String) Implements DWebBrowserEvents2.TitleChange
        'Use the title to set up feed back
        ' so use a tagging system

        If Text <> "" AndAlso Text(0) = cmdChar Then
            'We have feedback
            RaiseEvent FormFeedBack(ClientSettingsHandler.DecodeFormSubmitLine(Text))
        End If
    End Sub

    ''' <summary>
    ''' These empty members exist because the interface requires every event to be implemented.
    ''' </summary>
    Public Sub ClientToHostWindow(ByRef CX As Integer, ByRef CY As Integer) Implements DWebBrowserEvents2.ClientToHostWindow
    End Sub

    Public Sub CommandStateChange(ByVal Command As Integer, ByVal Enable As Boolean) Implements DWebBrowserEvents2.CommandStateChange
    End Sub


    ''' <summary>
    ''' This fires for each completed document, frames included. Each one gets its own
    ''' IEHTMLDocumentEvents sink, and its cookie is written to the shared
    ''' frmToolProperties.dwCookie2, replacing the previous one.
    ''' </summary>
    Public Sub DocumentComplete(ByVal pDisp As Object, ByRef URL As Object) Implements DWebBrowserEvents2.DocumentComplete
        Try
            Dim doc As HTMLDocument
            doc = CType(pDisp, IWebBrowser2).Document
            Dim icpc As UCOMIConnectionPointContainer
            icpc = doc
            Dim iid As Guid
            iid = GetType(HTMLDocumentEvents2).GUID
            Dim icp As UCOMIConnectionPoint
            icpc.FindConnectionPoint(iid, icp)
            Dim objhtmldeve As IEHTMLDocumentEvents
            objhtmldeve = New IEHTMLDocumentEvents
            'perform the advisory connection
            icp.Advise(objhtmldeve, frmToolProperties.dwCookie2)
            Dim docEvents As HTMLDocumentEvents2_Event
            docEvents = CType(doc, HTMLDocumentEvents2_Event)
            ' The flag is set only after Advise has returned without an exception.
            mbEventSetup = True
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Private Function ClickEventHandler(ByVal e As IHTMLEventObj) As Boolean
        Return False
    End Function

    Private Sub MouseOverEventHandler(ByVal e As IHTMLEventObj)
    End Sub

    Public Sub DownloadBegin() Implements DWebBrowserEvents2.DownloadBegin
    End Sub

    Public Sub DownloadComplete() Implements DWebBrowserEvents2.DownloadComplete
    End Sub

    Public Sub FileDownload(ByRef Cancel As Boolean) Implements DWebBrowserEvents2.FileDownload
    End Sub

    Public Sub NavigateComplete2(ByVal pDisp As Object, ByRef URL As Object) Implements DWebBrowserEvents2.NavigateComplete2
    End Sub

    Public Sub NavigateError(ByVal pDisp As Object, ByRef URL As Object, ByRef Frame As Object, ByRef StatusCode As Object, ByRef Cancel As Boolean) Implements DWebBrowserEvents2.NavigateError
    End Sub

    Public Sub NewWindow2(ByRef ppDisp As Object, ByRef Cancel As Boolean) Implements DWebBrowserEvents2.NewWindow2
    End Sub

    Public Sub OnFullScreen(ByVal FullScreen As Boolean) Implements DWebBrowserEvents2.OnFullScreen
    End Sub

    Public Sub OnMenuBar(ByVal MenuBar As Boolean) Implements DWebBrowserEvents2.OnMenuBar
    End Sub

    Public Sub OnQuit() Implements DWebBrowserEvents2.OnQuit
    End Sub

    Public Sub OnStatusBar(ByVal StatusBar As Boolean) Implements DWebBrowserEvents2.OnStatusBar
    End Sub

    Public Sub OnTheaterMode(ByVal TheaterMode As Boolean) Implements DWebBrowserEvents2.OnTheaterMode
    End Sub

    Public Sub OnToolBar(ByVal ToolBar As Boolean) Implements DWebBrowserEvents2.OnToolBar
    End Sub

    Public Sub OnVisible(ByVal Visible As Boolean) Implements DWebBrowserEvents2.OnVisible
    End Sub

    Public Sub PrintTemplateInstantiation(ByVal pDisp As Object) Implements DWebBrowserEvents2.PrintTemplateInstantiation
    End Sub

    Public Sub PrintTemplateTeardown(ByVal pDisp As Object) Implements DWebBrowserEvents2.PrintTemplateTeardown
    End Sub

    Public Sub PrivacyImpactedStateChange(ByVal bImpacted As Boolean) Implements DWebBrowserEvents2.PrivacyImpactedStateChange
    End Sub

    Public Sub ProgressChange(ByVal Progress As Integer, ByVal ProgressMax As Integer) Implements DWebBrowserEvents2.ProgressChange
    End Sub

    Public Sub PropertyChange(ByVal szProperty As String) Implements DWebBrowserEvents2.PropertyChange
    End Sub

    Public Sub SetSecureLockIcon(ByVal SecureLockIcon As Integer) Implements DWebBrowserEvents2.SetSecureLockIcon
    End Sub

    Public Sub StatusTextChange(ByVal Text As String) Implements DWebBrowserEvents2.StatusTextChange
    End Sub

    Public Sub UpdatePageStatus(ByVal pDisp As Object, ByRef nPage As Object, ByRef fDone As Object) Implements DWebBrowserEvents2.UpdatePageStatus
    End Sub

    Public Sub WindowClosing(ByVal IsChildWindow As Boolean, ByRef Cancel As Boolean) Implements DWebBrowserEvents2.WindowClosing
    End Sub

    Public Sub WindowSetHeight(ByVal Height As Integer) Implements DWebBrowserEvents2.WindowSetHeight
    End Sub

    Public Sub WindowSetLeft(ByVal Left As Integer) Implements DWebBrowserEvents2.WindowSetLeft
    End Sub

    Public Sub WindowSetResizable(ByVal Resizable As Boolean) Implements DWebBrowserEvents2.WindowSetResizable
    End Sub

    Public Sub WindowSetTop(ByVal Top As Integer) Implements DWebBrowserEvents2.WindowSetTop
    End Sub

    Public Sub WindowSetWidth(ByVal Width As Integer) Implements DWebBrowserEvents2.WindowSetWidth
    End Sub

    Public Sub NewWindow3(ByRef ppDisp As Object, ByRef Cancel As Boolean, ByVal dwFlags As UInteger, ByVal bstrUrlContext As String, ByVal bstrUrl As String) Implements DWebBrowserEvents2.NewWindow3
    End Sub

End Class
