' Compares two strings by an operator and raises on_true or on_false from the result. do_test
' compares case-insensitively with StrComp. It also handles a comma-separated list for equality, a
' non-empty check, and a wildcard file check through FileExistsWildcard.
Imports gfCore
Imports gfInterface
Imports System.ComponentModel

<Group("Workflow"), Description("Raise an event to indicate if a condition was met or not.")> _
Public Class test
    Inherits gfAction

    <Description("Raised when the test is true")> Public on_true As New gfEventClass("on_true")
    <Description("Raised when the test is false")> Public on_false As New gfEventClass("on_false")

    Public Function Execute(<Description("Value to test")> ByVal Value1 As String, <Description("Operator (=,>,>=,<,<=,exists (tests if a value exists), fileexists (tests if a file exists) "), SettingsFormat("DropDownValues=eq,gt,gte,lt,lte,not,exists,fileexists|DropDownLabels=Equals,Greater Than,Greater Than or Equal,Less Than,Less Than or Equal,Not,Exists,File Exists")> ByVal [Operator] As String, <Description("Value to test against")> ByVal Value2 As String) As eReturnCode
        Try
            Raise_Message(String.Format("{0} {1}{2}{3}", ClassName, Value1, [Operator], Value2), egfMessageCodes.Information)

            ' For an operator it does not know, do_test returns Nothing; CBool turns that into
            ' False, so on_false is raised.
            If CBool(do_test(Value1, [Operator], Value2)) Then
                Me.Raise_Event(on_true)
            Else
                Me.Raise_Event(on_false)
            End If


            Return eReturnCode.Return_KeepProcessing

        Catch ex As Exception
            Raise_Error(Utils.FormatError(ex))
        End Try
    End Function

    Private Function do_test(ByVal value1 As String, ByVal [operator] As String, ByVal value2 As String) As Object

        ' A missing operator is treated as "=". Codes are lowercased, so "EQ" and "eq" behave
        ' alike.
        If [operator] Is Nothing Then [operator] = "="

        [operator] = [operator].ToLower

        Select Case [operator]
            Case "=", "eq"
                ' A list such as "jpg,png" matches when value1 equals any item; a comma in the
                ' first position does not make a list. If no item matches, the Case ends without a
                ' Return, and the resulting Nothing is read as False.
                If value2.IndexOf(",") > 0 Then
                    Dim asValue2() As String = value2.Split(",")

                    For Each value2 In asValue2
                        If StrComp(value1, value2, CompareMethod.Text) = 0 Then
                            Return True
                        End If
                    Next
                Else
                    Return StrComp(value1, value2, CompareMethod.Text) = 0
                End If

            Case ">", "gt"
                ' Comparisons are textual, not numeric. For example, "10" against "9" gives -1
                ' because "1" sorts before "9", so gt is False.
                Return StrComp(value1, value2, CompareMethod.Text) = 1

            Case ">=", "gte"
                Return StrComp(value1, value2, CompareMethod.Text) >= 0

            Case "<", "lt"
                Return (StrComp(value1, value2, CompareMethod.Text) = -1)

            Case "<=", "lte"
                Return (StrComp(value1, value2, CompareMethod.Text) <= 0)

            Case "!", "not"
                Return StrComp(value1, value2, CompareMethod.Text) <> 0

            Case "exists"
                ' exists checks only that value1 is non-empty; value2 is ignored.
                Return (value1.Length > 0)

            Case "fileexists"
                Return FileExistsWildcard(value1)

            ' else, like any operator not listed, returns Nothing, which Execute reads as False.
            Case "else"
                ' Can check if a previous if failed with condition "=""some phrase that can"",else""

        End Select
    End Function

    ''' <summary>
    ''' Splits at the last backslash or slash into folder and pattern, e.g. "C:\in\*.csv" gives "C:\in" and
    ''' "*.csv". With neither, Substring throws, and Execute reports an error.
    ''' </summary>
    Private Function FileExistsWildcard(ByVal sSearchFor As String) As Boolean
        Dim sPath As String = sSearchFor.Substring(0, sSearchFor.LastIndexOfAny("\/".ToCharArray))
        Dim sFilename As String = sSearchFor.Substring(sSearchFor.LastIndexOfAny("\/".ToCharArray) + 1)

        Return System.IO.Directory.GetFiles(sPath, sFilename).Length > 0

    End Function

End Class
