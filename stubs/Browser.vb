' Stand-in for the Internet Explorer browser control (AxSHDocVw.AxWebBrowser) and its document
' (mshtml.HTMLDocument), which cannot be had here. Written for this project from the designer's
' calls (ClientSettingsHandler.vb, IEEvents2.vb, frmToolProperties, TestBed). It is a plain control, not an
' ActiveX host: the page is kept as HTML text in a text box that the user sees and edits. It
' answers body/getElementById innerHTML on that text, posts a form's current values to the
' advised DWebBrowserEvents2 sinks' BeforeNavigate2 on "document.<form>.submit()", and when an
' edit changes a select that has an onChange script setting the title, raises TitleChange with
' the text that script sets.
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Web

Namespace Global.AxSHDocVw

    Public Class AxWebBrowser
        Inherits Control
        Implements ISupportInitialize, SHDocVw.IWebBrowser2

        Private ReadOnly mEvents As New Stubs.ConnectionPoint(GetType(SHDocVw.DWebBrowserEvents2))
        Private ReadOnly mtxtPage As New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Both, .WordWrap = False, .Dock = DockStyle.Fill}
        Private moDocument As mshtml.HTMLDocument
        ' Value of each select with an onChange script, as last set or edited.
        Private mSelects As New Dictionary(Of String, String)

        Public Property OcxState As AxHost.State

        Public Sub New()
            Controls.Add(mtxtPage)
            AddHandler mtxtPage.Validated, Sub() CommitEdit()
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        ''' <summary>The connection point container through which sinks are advised.</summary>
        Public Function GetOcx() As Object
            Return mEvents
        End Function

        Public ReadOnly Property Document As Object Implements SHDocVw.IWebBrowser2.Document
            Get
                Return moDocument
            End Get
        End Property

        ''' <summary>Only about: pages can be shown; they start blank.</summary>
        Public Sub Navigate2(ByRef URL As Object)
            If Not CStr(URL).StartsWith("about:") Then Throw New NotSupportedException("This browser stand-in shows only about: pages.")
            Dim bCancel As Boolean = False
            For Each oSink In mEvents.Sinks(Of SHDocVw.DWebBrowserEvents2)()
                oSink.BeforeNavigate2(Me, URL, 0, "", Nothing, "", bCancel)
            Next
            If bCancel Then Return
            moDocument = New mshtml.HTMLDocument(Me)
            PageText = ""
            For Each oSink In mEvents.Sinks(Of SHDocVw.DWebBrowserEvents2)()
                oSink.NavigateComplete2(Me, URL)
                oSink.DocumentComplete(Me, URL)
            Next
        End Sub

        ''' <summary>The page's HTML; setting it from code raises no onChange.</summary>
        Friend Property PageText As String
            Get
                Return mtxtPage.Text
            End Get
            Set(ByVal value As String)
                mtxtPage.Text = value
                mSelects = SelectValues()
            End Set
        End Property

        Friend Sub RaiseTitleChange(ByVal sTitle As String)
            For Each oSink In mEvents.Sinks(Of SHDocVw.DWebBrowserEvents2)()
                oSink.TitleChange(sTitle)
            Next
        End Sub

        ''' <summary>
        ''' Runs the onChange script of each select whose value the user's edit has changed, as a
        ''' browser does when such a control loses the focus.
        ''' </summary>
        Friend Sub CommitEdit()
            Dim oOld As Dictionary(Of String, String) = mSelects
            mSelects = SelectValues()
            For Each oSelect As Match In Html.Tags(PageText, "select")
                Dim oAttr As Dictionary(Of String, String) = Html.Attributes(oSelect.Groups(2).Value)
                Dim sName As String = Html.Attr(oAttr, "name")
                If oOld.ContainsKey(sName) AndAlso mSelects.ContainsKey(sName) AndAlso oOld(sName) <> mSelects(sName) Then
                    moDocument.RunScript(Html.Attr(oAttr, "onchange"), mSelects(sName))
                End If
            Next
        End Sub

        Private Function SelectValues() As Dictionary(Of String, String)
            Dim oValues As New Dictionary(Of String, String)
            For Each oSelect As Match In Html.Tags(PageText, "select")
                Dim oAttr As Dictionary(Of String, String) = Html.Attributes(oSelect.Groups(2).Value)
                If oAttr.ContainsKey("onchange") Then oValues(Html.Attr(oAttr, "name")) = Html.SelectValue(PageText, oSelect)
            Next
            Return oValues
        End Function

        ''' <summary>
        ''' Posts the named form as application/x-www-form-urlencoded data, ending in a null as the
        ''' browser's post data does. A post that no sink cancels goes nowhere: there is no server.
        ''' </summary>
        Friend Sub SubmitForm(ByVal sForm As String)
            CommitEdit()
            Dim sText As String = PageText
            Dim oForm As Match = Html.Tags(sText, "form").Cast(Of Match).FirstOrDefault(Function(m) Html.Attr(Html.Attributes(m.Groups(2).Value), "name") = sForm)
            If oForm Is Nothing Then Throw New ArgumentException("The page has no form " & sForm & ".")
            Dim iEnd As Integer = sText.IndexOf("</form", oForm.Index, StringComparison.OrdinalIgnoreCase)
            If iEnd < 0 Then iEnd = sText.Length
            Dim oPairs As New List(Of String)
            For Each oControl As Match In New Regex("<(input|select|textarea)\b([^>]*)>", RegexOptions.IgnoreCase).Matches(sText.Substring(0, iEnd), oForm.Index)
                Dim oAttr As Dictionary(Of String, String) = Html.Attributes(oControl.Groups(2).Value)
                Dim sName As String = Html.Attr(oAttr, "name")
                Dim sValue As String
                If sName = "" OrElse oAttr.ContainsKey("disabled") Then Continue For
                Select Case LCase(oControl.Groups(1).Value)
                    Case "select"
                        sValue = Html.SelectValue(sText, oControl)
                    Case "textarea"
                        Dim iClose As Integer = sText.IndexOf("</textarea", oControl.Index, StringComparison.OrdinalIgnoreCase)
                        sValue = HttpUtility.HtmlDecode(sText.Substring(oControl.Index + oControl.Length, iClose - oControl.Index - oControl.Length))
                    Case Else
                        Select Case LCase(Html.Attr(oAttr, "type"))
                            Case "checkbox", "radio"
                                If Not oAttr.ContainsKey("checked") Then Continue For
                                sValue = If(oAttr.ContainsKey("value"), oAttr("value"), "on")
                            Case "submit", "button", "reset", "image", "file"
                                Continue For
                            Case Else
                                sValue = Html.Attr(oAttr, "value")
                        End Select
                End Select
                oPairs.Add(HttpUtility.UrlEncode(sName) & "=" & HttpUtility.UrlEncode(sValue))
            Next
            Dim oFormAttr As Dictionary(Of String, String) = Html.Attributes(oForm.Groups(2).Value)
            Dim oURL As Object = Html.Attr(oFormAttr, "action")
            Dim oPostData As Object = System.Text.Encoding.UTF8.GetBytes(String.Join("&", oPairs) & vbNullChar)
            Dim bCancel As Boolean = False
            For Each oSink In mEvents.Sinks(Of SHDocVw.DWebBrowserEvents2)()
                oSink.BeforeNavigate2(Me, oURL, 0, "", oPostData, "Content-Type: application/x-www-form-urlencoded" & vbCrLf, bCancel)
            Next
        End Sub

    End Class

    ''' <summary>The little HTML reading the stand-in needs: tags, attributes, select values.</summary>
    Friend Module Html

        Public Function Tags(ByVal sText As String, ByVal sTag As String) As MatchCollection
            Return Regex.Matches(sText, "<(" & sTag & ")\b([^>]*)>", RegexOptions.IgnoreCase)
        End Function

        ''' <summary>Attribute names in lower case, values decoded; a bare attribute has "".</summary>
        Public Function Attributes(ByVal sTagBody As String) As Dictionary(Of String, String)
            Dim oAttr As New Dictionary(Of String, String)
            For Each m As Match In Regex.Matches(sTagBody, "([\w-]+)(?:\s*=\s*(?:'([^']*)'|""([^""]*)""|([^\s>]+)))?")
                oAttr(LCase(m.Groups(1).Value)) = HttpUtility.HtmlDecode(m.Groups(2).Value & m.Groups(3).Value & m.Groups(4).Value)
            Next
            Return oAttr
        End Function

        Public Function Attr(ByVal oAttr As Dictionary(Of String, String), ByVal sName As String) As String
            Return If(oAttr.ContainsKey(sName), oAttr(sName), "")
        End Function

        ''' <summary>The value of the last selected option, as a browser posts it, else of the first.</summary>
        Public Function SelectValue(ByVal sText As String, ByVal oSelect As Match) As String
            Dim iClose As Integer = sText.IndexOf("</select", oSelect.Index, StringComparison.OrdinalIgnoreCase)
            If iClose < 0 Then iClose = sText.Length
            Dim sValue As String = Nothing
            For Each m As Match In Regex.Matches(sText.Substring(0, iClose).Substring(oSelect.Index + oSelect.Length), "<option\b([^>]*)>([^<]*)", RegexOptions.IgnoreCase)
                Dim oAttr As Dictionary(Of String, String) = Attributes(m.Groups(1).Value)
                Dim sOption As String = If(oAttr.ContainsKey("value"), oAttr("value"), HttpUtility.HtmlDecode(m.Groups(2).Value).Trim())
                If sValue Is Nothing OrElse oAttr.ContainsKey("selected") Then sValue = sOption
            Next
            Return If(sValue, "")
        End Function

    End Module

