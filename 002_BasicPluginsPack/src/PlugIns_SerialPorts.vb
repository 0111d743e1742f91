Imports Microsoft.VisualBasic
Imports System.IO.Ports
Imports gfCore


''' <summary>
''' Declares a public class that defines no members of its own.
''' </summary>
Public Class PlugIns_SerialPorts


End Class
