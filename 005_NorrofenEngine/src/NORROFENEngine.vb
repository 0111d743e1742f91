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
    Dim moChannel As IChannel


    ''' <summary>Registers the channel, starts the task manager and publishes it; False if that failed.</summary>
    Function Run() As Boolean

        Try

            System.Threading.Thread.CurrentThread.Name = "NORROFEN Engine"

            'disable custom error handlers for development environment (.net)
            setCustomErrors()

            'register remoting channel
            moChannel = RegisterRemotingChannel()

            moTaskManager = New gfTaskManager
            moTaskManager.Start(Nothing)
            RemotingServices.Marshal(moTaskManager, gfComInterface.gfRemotingSettings.engine_name)

            RaiseEvent ServerMessage("Engine running.")
            Return True

        Catch ex As Exception
            ProcessError(ex)
        End Try

    End Function

    ''' <summary>Stops the tasks and tells the clients that the engine is shutting down.</summary>
    Sub Close()
        moTaskManager.StopServer()
        moTaskManager.CloseServer()
    End Sub

    Private Sub ProcessError(ByVal ex As Exception)
        RaiseEvent ServerMessage("ERROR: " & Utils.FormatError(ex))
    End Sub

    Private Function RegisterRemotingChannel() As IChannel
        RemotingConfiguration.ApplicationName = gfComInterface.gfRemotingSettings.engine_name

        'setup our custom channel
        Dim objSFSP As BinaryServerFormatterSinkProvider = New BinaryServerFormatterSinkProvider
        Dim objCSP As BinaryClientFormatterSinkProvider = New BinaryClientFormatterSinkProvider

        'full serialisation: SubscribeForEvents and Disconnect bring the client's event sink as an ObjRef,
        'which the Low level refuses
        objSFSP.TypeFilterLevel = TypeFilterLevel.Full

        ' Create a Dictionary to add channel properties
        Dim objProps As Hashtable = New Hashtable
        objProps.Add("port", gfComInterface.gfRemotingSettings.engine_port)
        objProps.Add("name", gfComInterface.gfRemotingSettings.engine_name)

        ' Create the channel the settings name
        Dim objChannel As IChannel
        If gfComInterface.gfRemotingSettings.remoting_over_http Then
            objChannel = New HttpChannel(objProps, objCSP, objSFSP)
        Else
            objChannel = New Tcp.TcpChannel(objProps, objCSP, objSFSP)
        End If

        ' Register the channel
        ChannelServices.RegisterChannel(objChannel)
        Return objChannel
    End Function

    Private Sub setCustomErrors()
        ' set remoting to not use custom error modes, so clients get the full exception
        RemotingConfiguration.CustomErrorsMode = CustomErrorsModes.Off
    End Sub

End Class
