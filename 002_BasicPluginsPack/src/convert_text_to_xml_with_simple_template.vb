Imports gfCore
Imports gfInterface
Imports gfInterface.Utils
Imports Microsoft.VisualBasic
Imports System.Xml
Imports System.ComponentModel
''' <summary>
''' Action that passes Text and the named-field template to TextAnalysis_functions.parseText2XML,
''' stores the returned XmlDocument in matched_xml, and raises matches_found when the reported count
''' is positive.
''' </summary>
<Description("Convert a string to xml using regular expression matching."), Group("text processing")> Public Class _
convert_text_to_xml_with_simple_template : Inherits gfAction
    '===========================================================================
    '=   Events
    '===========================================================================
    <Description("Raised if matches are found")> Public matches_found As New gfEventClass("matches_found")

    '===========================================================================
    '=   Values
    '===========================================================================
    <Description("An xml document of matched values")> Public matched_xml As New gfValueClass("matched_xml")


    Public Function Execute(<Description("The text to be processed")> ByVal Text As String, _
    <Description("The template to use.  A regular expression, with named fields.")> ByVal Match_Template As String) As eReturnCode

        Execute = eReturnCode.Return_StopProcessingThis
        Try
            Dim iMatches As Integer
            Raise_Message(String.Format("{0} TEXT '{1}' TEMPLATE '{2}'", ClassName, PrettySubstring(Text, 50), PrettySubstring(Match_Template, 50)), egfMessageCodes.Information)
            ' iMatches starts at 0, so matches_found can only fire if parseText2XML sets it to a
            ' positive count through its third argument.
            Dim oResults As XmlDocument = TextAnalysis_functions.parseText2XML(Text, Match_Template, iMatches)
            ' The document is stored before the count is checked, so matched_xml is updated even
            ' when nothing matched.
            Raise_SetValue(matched_xml, oResults, False, False)
            If iMatches > 0 Then
                ' When there are matches, the event handler's return code becomes the action's
                ' result; without matches the result is Return_KeepProcessing.
                Execute = Raise_Event(matches_found, Nothing)
                Exit Function
            End If
            Execute = eReturnCode.Return_KeepProcessing
        Catch ex As Exception
            Raise_Error(FormatError(ex))
        End Try
    End Function
End Class
