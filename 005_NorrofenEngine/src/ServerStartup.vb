Imports System
Imports System.Reflection
Imports gfInterface

Module ServerStartup


    Private WithEvents moEngine As NORROFENEngine


    Public Sub Main()


        moEngine = New NORROFENEngine
        ' A start that failed (the port taken, say) has been reported; the engine then ends.
        If Not moEngine.Run() Then Environment.Exit(1)
        Console.WriteLine("---- PRESS ENTER TO STOP ENGINE ----")
        ' With no console input (started by the designer, or in the background) it runs until killed.
        If Console.ReadLine() Is Nothing Then System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite)
        moEngine.Close()
        moEngine = Nothing

    End Sub

    Private Sub moEngine_ServerMessage(ByVal sMessage As String) Handles moEngine.ServerMessage
        Console.WriteLine(sMessage)
    End Sub
End Module
