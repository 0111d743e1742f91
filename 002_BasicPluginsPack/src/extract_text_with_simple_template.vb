Imports gfCore
Imports gfInterface
Imports gfInterface.Utils
Imports System.Text.RegularExpressions
Imports Microsoft.VisualBasic
Imports System.Xml
Imports System.ComponentModel
''' <summary>
''' Action that has TextAnalysis_functions.parseText build an XML document of matches. For each
''' root/match element, it then publishes that match's child elements as Values while matches_found
''' runs.
''' </summary>
<Group("text processing"), Description("Extract elements from a string, and raise an event for each match, with the elements set to Values.")> Public Class _
extract_text_with_simple_template : Inherits gfAction
    '===========================================================================
    '=   Events
    '===========================================================================
    <Description("Raised if matches are found")> Public matches_found As New gfEventClass("matches_found")
    <Description("Raised if no matches are found")> Public no_matches As New gfEventClass("no_matches")


    Public Function Execute(<Description("The text to be processed")> ByVal Text As String, _
    <Description("The template to use.  A regular expression, with named fields.")> ByVal Match_Template As String) As eReturnCode

        Execute = eReturnCode.Return_StopProcessingThis
        Try
            Dim iMatches As Integer
            Dim ret As eReturnCode
            Raise_Message(String.Format("{0} TEXT '{1}' TEMPLATE '{2}'", ClassName, PrettySubstring(Text, 50), PrettySubstring(Match_Template, 50)), egfMessageCodes.Information)
            Dim oResults As XmlDocument = TextAnalysis_functions.parseText(Text, Match_Template, iMatches)
            ' When parseText reports no matches, no_matches is raised instead, and its return code
            ' becomes the result.
            If iMatches > 0 Then
                For Each node As XmlNode In oResults.SelectNodes("root/match")
                    SetValuesFromXML(node)
                    ret = Raise_Event(matches_found, Nothing)
                    ' Values are cleared after each event, so fields from one match are not left
                    ' set for the next match's event or after the loop.
                    ClearValuesFromXML(node)
                    ' A handler returning Return_StopProcessingAll ends the loop; ret then holds
                    ' the last handler's code, which is returned as the action's result.
                    If ret = eReturnCode.Return_StopProcessingAll Then Exit For
                Next
            Else
                ret = Raise_Event(no_matches, Nothing)
            End If
            Execute = ret
        Catch ex As Exception
            Raise_Error(FormatError(ex))
        End Try
    End Function

    ''' <summary>
    ''' Each child element's name becomes a Value name and its inner text the value. For example,
    ''' &lt;match&gt;&lt;host&gt;srv1&lt;/host&gt;&lt;port&gt;80&lt;/port&gt;&lt;/match&gt; sets
    ''' host to "srv1" and port to "80".
    ''' </summary>
    Private Function SetValuesFromXML(ByVal oNode As XmlNode)
        For Each oSubnode As XmlNode In oNode
            Raise_SetValue(New gfValueClass(oSubnode.Name), oSubnode.InnerText, False, False)
        Next
    End Function
    ''' <summary>
    ''' Sets every Value named by the node's children to Nothing.
    ''' </summary>
    Private Function ClearValuesFromXML(ByVal oNode As XmlNode)
        For Each oSubnode As XmlNode In oNode
            Raise_SetValue(New gfValueClass(oSubnode.Name), Nothing, False, False)
        Next
    End Function
End Class
