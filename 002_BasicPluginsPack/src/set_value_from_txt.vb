' Reads a text file, splits it by Delimiter and assigns the pieces in order to the comma-separated
' names in Value_Name, with Defaults filling in by position. When the file is missing, every name
' takes its default.
Imports gfCore
Imports gfInterface
Imports System.IO
Imports System.ComponentModel

<Group("Workflow"), Description("Set the value of a Value(s) based on a value(s) in an text file")> _
Public Class set_value_from_txt
    Inherits gfAction


    Public Function Execute(<Description("The Value Types, separated by commas")> ByVal Value_Name As String, _
    <Description("The TXT file to pull the value from")> ByVal Filename As String, _
    <Description("The delimiters for the values")> Optional ByVal Delimiter As String = ",", _
    <Description("Default values separated by ,")> Optional ByVal Defaults As String = "") As eReturnCode

        Dim sValues() As String
        Dim s As String
        Try
            Raise_Message(String.Format("{0} {1} FROM {2}", ClassName, Value_Name, Filename), egfMessageCodes.Information)
            Dim asValueName As String() = Value_Name.Split(",")
            Dim asDefaults As String() = Defaults.Split(",")
            If Not File.Exists(Filename) Then
                sValues = asDefaults
            Else
                Dim sFileContents As String
                Using oReader As StreamReader = IO.File.OpenText(Filename)
                    sFileContents = oReader.ReadToEnd
                End Using
                ' The whole file, line breaks included, is split as one string, so "1,,3" gives
                ' three pieces with the second empty.
                sValues = sFileContents.Split(Delimiter)
            End If


            Dim nCount As Integer
            For nCount = 0 To asValueName.Length - 1
                s = ""
                If nCount < sValues.Length Then
                    s = sValues(nCount)
                End If
                ' An empty or missing piece takes the default at the same position. For example,
                ' names "a,b,c", file "1,,3" and defaults "x,y,z" give a=1, b=y, c=3. A name with
                ' neither a piece nor a default is set to "".
                If s.Length = 0 AndAlso nCount < asDefaults.Length Then
                    s = asDefaults(nCount)
                End If
                Raise_SetValue(New gfValueClass(asValueName(nCount)), s)


            Next


            Return eReturnCode.Return_KeepProcessing

        Catch ex As Exception
            ' Failures are logged as error messages and are not raised through Raise_Error.
            Raise_Message(String.Format("{0} {1}", ClassName, Utils.FormatError(ex)), egfMessageCodes.ERR)

        End Try
    End Function
End Class
