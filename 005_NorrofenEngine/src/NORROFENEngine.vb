Imports System
Imports System.Collections
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Http
Imports System.Runtime.Serialization.Formatters
Imports System.Reflection
Imports gfCore
Imports gfInterface

Public Class NORROFENEngine


    Public Event ServerMessage(ByVal sMessage As String)

    Dim moTaskManager As gfTaskManager
    Dim moChannel As Object


    Sub New()

        Try

            System.Threading.Thread.CurrentThread.Name = "NORROFEN Engine"

            'disable custom error handlers for development environment (.net)
            setCustomErrors()

            'register remoting channel
            moChannel = RegisterRemotingChannel()

            moTaskManager = New gfTaskManager
            moTaskManager.Start(Nothing)
            RemotingServices.Marshal(moTaskManager, "NORROFENEngine")

            RaiseEvent ServerMessage("Engine running.")

        Catch ex As Exception
            ProcessError(ex)
        End Try

    End Sub

    Private Sub ProcessError(ByVal ex As Exception)
        RaiseEvent ServerMessage("ERROR: " & Utils.FormatError(ex))
    End Sub

    Private Function RegisterRemotingChannel()
        RemotingConfiguration.ApplicationName = "NORROFENEngine"

        'setup our custom channel
        Dim objSFSP As BinaryServerFormatterSinkProvider = New BinaryServerFormatterSinkProvider
        Dim objCSP As BinaryClientFormatterSinkProvider = New BinaryClientFormatterSinkProvider

        'allow for full serialisation of objects
        objSFSP.TypeFilterLevel = TypeFilterLevel.Full

        ' Create a Dictionary to add channel properties
        Dim objProps As Hashtable = New Hashtable
        objProps.Add("port", 59153)
        objProps.Add("name", "NORROFENEngine")

        ' Create the channel
        Dim objChannel As HttpChannel = New HttpChannel(objProps, objCSP, objSFSP)

        ' Register the channel
        ChannelServices.RegisterChannel(objChannel)
    End Function

    Private Function setCustomErrors()
        ' set remoting to not use custom error modes by altering the value of the internal member
        Dim rcAssem As System.Reflection.Assembly
        Dim rChConfigHandlerType As System.Type
        Dim rChCustomErrorsCurrentModeType As System.Type
        Dim rChErrorMode As FieldInfo
        Dim rChErrorModeOFF As FieldInfo
        Dim rcErrorsCurrentModeOFF As Object
        rcAssem = System.Reflection.Assembly.GetAssembly(GetType(RemotingConfiguration))
        rChConfigHandlerType = rcAssem.GetType("System.Runtime.Remoting.RemotingConfigHandler")
        rChCustomErrorsCurrentModeType = rcAssem.GetType("System.Runtime.Remoting.CustomErrorsModes")
        rChErrorMode = rChConfigHandlerType.GetField("_errorMode", BindingFlags.Static Or BindingFlags.NonPublic)
        rChErrorModeOFF = rChCustomErrorsCurrentModeType.GetField("Off")
        rcErrorsCurrentModeOFF = rChErrorModeOFF.GetValue(Nothing)
        rChErrorMode.SetValue(Nothing, rcErrorsCurrentModeOFF)
    End Function

End Class