End Namespace

Namespace Global.mshtml

    Public Class HTMLDocument
        Implements Runtime.InteropServices.UCOMIConnectionPointContainer, HTMLDocumentEvents2_Event

        Private ReadOnly moBrowser As AxSHDocVw.AxWebBrowser
        Private ReadOnly mEvents As New Stubs.ConnectionPoint(GetType(HTMLDocumentEvents2))
        Private msTitle As String = ""

        Friend Sub New(ByVal oBrowser As AxSHDocVw.AxWebBrowser)
            moBrowser = oBrowser
        End Sub

        Friend Property Text As String
            Get
                Return moBrowser.PageText
            End Get
            Set(ByVal value As String)
                moBrowser.PageText = value
            End Set
        End Property

        ''' <summary>The body holds the whole page text.</summary>
        Public ReadOnly Property body As HTMLSpanElement
            Get
                Return New HTMLSpanElement(Me, Nothing)
            End Get
        End Property

        Public Function getElementById(ByVal sId As String) As HTMLSpanElement
            Dim oElement As New HTMLSpanElement(Me, sId)
            Return If(oElement.Found, oElement, Nothing)
        End Function

        Public ReadOnly Property parentWindow As HTMLWindow2
            Get
                Return New HTMLWindow2(Me)
            End Get
        End Property

        Public Property title As String
            Get
                Return msTitle
            End Get
            Set(ByVal value As String)
                msTitle = value
                moBrowser.RaiseTitleChange(value)
            End Set
        End Property

        ''' <summary>
        ''' Runs the two kinds of script the pages use: "document.FORM.submit()" and
        ''' "[javascript:][window.]document.title=EXPR", EXPR being quoted strings and this.value
        ''' joined by "+". Returns False for any other script.
        ''' </summary>
        Friend Function RunScript(ByVal sScript As String, Optional ByVal sThisValue As String = "") As Boolean
            sScript = Regex.Replace(sScript, "^\s*javascript:", "", RegexOptions.IgnoreCase).Trim().TrimEnd(";"c)
            Dim m As Match = Regex.Match(sScript, "^(?:window\.)?document\.(\w+)\.submit\(\)$")
            If m.Success Then
                moBrowser.SubmitForm(m.Groups(1).Value)
                Return True
            End If
            m = Regex.Match(sScript, "^(?:window\.)?document\.title\s*=\s*((?:\s*(?:'[^']*'|""[^""]*""|this\.value)\s*(?:\+|$))+)$")
            If Not m.Success Then Return False
            Dim sTitle As String = ""
            For Each t As Match In Regex.Matches(m.Groups(1).Value, "'([^']*)'|""([^""]*)""|this\.value")
                sTitle &= If(t.Value = "this.value", sThisValue, t.Groups(1).Value & t.Groups(2).Value)
            Next
            title = sTitle
            Return True
        End Function

        Public Sub FindConnectionPoint(ByRef riid As Guid, ByRef ppCP As Runtime.InteropServices.UCOMIConnectionPoint) Implements Runtime.InteropServices.UCOMIConnectionPointContainer.FindConnectionPoint
            mEvents.FindConnectionPoint(riid, ppCP)
        End Sub

        Public Sub EnumConnectionPoints(ByRef ppEnum As Runtime.InteropServices.UCOMIEnumConnectionPoints) Implements Runtime.InteropServices.UCOMIConnectionPointContainer.EnumConnectionPoints
            mEvents.EnumConnectionPoints(ppEnum)
        End Sub

    End Class

    Public Class HTMLWindow2
        Private ReadOnly moDocument As HTMLDocument

        Friend Sub New(ByVal oDocument As HTMLDocument)
            moDocument = oDocument
        End Sub

        Public Function execScript(ByVal sCode As String, Optional ByVal sLanguage As String = "JScript") As Object
            If Not moDocument.RunScript(sCode) Then Throw New NotSupportedException("This browser stand-in cannot run: " & sCode)
            Return Nothing
        End Function
    End Class

    ''' <summary>An element of the page (the body when its id is Nothing).</summary>
    Public Class HTMLSpanElement
        Private ReadOnly moDocument As HTMLDocument
        Private ReadOnly msId As String

        Friend Sub New(ByVal oDocument As HTMLDocument, ByVal sId As String)
            moDocument = oDocument
            msId = sId
        End Sub

        Friend ReadOnly Property Found As Boolean
            Get
                Return InnerRange() IsNot Nothing
            End Get
        End Property

        ' Start and length of the element's content in the page text: from the end of its start
        ' tag to its matching end tag.
        Private Function InnerRange() As Integer()
            Dim sText As String = moDocument.Text
            If msId Is Nothing Then Return {0, sText.Length}
            Dim sId As String = Regex.Escape(msId)
            Dim oStart As Match = Regex.Match(sText, "<(\w+)\b[^>]*?\sid\s*=\s*(?:'" & sId & "'|""" & sId & """|" & sId & "(?=[\s>]))[^>]*>", RegexOptions.IgnoreCase)
            If Not oStart.Success Then Return Nothing
            Dim iDepth As Integer = 1
            Dim iFrom As Integer = oStart.Index + oStart.Length
            For Each oTag As Match In New Regex("<(/?)" & oStart.Groups(1).Value & "\b[^>]*>", RegexOptions.IgnoreCase).Matches(sText, iFrom)
                iDepth += If(oTag.Groups(1).Value = "/", -1, 1)
                If iDepth = 0 Then Return {iFrom, oTag.Index - iFrom}
            Next
            Return {iFrom, sText.Length - iFrom}
        End Function

        Public Property innerHTML As String
            Get
                Dim r As Integer() = InnerRange()
                Return moDocument.Text.Substring(r(0), r(1))
            End Get
            Set(ByVal value As String)
                Dim r As Integer() = InnerRange()
                Dim sText As String = moDocument.Text
                moDocument.Text = sText.Substring(0, r(0)) & value & sText.Substring(r(0) + r(1))
            End Set
        End Property
    End Class

End Namespace
