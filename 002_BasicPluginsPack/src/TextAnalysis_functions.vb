Imports System.Text.RegularExpressions
Imports System.Xml
Imports gfInterface.Utils

Public Class TextAnalysis_functions


    Public Shared Function parseText(ByVal sText As String, ByVal sMatchPattern As String, ByRef iCount As Integer) As XmlDocument
        'parses text according to expression
        'returns XML document containing matches.
        'PCRE syntax for match pattern. Literals from [  \ ^ $ . [ ] | ( ) ? * + {  } turn into working expressions.
        Dim i As Integer
        Dim asGroupNames() As String
        Dim oParseExpr As Regex
        Dim oMatch As Match
        Dim oMatches As MatchCollection
        Try
            oParseExpr = New Regex(sMatchPattern, RegexOptions.IgnoreCase)
            asGroupNames = oParseExpr.GetGroupNames
            oMatches = oParseExpr.Matches(sText)
        Catch
            Throw New Exception("Cannot parse the Match Pattern '" & sMatchPattern & "'")
        End Try


        Dim oWriter As XmlTextWriter = GetInMemoryXMLWriter()

        With oWriter
            Dim sTag As String
            Dim sValue As String
            .WriteStartDocument(True)
            .WriteStartElement("root")
            iCount = oMatches.Count
            If oMatches.Count > 0 Then
                For Each oMatch In oMatches
                    .WriteStartElement("match")
                    For i = 0 To asGroupNames.Length - 1
                        If asGroupNames(i) = "0" Then
                            sTag = "all"
                        ElseIf IsNumeric(asGroupNames(i)) Then
                            ' An unnamed group is no field, and "1" is no XML name.
                            Continue For
                        Else
                            sTag = asGroupNames(i)
                        End If
                        sValue = oMatch.Groups(asGroupNames(i)).Value
                        .WriteStartElement(sTag)
                        .WriteString(sValue)
                        .WriteEndElement()

                    Next

                    .WriteEndElement()
                Next
            End If
            .WriteEndElement()
            .WriteEndDocument()
        End With

        'Convert back into an xmldocument, ready for parsing into tables
        parseText = ConvertXmlTextWriterToXMLDocument(oWriter)

    End Function

    Public Shared Function parseText2XML(ByVal sText As String, _
                                        ByVal sParseExpr As String, _
                                        ByRef iCount As Integer) As XmlDocument
        'parses text according to expression
        'returns XML document containing matches.
        'The PageParseExpr cannot contain literal (outside macros) of the following : 
        '  \ ^ $ . [ ] | ( ) ? * + { }
        'So we add escape sequences \ before \ ^ $ . ( ) ? * +
        Const bOPTIONS As RegexOptions = RegexOptions.ExplicitCapture Or RegexOptions.Singleline

        Dim sRegex As String
        Try
            'First, look for regex special chars and escape them (\^$.()?*+)
            sRegex = Regex.Replace(sParseExpr, "[\(\)\^\+\*\?\.\$\\]", "\$0", bOPTIONS)
            'Now replace the <ignore> macro with a non-capturing match (?: )
            'Sorry....the <ignore> macro is deprecated - now {ignore}.
            sRegex = Regex.Replace(sRegex, "{ignore}", "(?:.*?)", bOPTIONS)
            'replace {fieldname} with (?<fieldname>.*?)
            sRegex = Regex.Replace(sRegex, "{(?<field>[A-Za-z_]*?)}", "(?<${field}>.*?)", bOPTIONS)
        Catch ex As Exception
            Throw New Exception("The search string is not properly formatted", ex)
        End Try
        Dim oParseExpr As Regex
        Try
            oParseExpr = New Regex(sRegex, bOPTIONS)
        Catch ex As Exception
            Throw New Exception("The search string contains an invalid search pattern", ex)
        End Try

        Dim getMacros As Regex = New Regex("{(?<macro>[A-Za-z_]*?)}", bOPTIONS)
        Dim allMacros As MatchCollection = getMacros.Matches(sParseExpr)
        'find all matching instances in the source text
        Dim oMatches As MatchCollection = oParseExpr.Matches(sText)

        Dim oXW As XmlTextWriter = gfInterface.Utils.GetInMemoryXMLWriter

        With oXW
            Dim sTag As String
            .WriteStartDocument(True)
            .WriteStartElement("root")
            iCount = oMatches.Count
            For Each oMatch As Match In oMatches
                .WriteStartElement("match")
                For Each oMacroMatch As Match In allMacros
                    sTag = oMacroMatch.Value
                    'Remove brackets
                    sTag = sTag.Substring(1, sTag.Length - 2)
                    .WriteStartElement(sTag)
                    .WriteString(oMatch.Groups(sTag).Value)
                    .WriteEndElement()
                Next
                .WriteEndElement()
            Next
            .WriteEndElement()
            .WriteEndDocument()
        End With

        parseText2XML = ConvertXmlTextWriterToXMLDocument(oXW)

    End Function

End Class
