Imports Microsoft.VisualBasic
Imports System.IO.FileInfo

''' <summary>
''' Declares a public class that defines no members of its own.
''' </summary>
Public Class PlugIns_Permissions
End Class
