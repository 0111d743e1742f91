Imports System.Runtime.Remoting

''' <summary>Starts the engine in this process once, as ServerStartup does, for the tests that talk to it.</summary>
Public Class EngineFixture
    Public ReadOnly Engine As New NorrofenEngine.NORROFENEngine
    Public ReadOnly Messages As New List(Of String)

    Public Sub New()
        AddHandler Engine.ServerMessage, Sub(s) Messages.Add(s)
        Engine.Run()
    End Sub

    ''' <summary>The engine's task manager as a client on this machine gets it.</summary>
    Public Function Client() As igfServerInterface
        Return CType(Activator.GetObject(GetType(igfServerInterface), gfRemotingSettings.getClientToEngineConnectionString("localhost")), igfServerInterface)
    End Function
End Class

<CollectionDefinition("engine")>
Public Class EngineCollection
    Implements ICollectionFixture(Of EngineFixture)
End Class

<Collection("engine")>
Public Class EngineTests
    Private ReadOnly moFixture As EngineFixture

    Public Sub New(ByVal oFixture As EngineFixture)
        moFixture = oFixture
    End Sub

    <Fact>
    Public Sub ClientConnectsAndReadsStatusAndWorkload()
        Assert.Contains("Engine running.", moFixture.Messages)
        Dim oServer As igfServerInterface = moFixture.Client()
        Assert.Equal(eServerStatus.Not_Running, oServer.Connect())
        Assert.Equal(eServerStatus.Not_Running, oServer.GetStatus())
        Assert.StartsWith("<norrofen", oServer.GetWorkloadXML())
    End Sub
End Class
