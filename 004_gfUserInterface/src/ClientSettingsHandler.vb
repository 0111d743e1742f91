' Builds a settings page as HTML text, loads it into a hosted web browser control and turns the
' browser's form traffic back into settings messages. Markup is built in a string builder:
' WriteSettingsDocStart, then WriteGroupStart, Append and WriteGroupEnd for each group, then
' WriteSettingsDocEnd. UpdateDocument then pushes it into the page, loading a blank page first if
' needed. Events from the IEEvents2 object drive the rest: feedback re-renders one group's div in
' place, while submit and error events set flags that end SubmitForm's wait. A message's tool id,
' converted to an integer, indexes the parameter list given at construction.
Imports System.Runtime.InteropServices
Imports gfInterface
Imports gfInterface.gfComInterface
Imports mshtml

Public Class ClientSettingsHandler

    ''' <summary>
    ''' Source of the FormFeedBack, FormSubmit and FormError events handled below; WithEvents is
    ''' what lets those Handles clauses bind to it.
    ''' </summary>
    Dim WithEvents moEventsHandler As IEEvents2
    ''' <summary>
    ''' The page markup being composed; WriteSettingsDocStart empties it and UpdateDocument copies
    ''' it into the browser.
    ''' </summary>
    Dim msbDoc As System.Text.StringBuilder
    ''' <summary>
    ''' The live page, Nothing until navigateToBlankDoc runs; the feedback handler, updateDocHTML
    ''' and SubmitForm use it directly, so UpdateDocument or navigateToBlankDoc must have run before
    ''' them.
    ''' </summary>
    Dim moSettingsDoc As mshtml.HTMLDocument
    Dim mwbSettings As AxSHDocVw.AxWebBrowser
    ''' <summary>
    ''' Parameter handlers, indexed by the integer value of a message's tool id.
    ''' </summary>
    Dim malParameters As System.Collections.ArrayList
    ''' <summary>
    ''' The two flags are set by the submit and error events and polled by SubmitForm's wait loop.
    ''' </summary>
    Dim mbValidateReady As Boolean = False
    Dim mbValidateError As Boolean = False
    ''' <summary>
    ''' Field values from the latest FormSubmit event, handed back by SubmitForm.
    ''' </summary>
    Dim mhtAllSubmission As Hashtable

    ''' <summary>
    ''' The events object is built over the same browser control and given the form, so the events
    ''' handled here come from this page.
    ''' </summary>
    Public Sub New(ByRef wbSettings As AxSHDocVw.AxWebBrowser, ByRef fm As System.Windows.Forms.Form, ByRef alParameters As System.Collections.ArrayList)
        msbDoc = New System.Text.StringBuilder
        moEventsHandler = New IEEvents2(wbSettings)
        moEventsHandler.fm = fm

        mwbSettings = wbSettings
        malParameters = alParameters
    End Sub


    ' EVENTS 

    Private Sub moEventsHandler_FormFeedBack(ByRef oMessage As gfInterface.gfComInterface.SettingsGroupMessage) Handles moEventsHandler.FormFeedBack
        With oMessage
            Dim oParam As uiParameterHandler
            Dim oTool As uiTool
            ' The tool id doubles as the list index, so an id of "3" picks the fourth parameter;
            ' the owning tool is then reached through that parameter's Parent.
            oParam = malParameters.Item(CInt(.ToolId))
            oTool = oParam.Parent

            Dim bValid As Boolean
            Dim sNewSettingsHTML As String

            ' The owning tool builds the replacement markup and is passed this handler, so its
            ' code can call back into it, for example into GetSettingsGroupHTML_Default.
            sNewSettingsHTML = oTool.ProcessSettingsMessage(oMessage, Me, bValid)

            Dim oHTMLElement As HTMLSpanElement
            ' The id is built exactly as for the div written by WriteGroupStart, so only that
            ' group's markup is swapped.
            oHTMLElement = moSettingsDoc.getElementById(GetGroupSpanName(.ToolId, .GroupId))

            oHTMLElement.innerHTML = sNewSettingsHTML

        End With
    End Sub

    Private Sub moEventsHandler_FormSubmit(ByRef htAllSubmission As System.Collections.Hashtable) Handles moEventsHandler.FormSubmit
        mhtAllSubmission = htAllSubmission
        mbValidateReady = True
    End Sub

    Private Sub moEventsHandler_FormError() Handles moEventsHandler.FormError
        mbValidateError = True
    End Sub

    ''' <summary>
    ''' Submits the page form and waits for the browser to answer with either the collected field
    ''' values or an error, returning the values or Nothing.
    ''' </summary>
    Public Function SubmitForm() As Hashtable

        ' Both flags are cleared first so a result left over from an earlier submit cannot end
        ' this wait before the new submit is answered.
        mbValidateReady = False
        mbValidateError = False
        ' gfSettings is the form name written by WriteSettingsDocStart; the script runs inside the
        ' page itself.
        moSettingsDoc.parentWindow.execScript("document.gfSettings.submit()", "javascript")


        ' DoEvents keeps window messages flowing so the browser can process the submit and raise
        ' the events that set the flags; the caller stays blocked until one of them does.
        Do
            Application.DoEvents()
        Loop Until mbValidateReady Or mbValidateError

        If mbValidateError = False Then
            Return mhtAllSubmission
        Else
            'Do nothing and return Nothing
        End If


    End Function
    ''' <summary>
    ''' Swaps the markup of one group's div, and leaves the page as it is when no element carries
    ''' the id built from the message's tool and group.
    ''' </summary>
    Public Sub updateDocHTML(ByRef oMessage As gfInterface.gfComInterface.SettingsGroupMessage, ByVal sNewSettingsHTML As String)
        Dim oHTMLElement As HTMLSpanElement

        oHTMLElement = moSettingsDoc.getElementById(GetGroupSpanName(oMessage.ToolId, oMessage.GroupId))
        If Not oHTMLElement Is Nothing Then
            oHTMLElement.innerHTML = sNewSettingsHTML
        End If
    End Sub


    ''' <summary>
    ''' Renders one parameter as a one-row HTML table holding its label, input control, units,
    ''' optional-marker, default and error text, and stores the value in the buffer when it
    ''' validates. Only the first control message is read, and bValid hands the validation result
    ''' back to the caller.
    ''' </summary>
    Public Function GetSettingsGroupHTML_Default(ByVal oMessage As SettingsGroupMessage, ByRef oSettingsBuffer As Object(), ByRef bValid As Boolean) As String


        ' Built with the tool id and an empty second argument; its write calls accumulate the
        ' markup returned at the end.
        Dim oParamSettingsHandler As New SettingsHander(oMessage.ToolId, "")

        Try
            Dim oOldSettingsBuffer(UBound(oSettingsBuffer)) As Object
            Dim sComment As String
            System.Array.Copy(oSettingsBuffer, oOldSettingsBuffer, UBound(oSettingsBuffer))
            ' get parameter
            Dim oParameter As uiParameterHandler
            oParameter = malParameters.Item(CInt(oMessage.ToolId))
            Dim paramName As String = oParameter.Name
            Dim paramDescrip As String = oParameter.Description
            Dim paramUnits As String = oParameter.Units

            ' Position of this parameter's value within the settings buffer, used both to read the
            ' current value and to store a valid new one.
            Dim iBufferIndex As Integer = oParameter.BufferIndex
            With oMessage
                Dim oMsgParam As SettingsControlMessage
                Dim newValue As String

                oMsgParam = .malMessages.Item(0)
                If oMsgParam.Value Is Nothing Then
                    ' No Message Value: Set the control to the current value in the buffer
                    newValue = oSettingsBuffer(iBufferIndex)
                Else
                    ' get the new value
                    newValue = oMsgParam.Value

                    ' We have passed a "checkbox" name which contains the "on" value as well as the real report name
                    ' as a CSV
                    If oParameter.TypeName = "System.Boolean" Then
                        Dim sValues As String()
                        ' Example: ",False" yields "False", "True,x" yields "True", and a value
                        ' with no comma is kept as sent.
                        sValues = newValue.Split(",")
                        If (sValues.Length > 1) Then
                            If sValues(0) = "" Then
                                newValue = sValues(1)
                            Else
                                newValue = sValues(0)
                            End If
                        End If
                    End If


                End If

                ' validate the input. If valid store it in our temp buffer
                bValid = oParameter.IsValid(newValue, sComment)
                ' An invalid value is not stored, but it is still shown in the control below next
                ' to the error comment, so the user sees what they typed.
                If (bValid) Then
                    oSettingsBuffer(iBufferIndex) = newValue
                End If

                With oParamSettingsHandler
                    .writeTableStart(Nothing, Nothing)
                    .writeRowStart()
                    .writeCellStart(-1, 100)
                    Dim sTrimmedName As String
                    ' Underscores in the name are shown as spaces, so "Max_Size" is labelled "Max
                    ' Size".
                    sTrimmedName = paramName.Replace("_", " ")
                    If paramDescrip.Length > 0 Then
                        .writePopupText(sTrimmedName, paramDescrip, False)
                    Else
                        .writeText(sTrimmedName)
                    End If
                    .writeText(":")
                    .writeCellEnd()
                    .writeCellStart(-1, -1)

                    ' Write the input fields
                    If Not oParameter.DropDown Is Nothing Then
                        ' A drop-down list takes priority over the boolean and multi-row layouts,
                        ' with newValue preselected.
                        .WriteComboStart(oParameter.Name, False, oParameter.DropDown, newValue)
                    ElseIf oParameter.TypeName = "System.Boolean" Then
                        Dim bOn As Utils.tristate
                        ' safeCBoolean gives a three-way result: True or False checks that radio
                        ' and leaves the textbox empty, while any other value selects Other and is
                        ' shown in the textbox beside the radios.
                        bOn = Utils.safeCBoolean(newValue)

                        .writeRadio(oParameter.Name, "Yes", "True", (bOn = Utils.tristate.True), "Yes ")
                        .writeRadio(oParameter.Name, "No", "False", (bOn = Utils.tristate.False), "No ")
                        .writeRadio(oParameter.Name, "Other", "", (bOn = Utils.tristate.Other), "Other ")
                        .writeTextbox(oParameter.Name, IIf(bOn = Utils.tristate.Other, newValue, ""), -1, -1)
                    ElseIf oParameter.Rows > 1 Then
                        ' More than one row gives a text area sized by Width and Rows; a single
                        ' row falls through to a textbox that is also limited by Max.
                        .writeTextArea(oParameter.Name, newValue, oParameter.Width, oParameter.Rows)
                    Else
                        .writeTextbox(oParameter.Name, newValue, oParameter.Max, oParameter.Width)
                    End If
                    If paramUnits.Length > 0 Then .writeText(" " & paramUnits & " ")
                    ' write an asterik next to compulsory parameters
                    If Not oParameter.IsOptional Then .writeText(" * ")

                    If oParameter.hasDefaultValue Then
                        ' The units are appended without a space, so a default of 5 with units
                        ' "mm" pops up as "5mm".
                        .writePopupText("DEFAULT", CStr(Utils.safeCString(oParameter.DefaultValue) + IIf(paramUnits.Length > 0, paramUnits, "")), False)
                    End If

                    ' Write the error (if we have validationed and failed
                    If (sComment.Length > 0) Then
                        .writeText(" ")
                        .writeError(sComment)
                    End If

                    .writeCellEnd()
                    .writeCellStart(-1, -1)
                    .writeRowEnd(True)
                    .writeTableEnd()

                    ' extract the html string from this class
                    Return .HandlerHTML
                End With

            End With
        Catch ex As Exception
            ' Exceptions from lookup, validation or rendering are passed straight on to the
            ' caller.
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Loads an empty page and waits, with a wait cursor on the parent control, until both the
    ''' document and its body exist, because all later markup is written into that body.
    ''' </summary>
    Public Sub navigateToBlankDoc()
        mwbSettings.Navigate2("about:blank")
        mwbSettings.Parent.Cursor = Cursors.WaitCursor
        ' The browser loads asynchronously, so messages are pumped until Document is set and then
        ' again until its body appears.
        Do
            Application.DoEvents()
        Loop While mwbSettings.Document Is Nothing
        Dim htmlDoc As mshtml.HTMLDocument
        htmlDoc = mwbSettings.Document
        Do
            Application.DoEvents()
        Loop While htmlDoc.body Is Nothing
        moSettingsDoc = mwbSettings.Document
        mwbSettings.Parent.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Replaces the whole body content with the composed markup; reading SettingsDoc loads the
    ''' blank page first when no page exists yet.
    ''' </summary>
    Public Sub UpdateDocument()
        SettingsDoc.body.innerHTML = ""
        SettingsDoc.body.innerHTML = msbDoc.ToString
    End Sub

    ''' <summary>
    ''' Loads the blank page on first use so callers always get a document back.
    ''' </summary>
    Private ReadOnly Property SettingsDoc() As HTMLDocument
        Get
            If moSettingsDoc Is Nothing Then
                navigateToBlankDoc()
            End If
            Return moSettingsDoc
        End Get
    End Property

    Public Sub Append(ByVal sText As String)
        msbDoc.Append(sText)
    End Sub
    Public Sub WriteGroupSeperator()
        msbDoc.Append("<BR>" & vbCrLf)
    End Sub

    Public Sub WriteGroupStart(ByVal sToolId As String, ByVal sGroupId As String)
        ' This div's id is what the feedback handler and updateDocHTML look up when replacing the
        ' group's markup.
        msbDoc.Append("<div id='" & GetGroupSpanName(sToolId, sGroupId) & "'>")
    End Sub
    Public Function GetGroupSpanName(ByVal sToolId As String, ByVal sGroupId As String) As String
        ' Tool id, delimiter and group id; DecodeFormSubmitLine splits submitted keys on the same
        ' delimiter.
        Return sToolId & cmdDelim & sGroupId
    End Function

    Public Sub WriteGroupEnd()
        msbDoc.Append("</div>")
    End Sub

    Public Sub WriteSettingsDocStart()
        ' Setting Length to zero empties the builder, so each page starts from nothing.
        msbDoc.Length = 0
        msbDoc.Append("<HTML>" & vbCrLf)
        msbDoc.Append("<BODY>" & vbCrLf)

        msbDoc.Append("<script language=javascript>" & vbCrLf)
        ' raiseEvent reports a value by setting the page title, which the hosting browser sees as
        ' a title change.
        msbDoc.Append("function raiseEvent(sValue) {" & vbCrLf)
        msbDoc.Append(" window.document.title=sValue;" & vbCrLf)
        msbDoc.Append("}" & vbCrLf)
        msbDoc.Append("</SCRIPT>" & vbCrLf)

        msbDoc.Append("<STYLE type='text/css'>" & vbCrLf)
        msbDoc.Append(" TD {font-size: 8.5pt;font-family:sans-serif}" & vbCrLf)
        msbDoc.Append("</STYLE>" & vbCrLf)

        msbDoc.Append("<FONT face='Microsoft Sans Serif' size='1'>" & vbCrLf)
        ' SubmitForm's script submits the form by this name.
        msbDoc.Append("<FORM name=gfSettings action='/submit' method=post>" & vbCrLf)
    End Sub

    Public Sub WriteLabel(ByVal sLabel As String, Optional ByVal bBold As Boolean = False)
        ' With bBold the bold tags enclose the line break as well as the text.
        If bBold Then msbDoc.Append("<b>")
        msbDoc.Append(sLabel & "<BR>" & vbCrLf)
        If bBold Then msbDoc.Append("</b>")
    End Sub


    ''' <summary>
    ''' Closes the form, font, body and page opened by WriteSettingsDocStart, so the two calls must
    ''' be paired around the groups.
    ''' </summary>
    Public Sub WriteSettingsDocEnd()
        msbDoc.Append("</FORM>" & vbCrLf)
        msbDoc.Append("</FONT></BODY></HTML>" & vbCrLf)
    End Sub

    Public Overrides Function ToString() As String
        Return msbDoc.ToString
    End Function

    Public Function GetMessageTool(ByRef oMessage As SettingsGroupMessage) As uiTool
        Dim oParam As uiParameterHandler
        oParam = malParameters.Item(CInt(oMessage.ToolId))
        ' A Nothing entry in the list makes the function return Nothing.
        If Not oParam Is Nothing Then Return oParam.Parent
    End Function

    ''' <summary>
    ''' Parses one submitted line into a settings message. Lines starting with cmdChar carry tool,
    ''' group, parameter, method and value separated by cmdDelim; other lines are URL-encoded
    ''' key=value pairs whose key holds the ids and whose method is always "submit". An empty line
    ''' returns Nothing.
    ''' </summary>
    Public Shared Function DecodeFormSubmitLine(ByVal sMessage As String) As SettingsGroupMessage
        ' Extract the message from the FormSubmit messages
        ' We have two formats, hence the two parts
        If sMessage.Length > 0 Then
            Dim sToolId As String
            Dim sGroupId As String
            Dim sParamId As String
            Dim sMethod As String
            Dim sValue As String

            If sMessage.Chars(0) = cmdChar Then
                Dim sData As String()
                ' The limit of five fields keeps any delimiters inside the value as part of the
                ' fifth field.
                sData = Split(sMessage.Substring(1), cmdDelim, 5, CompareMethod.Binary)
                sToolId = sData(0)
                sGroupId = sData(1)
                sParamId = sData(2)
                sMethod = sData(3)
                sValue = sData(4)
            Else
                Dim sData As String()
                Dim sKeyValues() As String
                sData = sMessage.Split("=")
                ' Only the key part is URL-decoded and then split on the delimiter; the value is
                ' decoded separately below.
                sKeyValues = System.Web.HttpUtility.UrlDecode(sData(0)).Split(cmdDelim)
                sToolId = sKeyValues(0)
                ' A three-part key carries tool, group and parameter; a two-part key carries tool
                ' and parameter, leaving the group Nothing.
                If sKeyValues.Length = 3 Then
                    sGroupId = sKeyValues(1)
                    sParamId = sKeyValues(2)
                Else
                    sParamId = sKeyValues(1)
                End If

                sMethod = "submit"
                sValue = System.Web.HttpUtility.UrlDecode(sData(1))
            End If
            Return New gfInterface.gfComInterface.SettingsGroupMessage(sToolId, sGroupId, sParamId, sValue, sMethod)
        End If

    End Function

End Class
''' <summary>
''' Implements the document events interface without behaviour: each Sub is empty and each Boolean
''' handler returns True.
''' </summary>
Public Class IEHTMLDocumentEvents
    Implements HTMLDocumentEvents2
    Public Sub onactivate(ByVal pEvtObj As mshtml.IHTMLEventObj) Implements mshtml.HTMLDocumentEvents2.onactivate
    End Sub

    Public Sub onafterupdate(ByVal pEvtObj As mshtml.IHTMLEventObj) Implements mshtml.HTMLDocumentEvents2.onafterupdate
    End Sub

    Public Function onbeforeactivate(ByVal pEvtObj As mshtml.IHTMLEventObj) As Boolean Implements mshtml.HTMLDocumentEvents2.onbeforeactivate
        Return True
    End Function

    Public Function onbeforedeactivate(ByVal pEvtObj As mshtml.IHTMLEventObj) As Boolean Implements mshtml.HTMLDocumentEvents2.onbeforedeactivate
        Return True
    End Function

    Public Sub onbeforeeditfocus(ByVal pEvtObj As mshtml.IHTMLEventObj) Implements mshtml.HTMLDocumentEvents2.onbeforeeditfocus

    End Sub

    Public Function onbeforeupdate(ByVal pEvtObj As mshtml.IHTMLEventObj) As Boolean Implements mshtml.HTMLDocumentEvents2.onbeforeupdate
        Return True
    End Function

    Public Sub oncellchange(ByVal pEvtObj As mshtml.IHTMLEventObj) Implements mshtml.HTMLDocumentEvents2.oncellchange

    End Sub

    Public Function onclick(ByVal pEvtObj As mshtml.IHTMLEventObj) As Boolean Implements mshtml.HTMLDocumentEvents2.onclick
        Return True
    End Function

    Public Function oncontextmenu(ByVal pEvtObj As mshtml.IHTMLEventObj) As Boolean Implements mshtml.HTMLDocumentEvents2.oncontextmenu
        Return True
    End Function

    Public Function oncontrolselect(ByVal pEvtObj As mshtml.IHTMLEventObj) As Boolean Implements mshtml.HTMLDocumentEvents2.oncontrolselect
        Return True
    End Function

    Public Sub ondataavailable(ByVal pEvtObj As mshtml.IHTMLEventObj) Implements mshtml.HTMLDocumentEvents2.ondataavailable

    End Sub

    Public Sub ondatasetchanged(ByVal pEvtObj As mshtml.IHTMLEventObj) Implements mshtml.HTMLDocumentEvents2.ondatasetchanged

    End Sub

    Public Sub ondatasetcomplete(ByVal pEvtObj As mshtml.IHTMLEventObj) Implements mshtml.HTMLDocumentEvents2.ondatasetcomplete

    End Sub

    Public Function ondblclick(ByVal pEvtObj As mshtml.IHTMLEventObj) As Boolean Implements mshtml.HTMLDocumentEvents2.ondblclick
        Return True
    End Function

    Public Sub ondeactivate(ByVal pEvtObj As mshtml.IHTMLEventObj) Implements mshtml.HTMLDocumentEvents2.ondeactivate

    End Sub

    Public Function ondragstart(ByVal pEvtObj As mshtml.IHTMLEventObj) As Boolean Implements mshtml.HTMLDocumentEvents2.ondragstart
        Return True
    End Function

    Public Function onerrorupdate(ByVal pEvtObj As mshtml.IHTMLEventObj) As Boolean Implements mshtml.HTMLDocumentEvents2.onerrorupdate
        Return True
    End Function

    Public Sub onfocusin(ByVal pEvtObj As mshtml.IHTMLEventObj) Implements mshtml.HTMLDocumentEvents2.onfocusin

    End Sub

    Public Sub onfocusout(ByVal pEvtObj As mshtml.IHTMLEventObj) Implements mshtml.HTMLDocumentEvents2.onfocusout

    End Sub

    Public Function onhelp(ByVal pEvtObj As mshtml.IHTMLEventObj) As Boolean Implements mshtml.HTMLDocumentEvents2.onhelp
        Return True
    End Function

    Public Sub onkeydown(ByVal pEvtObj As mshtml.IHTMLEventObj) Implements mshtml.HTMLDocumentEvents2.onkeydown

    End Sub

    Public Function onkeypress(ByVal pEvtObj As mshtml.IHTMLEventObj) As Boolean Implements mshtml.HTMLDocumentEvents2.onkeypress
        Return True
    End Function

    Public Sub onkeyup(ByVal pEvtObj As mshtml.IHTMLEventObj) Implements mshtml.HTMLDocumentEvents2.onkeyup

    End Sub

    Public Sub onmousedown(ByVal pEvtObj As mshtml.IHTMLEventObj) Implements mshtml.HTMLDocumentEvents2.onmousedown

    End Sub

    Public Sub onmousemove(ByVal pEvtObj As mshtml.IHTMLEventObj) Implements mshtml.HTMLDocumentEvents2.onmousemove

    End Sub

    Public Sub onmouseout(ByVal pEvtObj As mshtml.IHTMLEventObj) Implements mshtml.HTMLDocumentEvents2.onmouseout

    End Sub

    Public Sub onmouseover(ByVal pEvtObj As mshtml.IHTMLEventObj) Implements mshtml.HTMLDocumentEvents2.onmouseover

    End Sub

    Public Sub onmouseup(ByVal pEvtObj As mshtml.IHTMLEventObj) Implements mshtml.HTMLDocumentEvents2.onmouseup

    End Sub

    Public Function onmousewheel(ByVal pEvtObj As mshtml.IHTMLEventObj) As Boolean Implements mshtml.HTMLDocumentEvents2.onmousewheel
        Return True
    End Function

    Public Sub onpropertychange(ByVal pEvtObj As mshtml.IHTMLEventObj) Implements mshtml.HTMLDocumentEvents2.onpropertychange

    End Sub

    Public Sub onreadystatechange(ByVal pEvtObj As mshtml.IHTMLEventObj) Implements mshtml.HTMLDocumentEvents2.onreadystatechange

    End Sub

    Public Sub onrowenter(ByVal pEvtObj As mshtml.IHTMLEventObj) Implements mshtml.HTMLDocumentEvents2.onrowenter

    End Sub

    Public Function onrowexit(ByVal pEvtObj As mshtml.IHTMLEventObj) As Boolean Implements mshtml.HTMLDocumentEvents2.onrowexit
        Return True
    End Function

    Public Sub onrowsdelete(ByVal pEvtObj As mshtml.IHTMLEventObj) Implements mshtml.HTMLDocumentEvents2.onrowsdelete

    End Sub

    Public Sub onrowsinserted(ByVal pEvtObj As mshtml.IHTMLEventObj) Implements mshtml.HTMLDocumentEvents2.onrowsinserted

    End Sub

    Public Sub onselectionchange(ByVal pEvtObj As mshtml.IHTMLEventObj) Implements mshtml.HTMLDocumentEvents2.onselectionchange

    End Sub

    Public Function onselectstart(ByVal pEvtObj As mshtml.IHTMLEventObj) As Boolean Implements mshtml.HTMLDocumentEvents2.onselectstart
        Return True
    End Function

    Public Function onstop(ByVal pEvtObj As mshtml.IHTMLEventObj) As Boolean Implements mshtml.HTMLDocumentEvents2.onstop
        Return True
    End Function

    Public Sub New()
        MyBase.New()
    End Sub


End Class
