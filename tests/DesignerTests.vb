Imports gfUserInterface

''' <summary>The designer's own classes, joined as frmMain joins them.</summary>
<Collection("designer")>
Public Class DesignerTests

    <Fact>
    Public Sub VirtualServerFillsToolboxAndDrawsItsWorkload()
        Using frm As New frmMain
            Dim hWnd As IntPtr = frm.Handle ' the connection finishes through Invoke on this window
            Dim oManager As New uiServerConnectionManager(frm, frm.Toolbox, frm.panFlowchart)
            ' A virtual server as the manager's _ConnectServer makes it (ConnectServer would also
            ' save the config beside the test host).
            Dim oServer As New uiServer(oManager, "designer-test", frm, frm.panFlowchart, "tcp", True)
            Dim bComplete As Boolean = False
            AddHandler oServer.gfMessage, Sub(sText, eCode) bComplete = bComplete OrElse eCode = egfMessageCodes.Success
            oServer.Connect()
            Dim dtUntil As Date = Now.AddSeconds(30)
            Do Until (oServer.ConnectionReturned AndAlso (bComplete OrElse Not oServer.IsConnectionValid)) OrElse Now > dtUntil
                Application.DoEvents()
            Loop
            Assert.True(bComplete, oServer.ConnectionStatus)

            ' Every plug-in the server sent stands in the toolbox, under a tab of its group.
            Dim oPlugins As New Xml.XmlDocument
            oPlugins.LoadXml(oManager.PluginManager.GetXML)
            Assert.NotEmpty(oPlugins.DocumentElement.ChildNodes)
            For Each oNode As Xml.XmlNode In oPlugins.DocumentElement.ChildNodes
                Dim sName As String = oNode.Attributes("name").Value
                Assert.True(frm.Toolbox.ContainsItem(sName), sName)
                Assert.True(frm.Toolbox.GetTabByName(oManager.PluginManager.GetPlugIn(sName).Group) >= 0, sName)
            Next

            ' The empty workload draws the server's box.
            Assert.Equal(0, oServer.TaskCount)
            Using bmp As New Bitmap(400, 200), g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.White)
                oServer.CalculatePositions(New Point(0, 0))
                oServer.Paint(g, Nothing, Nothing)
                Assert.Equal(ui.server_box_color.ToArgb, bmp.GetPixel(60, 40).ToArgb)
            End Using
            oServer.Disconnect(True)
            oManager.UnregisterRemotingEventsChannels()
        End Using
    End Sub

    <Fact>
    Public Sub FreshInstallIsUnregisteredOnTrial()
        Dim dtExpiry As Date
        Assert.Equal(Registration.eRegistrationState.unregistered, Registration.getRegistrationState(dtExpiry))
        Assert.InRange(dtExpiry, Now, Now.AddDays(32))
    End Sub

End Class
