Imports System.Reflection

''' <summary>
''' Finds the plug-in types in the assemblies of the plug-in folder.
''' </summary>
Public Class PluginUtils

    ''' <summary>The folder whose *.dll files are searched (set before LoadPluginTypes).</summary>
    Public Shared FullTrustPath As String

    ''' <summary>
    ''' Loads each assembly of FullTrustPath and returns, for each criterion, its public concrete
    ''' types that match: always an array, empty when nothing matches. An assembly that cannot be
    ''' loaded is skipped.
    ''' </summary>
    Public Shared Sub LoadPluginTypes(ByVal eTrust As PluginTrustLevel, _
                                      ByVal eCriteria1 As PluginCriteria, ByVal oBase1 As Type, ByRef aTypes1() As Type, _
                                      ByVal eCriteria2 As PluginCriteria, ByVal oBase2 As Type, ByRef aTypes2() As Type)
        Dim alTypes1 As New ArrayList
        Dim alTypes2 As New ArrayList

        If FullTrustPath IsNot Nothing AndAlso IO.Directory.Exists(FullTrustPath) Then
            For Each sFile As String In IO.Directory.GetFiles(FullTrustPath, "*.dll")
                Try
                    For Each oType As Type In Assembly.LoadFrom(sFile).GetExportedTypes
                        If oType.IsClass AndAlso Not oType.IsAbstract Then
                            If Matches(oType, eCriteria1, oBase1) Then alTypes1.Add(oType)
                            If Matches(oType, eCriteria2, oBase2) Then alTypes2.Add(oType)
                        End If
                    Next
                Catch ex As Exception
                    Console.WriteLine("Plug-in assembly " & sFile & " not loaded: " & ex.Message)
                End Try
            Next
        End If

        aTypes1 = CType(alTypes1.ToArray(GetType(Type)), Type())
        aTypes2 = CType(alTypes2.ToArray(GetType(Type)), Type())
    End Sub

    Private Shared Function Matches(ByVal oType As Type, ByVal eCriteria As PluginCriteria, ByVal oBase As Type) As Boolean
        Select Case eCriteria
            Case PluginCriteria.BaseClass : Return oType.IsSubclassOf(oBase)
            Case PluginCriteria.Interface : Return oBase.IsAssignableFrom(oType)
            Case PluginCriteria.CustomAttribute : Return oType.IsDefined(oBase, False)
        End Select
        Return False
    End Function

End Class
