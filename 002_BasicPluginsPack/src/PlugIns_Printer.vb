Imports Microsoft.VisualBasic
Imports System.Drawing.Printing

''' <summary>
''' Declares a public class that defines no members of its own.
''' </summary>
Public Class PlugIns_Printer
End Class
