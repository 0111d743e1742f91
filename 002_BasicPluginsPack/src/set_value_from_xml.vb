' Loads an XML file, evaluates an XPath against it and assigns the inner text of the first
' matching node to the named value.
Imports gfCore
Imports gfInterface
Imports System.Xml
Imports System.IO
Imports System.ComponentModel

<Group("Workflow"), Description("Set the value of a Value based on a value in an XML file")> _
Public Class set_value_from_xml
    Inherits gfAction

    Public Function Execute(<Description("Value Type to set")> ByVal Value_Name As String, <Description("The XML file to pull the value from")> ByVal Filename As String, <Description("Xpath which will return Value's new value")> ByVal XPath As String, <Description("True indicates the value should be updated globally.")> Optional ByVal [Global] As Boolean = False) As eReturnCode

        Try
            Raise_Message(String.Format("{0} {1} {2} FROM {3}", ClassName, Value_Name, XPath, Filename), egfMessageCodes.Information)
            Dim oDoc As New XmlDocument
            ' With no resolver, Load does not fetch any external DTD or entity the file refers to.
            oDoc.XmlResolver = Nothing
            oDoc.Load(Filename)
            ' SelectSingleNode returns only the first match in document order. With no match it
            ' returns Nothing, the InnerText access then throws, and the general Catch logs this
            ' as an error.
            Dim oNode As XmlNode = oDoc.SelectSingleNode(XPath)
            Raise_SetValue(New gfValueClass(Value_Name), oNode.InnerText)

            Return gfAction.eReturnCode.Return_KeepProcessing

        Catch ex As XmlException
            Raise_Message(String.Format("{0} {1}", ClassName, Utils.FormatError(ex)), egfMessageCodes.ERR)
        Catch ex As Exception
            Raise_Message(String.Format("{0} {1}", ClassName, Utils.FormatError(ex)), egfMessageCodes.ERR)

        End Try
    End Function
End Class
