Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Serialization.Formatters.Soap
''' <summary>
''' This class is used by the generator tools to generate HTML and responses for 
''' changes to settings controls 
''' </summary>
''' <remarks></remarks>
Public Class SettingsHander

    Private msbOutput As New System.Text.StringBuilder
    Private msToolId As String
    Private msGroupId As String

    Public Sub New(ByVal sToolId As String, ByVal sGroupId As String)
        msToolId = sToolId
        msGroupId = sGroupId
    End Sub


    Public Function HandlerHTML() As String
        Return msbOutput.ToString

    End Function


    Public Sub writeText(ByVal sText As String)
        msbOutput.Append(sText)
    End Sub

    Public Sub writeGroupHeading(ByVal sHeading As String, ByVal sDescription As String)
        ' use to head up an extra area of settings
        writeText("<B>" & sHeading & "</B><BR>")
        If sDescription IsNot Nothing Then writeSmallText(sDescription & "<BR>")
    End Sub

    Public Sub writeError(ByVal sErrorText As String)
        writeText("<font color='red'><b>")
        writePopupText("INVALID", sErrorText, True)
        writeText("</b></font>")
    End Sub
    ''' <summary>
    ''' helper to validate numeric input on a textbox, can be called from the change function, writes the error to the screen
    ''' </summary>
    ''' <param name="sValue">The value entered by the user (input value)</param>
    ''' <param name="sName">Name of the control being checked (used in the error message)</param>
    ''' <param name="bValid">set to false if not valid</param>
    ''' <param name="iMin">minimum valid value</param>
    ''' <param name="iMax">maximum valid number</param>
    ''' <remarks></remarks>
    Public Sub validateNumeric(ByVal sValue As String, ByVal sName As String, ByRef bValid As Boolean, ByVal iMin As Integer, ByVal iMax As Integer)
        ' validate textbox input to be a number between the min and max 
        If Not IsNumeric(sValue) Then
            bValid = False
            writeError("Please enter a number for " & sName & ".")
        Else
            Dim iValue As Integer = Utils.safeCInt(sValue)
            If iValue > iMax Or iValue < iMin Then
                bValid = False
                writeError("Please enter a number for " & sName & " between " & CStr(iMin) & " and " & CStr(iMax) & ".")
            End If
        End If
    End Sub


    Public Sub writeBR()
        msbOutput.Append("<BR>" & vbCrLf)
    End Sub


    Public Sub writeSpace(Optional ByVal bDoubleSpace As Boolean = False)
        msbOutput.Append("&nbsp;")
        If bDoubleSpace Then msbOutput.Append("&nbsp;")
    End Sub

    ''' <summary>
    ''' writes the given text in small font
    ''' </summary>
    ''' <param name="sText"></param>
    ''' <remarks></remarks>
    Public Sub writeSmallText(ByVal sText As String)
        writeSmallStart() 'wrapps it in small tags
        writeText(sText)
        writeSmallEnd() 'wrap it in small tags
    End Sub
    ''' <summary>
    ''' writes text to screen with a popup that will appear on click, uses alert
    ''' </summary>
    ''' <param name="sCaption">The caption that will be displayed in small  font and underlined</param>
    ''' <param name="sPopup">The text displayed in the alert message box</param>
    ''' <remarks></remarks>
    Public Sub writePopupText(ByVal sCaption As String, ByVal sPopup As String, Optional ByVal bError As Boolean = False)
        writeSmallText("<a href='#' title='" & Encode(sPopup) _
            & "' " & IIf(bError, " style='color:red'", "") _
            & " onclick='javascript:alert(this.title);return false'>" & sCaption & "</a>")
    End Sub

    ''' <summary>
    ''' Encode certain things to stop html showing quite like the quote
    ''' </summary>
    ''' <param name="sString"></param>
    ''' <returns>a safe string</returns>
    ''' <remarks></remarks>
    Public Function Encode(ByVal sString As String) As String
        Return sString.Replace("'", "&#39;")
    End Function

    ''' <summary>
    ''' Encodes plain text for use as an attribute value or element content
    ''' </summary>
    Private Function HtmlText(ByVal sString As String) As String
        If sString Is Nothing Then Return ""
        Return sString.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;") _
                      .Replace("""", "&quot;").Replace("'", "&#39;")
    End Function


    Public Sub writeSmallStart()
        msbOutput.Append("<small>")
    End Sub

    Public Sub writeSmallEnd()
        msbOutput.Append("</small>")
    End Sub


    Public Sub writeTableStart(Optional ByVal sHeading As String = Nothing, Optional ByVal sDescription As String = Nothing)
        ' start of table start tag, allows for a table heading if required
        msbOutput.Append("<table border='0' cellspacing='2' cellpadding='0' bgcolor=thistle width=100%>" & vbCrLf)
        If sHeading IsNot Nothing Then
            writeRowStart()
            writeCellStart(2)
            If sDescription Is Nothing Then
                writeText(sHeading)
            Else
                writePopupText(sHeading, sDescription)
            End If
            writeCellEnd()
            writeRowEnd()
        End If
    End Sub

    Public Sub writeTableEnd()
        msbOutput.Append("</table>" & vbCrLf)
    End Sub

    ''' <summary>
    ''' Write start of table row, writes a cell with text
    ''' </summary>
    ''' <param name="sTitleText">The label</param>
    ''' <remarks></remarks>
    Public Sub writeRowStart(ByVal sTitleText As String)
        writeRowStart()
        writeCellStart(, 70)
        writeText(sTitleText)
        writeCellEnd()
        writeCellStart()
    End Sub

    Public Sub writeRowStart()
        msbOutput.Append("<tr valign=top >" & vbCrLf)
    End Sub

    Public Sub writeRowEnd(Optional ByVal bEndCell As Boolean = False)
        If bEndCell Then writeCellEnd()
        msbOutput.Append("</tr>" & vbCrLf)
    End Sub


    Public Sub writeRadio(ByVal sGroupName As String, ByVal sItemName As String, ByVal sValue As String, ByVal bChecked As Boolean, ByVal sCaption As String)
        Dim sGroupId As String = GetControlName(sGroupName)
        Dim sItemId As String = GetControlName(sItemName)
        msbOutput.Append("<input type='radio' id='" & sItemId & "' name='" _
                         & sGroupId & "' value='" & HtmlText(sValue) & "' " _
                         & IIf(bChecked, "checked", "") & ">" _
                         & sCaption _
                         & vbCrLf)

    End Sub

    Public Sub writeCheckbox(ByVal sGroupName As String, ByVal sItemName As String, ByVal sValue As String, _
                                  ByVal sCurrValues As String, ByVal sCaption As String)
        ' sGroupName is used for event reporting
        ' sItemName is also used for event reporting
        ' sValue is the value, if this is checked then this will be passed to the event handler

        writeCheckbox(sGroupName, sItemName, sValue, InStr("," & sCurrValues & ",", "," & sValue & ",") > 0, sCaption)
    End Sub
    Public Sub writeCheckbox(ByVal sGroupName As String, ByVal sItemName As String, ByVal sValue As String, _
                                  ByVal bChecked As Boolean, ByVal sCaption As String)
        ' sGroupName is used for event reporting
        ' sItemName is also used for event reporting
        ' sValue is the value, if this is checked then this will be passed to the event handler

        Dim sGroupid As String = GetControlName(sGroupName)
        Dim sItemId As String = GetControlName(sItemName)
        msbOutput.Append("<input type='checkbox' name='" & sGroupid & "' id='" & sItemId & "' value='" & HtmlText(sValue) & "' " & IIf(bChecked, "checked", "") & ">" & sCaption & vbCrLf)
    End Sub


    Public Sub writeCellStart(Optional ByVal iColSpan As Integer = -1, Optional ByVal iWidth As Integer = -1)
        msbOutput.Append("<td valign=top align=left " _
                         & IIf(iColSpan > -1, " colspan='" & CStr(iColSpan) & "'", "") _
                         & IIf(iWidth > -1, " width='" & CStr(iWidth) & "px'", "") _
                         & ">" & vbCrLf)
    End Sub

    Public Sub writeCellEnd()
        msbOutput.Append("</td>" & vbCrLf)
    End Sub


    Public Sub writeTextbox(ByVal sControlId As String, ByVal sValue As String, Optional ByVal iLength As Integer = -1, Optional ByVal iBoxSize As Integer = -1)
        ' always writes the text box with the smae value as the control name. ie you cant translate stuff
        Dim sControlName As String = GetControlName(sControlId)

        If iBoxSize = -1 AndAlso iLength > 0 Then iBoxSize = iLength - 1
        msbOutput.Append("<input type=text name='" & sControlName & "' value='" & HtmlText(sValue) & "'" _
                         & IIf(iBoxSize > 0, " size='" & CStr(iBoxSize) & "'", "") _
                         & IIf(iLength > 0, " maxlength='" & CStr(iLength) & "'", "") _
                         & ">" & vbCrLf)
    End Sub

    Public Sub writeTextArea(ByVal sControlId As String, ByVal sValue As String, Optional ByVal iColumns As Integer = -1, Optional ByVal iRows As Integer = -1)
        Dim sControlName As String = GetControlName(sControlId)
        msbOutput.Append("<textarea name='" & sControlName & "' " _
                         & IIf(iColumns > 0, " cols='" & CStr(iColumns) & "'", "") _
                         & IIf(iRows > 0, " rows='" & CStr(iRows) & "'", "") _
                         & ">" _
                         & HtmlText(sValue) _
                         & "</textarea>" _
                         & vbCrLf)

    End Sub


    Public Sub WriteComboStart(ByVal sControlId As String, Optional ByVal bTriggersEvent As Boolean = True, _
                               Optional ByVal aIntervalType As String(,) = Nothing, Optional ByVal sCurrValue As String = Nothing)
        Dim iCode As Integer
        Dim sControlName As String = GetControlName(sControlId)
        Dim sJavascript As String = "'%" & sControlName & "%change%' + this.value"

        msbOutput.Append(vbCrLf & "<select name='" & sControlName & "' ")
        If bTriggersEvent Then msbOutput.Append(" onChange=" & """javascript:window.document.title=" & sJavascript & """")
        msbOutput.Append(">" & vbCrLf)
        If aIntervalType IsNot Nothing Then
            For iCode = 0 To UBound(aIntervalType, 1)
                WriteComboOption(aIntervalType(iCode, 0), aIntervalType(iCode, 1), sCurrValue)
            Next
            WriteComboEnd()
        End If
    End Sub

    Public Function WriteComboOption(ByVal sCode As String, ByVal sValue As String, Optional ByVal sCurrValue As String = Nothing) As Boolean
        Dim bSelected As Boolean = sCurrValue = sCode

        msbOutput.Append("<option value='" & HtmlText(sCode) & "'" & IIf(bSelected, " SELECTED ", "") & ">" & HtmlText(sValue) & "</option>" & vbCrLf)

        Return bSelected
    End Function

    Public Sub WriteComboEnd()
        msbOutput.Append("</select>" & vbCrLf)
    End Sub

    Public Function GetControlName(ByVal sControlId As String) As String
        'this ensures the full path name is used by everyone, encapsulates this stuff
        Return msToolId & gfComInterface.cmdDelim & msGroupId & gfComInterface.cmdDelim & sControlId
    End Function


End Class
Class StandardServerHandlers


End Class
