''' <summary>
''' Keeps the list of engine servers the workspace is connected to, and acts as the root drawing
''' element that lays out, paints, hit-tests and commands them. Server names are read from a
''' per-machine XML file beside the executable when the manager is built. ConnectAllServers connects
''' every listed server, ConnectServer adds one at a time, and the file is rewritten after each
''' single connect or remove. Each server's message, status, repaint and state events are forwarded
''' through this class's own events, and a two-second timer polls for servers whose connection has
''' not returned, giving up after ten ticks. Most operations turn errors into gfMessage events
''' instead of throwing, and a remoting channel is registered at construction to receive events sent
''' back by the engine.
''' </summary>
Friend Class uiServerConnectionManager
    Inherits uiElement

    ' Fired when the collection of iufconnections to the Server has changed
    Public Event gfServerStateChanged(ByVal sServer As String, ByVal eState As server_states)

    ' Repaint the element from the collection
    Public Event gfRepaintElement(ByRef oElement As uiElement)

    ' Send status messages to the workspace manager
    Public Event gfStatusMessage(ByVal sText As String)

    ' pass through All messages to the workspace manager
    Public Event gfMessage(ByVal sText As String, ByVal eMessageCode As gfInterface.egfMessageCodes)

    ''' <summary>
    ''' Assigning a new Timer to this WithEvents field attaches moTimer_Elapsed through its Handles
    ''' clause, and setting it to Nothing detaches it; that is how the polling loop starts and ends.
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread.
    ''' </summary>
    Private WithEvents moTimer As System.Timers.Timer
    ''' <summary>
    ''' Only one of the two channels is set, chosen by remoting_over_http in
    ''' RegisterRemotingEventsChannels; the other stays Nothing.
    ''' </summary>
    Private moRemotingChannelTCP As System.Runtime.Remoting.Channels.Tcp.TcpChannel
    Private moRemotingChannelHTTP As System.Runtime.Remoting.Channels.Http.HttpChannel

    ''' <summary>
    ''' Synchronized because the pool-thread timer reads the list while the window thread adds and
    ''' removes servers; its SyncRoot also guards creating and stopping the timer.
    ''' </summary>
    Private malServers As ArrayList = ArrayList.Synchronized(New ArrayList)
    ''' <summary>
    ''' Loaded once in the constructor and read by ConnectAllServers; SaveConfig writes the file
    ''' from a separate document and does not update this one.
    ''' </summary>
    Private moConfigXML As Xml.XmlDocument
    Private msMachineName As String
    Private mbConnected As Boolean = False
    Private moMainForm As frmMain
    Private mpanFlowchart As Panel
    Private moPlugInManager As uiPlugInManager
    ''' <summary>
    ''' Ticks left before servers still waiting are aborted; reset to 10 only when a stopped timer
    ''' is started.
    ''' </summary>
    Private miRetriesLeft As Int32

    Public Sub New(ByRef frmMainForm As frmMain, ByRef oToolbox As ToolboxControl.Toolbox, ByRef panFlowchart As Panel)
        moMainForm = frmMainForm
        moPlugInManager = New uiPlugInManager(oToolbox)
        mpanFlowchart = panFlowchart
        msMachineName = System.Net.Dns.GetHostName
        ' msMachineName must already be set here, since ConfigFilename builds the file name from
        ' it.
        LoadConfig()

        ' Registered once per instance, and only released by UnregisterRemotingEventsChannels.
        RegisterRemotingEventsChannels()

    End Sub

    Private Sub LoadConfig()
        Dim sFilename As String = ConfigFilename
        moConfigXML = New Xml.XmlDocument

        If System.IO.File.Exists(sFilename) Then
            moConfigXML.Load(sFilename)
        Else
            ' With no file, an empty root element is loaded, so the server query in
            ' ConnectAllServers finds nothing and no server is connected.
            moConfigXML.LoadXml("<norrofen/>")
        End If
    End Sub
    ''' <summary>
    ''' Rewrites the whole file from the current list, in list order, storing each server's name and
    ''' local flag; CStr writes the flag as True or False. No connection attribute is written, so
    ''' ConnectAllServers gives these servers its tcp default on the next start.
    ''' </summary>
    Public Sub SaveConfig()
        Dim oXML As Xml.XmlDocument
        Dim oXMLWriter As Xml.XmlTextWriter = gfInterface.Utils.GetInMemoryXMLWriter
        oXMLWriter.WriteStartElement("norrofen")
        For Each oServer As uiServer In malServers
            oXMLWriter.WriteStartElement("server")
            oXMLWriter.WriteAttributeString("name", oServer.Name)
            oXMLWriter.WriteAttributeString("local", CStr(oServer.Local))
            oXMLWriter.WriteEndElement()
        Next
        oXMLWriter.WriteEndElement()
        oXML = gfInterface.Utils.ConvertXmlTextWriterToXMLDocument(oXMLWriter)
        oXML.Save(ConfigFilename)
    End Sub

    Private ReadOnly Property ConfigFilename() As String
        Get
            ' For a host named ws01 this gives ws01-config.xml in the executable's folder, so each
            ' machine sharing that folder keeps its own list.
            Return System.IO.Path.Combine(System.IO.Path.GetFullPath(System.IO.Path.GetDirectoryName(Application.ExecutablePath)), msMachineName & "-config.xml")
        End Get
    End Property

    ''' <summary>
    ''' Connects each server element in document order through _ConnectServer, whose Connect can
    ''' block. Unlike ConnectServer, there is no duplicate-name check, prompt or save. The timer
    ''' starts only after every Connect has returned, and the result is always True.
    ''' </summary>
    Public Function ConnectAllServers() As Boolean
        Dim bResult As Boolean = False

        Dim oNode As Xml.XmlNode
        Dim oServers As Xml.XmlNodeList
        oServers = moConfigXML.SelectNodes("/norrofen/server")
        For Each oNode In oServers
            ' Missing attributes fall back to an empty name, tcp, and false.
            _ConnectServer(gfInterface.Utils.safeGetStrAttribute(oNode, "name", ""), gfInterface.Utils.safeGetStrAttribute(oNode, "connection", "tcp"), gfInterface.Utils.safeGetBoolAttribute(oNode, "local", "false"))
        Next
        mbConnected = True

        StartTimoutTimer()

        bResult = True

        ' Passes Nothing instead of a single element, once all servers have been added.
        RaiseEvent gfRepaintElement(Nothing)

        Return bResult
    End Function


    ''' <summary>
    ''' Names are compared case-insensitively through GetServerByName, so HOST1 and host1 count as
    ''' the same server. Returns False when the name is already listed, when the user declines to
    ''' start a missing local engine, or when starting it fails. Only on success is the timer
    ''' started and the file saved.
    ''' </summary>
    Public Function ConnectServer(ByVal sServer As String, ByVal sConnectionProtocol As String, ByVal bVirtual As Boolean) As Boolean
        Dim bResult As Boolean = False

        If Me.GetServerByName(sServer) Is Nothing Then

            ' On the Desktop edition every server is created with bVirtual True, whatever the
            ' caller passed.
            If ui.edition = ui.eEdition.Desktop Then
                ' the Desktop version is local servers only. 
                bVirtual = True
            Else
                ' Outside Desktop, a name equal to this machine's host name forces bVirtual False
                ' and triggers the local-engine check; any other name keeps the caller's value.
                If sServer.ToLower = System.Net.Dns.GetHostName.ToLower Then
                    bVirtual = False

                    ' if there is no Engine running, start a local one
                    If Not ui.IsEngineRunning(moMainForm) Then
                        If MsgBox("The NORROFEN Engine is not running on this machine." & vbCrLf & "Would you like to start it now?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, Nothing) = MsgBoxResult.Yes Then
                            If ui.StartEngine Then
                                MsgBox("To start the NORROFEN Engine with this machine, add a short-cut to NORROFENEngine.exe into the Start Up menu", MsgBoxStyle.Information + MsgBoxStyle.OkOnly)
                            Else
                                MsgBox("Was not able to start the NORROFEN Engine on this machine.  Please check the installation is correct, and the licence has not expired.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
                                Exit Function
                            End If
                        Else
                            ' Declining returns False and adds nothing to the list.
                            Exit Function
                        End If
                    End If
                End If
            End If

            _ConnectServer(sServer, sConnectionProtocol, bVirtual)

            ' If the timer is already running from an earlier connect, it and its remaining
            ' retries are left alone, so the new server gets only the time that is left.
            StartTimoutTimer()

            SaveConfig()

            bResult = True
        Else
            MsgBox("Already connected to server " & sServer & ".", MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Connect to Server")
        End If

        Return bResult
    End Function
    ''' <summary>
    ''' Adds the server to the list and hooks its events before Connect, so messages raised while
    ''' connecting are already forwarded and the timer can see the pending server.
    ''' </summary>
    Private Function _ConnectServer(ByVal sServer As String, ByVal sConnectionProtocol As String, ByVal bLocalServer As Boolean) As Boolean
        Dim oSvr As uiServer
        oSvr = New uiServer(Me, sServer, moMainForm, mpanFlowchart, sConnectionProtocol, bLocalServer)

        AddServerToList(oSvr)

        ' this can take a while
        oSvr.Connect()

    End Function

    ''' <summary>
    ''' Linear, case-insensitive search that falls out of the loop returning Nothing when no name
    ''' matches, which ConnectServer takes to mean not yet connected.
    ''' </summary>
    Public Function GetServerByName(ByVal sServer As String) As uiServer
        Dim oSvr As uiServer

        sServer = sServer.ToLower

        For Each oSvr In malServers
            If oSvr.Name.ToLower = sServer Then
                Return oSvr
            End If
        Next

    End Function

    ''' <summary>
    ''' Walks the list from the end because _RemoveServer removes each entry, and going backward
    ''' keeps the remaining indices valid. The file is not rewritten, so ConnectAllServers
    ''' reconnects the same servers next time.
    ''' </summary>
    Public Function DisconnectAllServers() As Boolean
        Dim bResult As Boolean = True
        Dim oSvr As uiServer

        ' Each server is tried on its own, so one that fails leaves the rest to be disconnected.
        For iLoop As Int32 = malServers.Count - 1 To 0 Step -1
            Try

                oSvr = malServers.Item(iLoop)
                _RemoveServer(oSvr)

            Catch e As Exception
                RaiseError(e)
                bResult = False
            End Try
        Next

        Return bResult
    End Function

    ''' <summary>
    ''' Saving afterward leaves the removed server out of the file, so it is not reconnected on the
    ''' next start.
    ''' </summary>
    Public Sub RemoveServer(ByVal oServer As uiServer)

        _RemoveServer(oServer)

        SaveConfig()

    End Sub

    ''' <summary>
    ''' Disconnects first, then detaches the forwarding handlers and drops the server from the list,
    ''' then deletes its element, and finally asks for a repaint so the window stops drawing it.
    ''' </summary>
    Private Sub _RemoveServer(ByVal oServer As uiServer)
        ' remove a server by name
        oServer.Disconnect(True)
        RemoveServerFromList(oServer)
        oServer.DeleteElement()

        ' notify UI if it has not yet been informed
        RaiseEvent gfRepaintElement(Nothing)

    End Sub

    Private Sub AddServerToList(ByVal oServer As uiServer)
        ' add items to the server list
        malServers.Add(oServer)
        ' These forward each server's events through this class's events. RemoveServerFromList
        ' must detach the same four handlers, or a removed server's events still reach the
        ' workspace.
        AddHandler oServer.gfMessage, AddressOf moServer_gfMessage
        AddHandler oServer.gfStatusMessage, AddressOf moServer_gfStatusMessage
        AddHandler oServer.gfRepaintElement, AddressOf moServer_gfRepaintElement
        AddHandler oServer.gfServerStateChanged, AddressOf moServer_gfServerStateChanged
    End Sub

    Private Sub RemoveServerFromList(ByVal oServer As uiServer)
        ' remove items from the server list
        malServers.Remove(oServer)
        RemoveHandler oServer.gfMessage, AddressOf moServer_gfMessage
        RemoveHandler oServer.gfStatusMessage, AddressOf moServer_gfStatusMessage
        RemoveHandler oServer.gfRepaintElement, AddressOf moServer_gfRepaintElement
        RemoveHandler oServer.gfServerStateChanged, AddressOf moServer_gfServerStateChanged
    End Sub

    ' watch out for servers that do not come online in a resonable time
    Private Sub StartTimoutTimer()
        ' Shares the lock with moTimer_Elapsed, which stops and clears the timer on a pool thread.
        SyncLock malServers.SyncRoot
            If moTimer Is Nothing Then
                ' A 2000 ms interval with 10 retries gives servers about 20 seconds to return
                ' before they are aborted.
                moTimer = New Timers.Timer(2000)
            End If

            ' The retry count is reset only when the timer is not already running.
            If Not moTimer.Enabled Then
                miRetriesLeft = 10
                moTimer.Start()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Each tick disables the timer, counts down, checks a snapshot of the servers, then stops or
    ''' re-enables. Example: with one server still pending, ticks report 9, 8 and so on. On the
    ''' tenth tick miRetriesLeft reaches 0, AbortOperation is called on that server, the timer is
    ''' stopped and cleared, and the time-out message is sent.
    ''' </summary>
    Private Sub moTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles moTimer.Elapsed
        Dim bAllConnected As Boolean = True
        Dim bAllConnectionsOK As Boolean = True
        Dim oServer As uiServer

        ' Disabling first keeps a slow pass from overlapping the next tick; the Finally block
        ' turns the timer back on unless it was cleared.
        moTimer.Enabled = False

        miRetriesLeft -= 1

        ' check for un-connected listeners
        Try
            ' ToArray takes a snapshot, so the loop is not disturbed by servers added or removed
            ' on another thread.
            For Each oServer In malServers.ToArray()
                ' look for server that may have had their connections broken
                If oServer.ConnectionReturned Then
                    If Not oServer.IsConnectionValid Then
                        bAllConnectionsOK = False
                    End If
                Else ' still awaiting connection return
                    bAllConnected = False
                    If miRetriesLeft = 0 Then ' no more times to wait, abort
                        oServer.AbortOperation()
                    End If
                End If
            Next

            SyncLock malServers.SyncRoot
                ' Stops once every server has returned or the retries are spent. Clearing the
                ' WithEvents field also detaches this handler, and the next StartTimoutTimer
                ' creates a fresh timer.
                If bAllConnected Or miRetriesLeft = 0 Then
                    moTimer.Stop()
                    moTimer = Nothing
                End If
            End SyncLock

            If bAllConnected Then
                ' bAllConnected is tested first, so if everything returned on the last tick, the
                ' all-returned message is sent instead of the time-out one.
                RaiseEvent gfStatusMessage("All connections returned " & IIf(bAllConnectionsOK, "OK", "but some couldn't be connected."))
            ElseIf miRetriesLeft = 0 Then
                RaiseEvent gfStatusMessage("Some servers could not be connected in a reasonable time.")
            Else
                RaiseEvent gfStatusMessage("Still waiting for some connections to return. " & CStr(miRetriesLeft) & " retries remain.")
            End If


        Catch ex As Exception
            ' a timer is running outside the main thread where errors can not be propagated
            ' return them _ even if the timer is running
        Finally
            ' A timer still waiting is re-enabled for another 2000 ms, even when the loop threw,
            ' and the same retry count carries on.
            If Not moTimer Is Nothing Then
                moTimer.Enabled = True
            End If
        End Try
    End Sub

    ''' <summary>
    ''' These handlers re-raise server events as this class's own. An exception thrown by a
    ''' subscriber is shown through ui.PresentError instead of going back into the server.
    ''' </summary>
    Private Sub moServer_gfRepaintElement(ByRef oElement As uiElement)
        Try
            RaiseEvent gfRepaintElement(oElement)
        Catch ex As Exception
            ui.PresentError(ex, "", "")
        End Try
    End Sub

    Private Sub moServer_gfMessage(ByVal sText As String, ByVal eMessageCode As gfInterface.egfMessageCodes)
        Try
            RaiseEvent gfMessage(sText, eMessageCode)
        Catch ex As Exception
            ui.PresentError(ex, "", "")
        End Try
    End Sub

    Private Sub moServer_gfStatusMessage(ByVal sText As String)
        Try
            RaiseEvent gfStatusMessage(sText)
        Catch ex As Exception
            ui.PresentError(ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Raises a repaint with no particular element, the same request the manager makes after
    ''' connecting or removing servers.
    ''' </summary>
    Private Sub moServer_gfResizePannel()
        Try
            RaiseEvent gfRepaintElement(Nothing)
        Catch ex As Exception
            ui.PresentError(ex, "", "")
        End Try
    End Sub

    Private Sub moServer_gfServerStateChanged(ByVal sServer As String, ByVal eState As server_states)
        Try
            ' Servers raise this on remoting and pool threads too; the window's handlers draw, so
            ' they run on the window's thread.
            If moMainForm IsNot Nothing AndAlso moMainForm.InvokeRequired Then
                ' BeginInvoke queues this same method on the window's thread and returns at once.
                ' There InvokeRequired is false, so the second pass raises the event. With no
                ' form, the event is raised on the calling thread.
                moMainForm.BeginInvoke(New Action(Of String, server_states)(AddressOf moServer_gfServerStateChanged), sServer, eState)
                Return
            End If

            RaiseEvent gfServerStateChanged(sServer, eState)

        Catch ex As Exception
            ui.PresentError(ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Appends one block per server with its name, connection status, last known status and
    ''' workflow XML, then the plug-in manager's XML or a note that it is missing.
    ''' </summary>
    Public Sub Report(ByRef sbReport As System.Text.StringBuilder)
        sbReport.Append("Server Manager reports:" & vbCrLf)

        sbReport.Append(" Referenced Servers:" & vbCrLf)

        For Each oServer As uiServer In malServers
            sbReport.Append(" " & oServer.Name & vbCrLf)
            sbReport.Append(" Status:" & oServer.ConnectionStatus & vbCrLf)
            sbReport.Append(" Last known server status:" & oServer.LastKnowServerStatus & vbCrLf)
            sbReport.Append(" Workflow:" & vbCrLf)
            sbReport.Append("  " & oServer.getXML & vbCrLf)
            sbReport.Append("-----------------" & vbCrLf)
        Next

        If moPlugInManager Is Nothing Then
            sbReport.Append(" Plug-in manager was nothing" & vbCrLf)
        Else
            sbReport.Append(moPlugInManager.GetXML)
        End If

    End Sub

    ''' <summary>
    ''' Sums each server's TaskCount; an exception is reported through gfMessage.
    ''' </summary>
    Public ReadOnly Property TaskCount() As Int32
        Get
            Dim iCount As Int32 = 0
            Try
                For Each oServer As uiServer In malServers
                    iCount += oServer.TaskCount
                Next

                Return iCount

            Catch ex As Exception
                RaiseError(ex)
            End Try

        End Get
    End Property

    Public ReadOnly Property PluginManager() As uiPlugInManager
        Get
            Return moPlugInManager
        End Get
    End Property

    ''' <summary>
    ''' Forwards Blink to every server with the same panel, and returns True once all have been
    ''' called.
    ''' </summary>
    Public Overrides Function Blink(ByVal panFlowchart As Panel) As Boolean
        Try
            For Each oServer As uiServer In malServers
                oServer.Blink(panFlowchart)
            Next

            Return True

        Catch ex As Exception
            RaiseError(ex)

        End Try
    End Function

    ''' <summary>
    ''' A single Try wraps the loop, so an exception from one server skips the servers after it,
    ''' unlike DisconnectAllServers, which catches per server.
    ''' </summary>
    Public Sub UpdateAllServers()
        Try
            For Each oServer As uiServer In malServers
                oServer.UpdateServer()
            Next
        Catch ex As Exception
            RaiseError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as UpdateAllServers: starting stops at the first server that throws.
    ''' </summary>
    Public Sub StartAllServers()
        Try
            For Each oServer As uiServer In malServers
                oServer.StartServer()
            Next
        Catch ex As Exception
            RaiseError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Same pattern: stopping stops at the first server that throws.
    ''' </summary>
    Public Sub StopAllServers()
        Try
            For Each oServer As uiServer In malServers
                oServer.StopServer()
            Next
        Catch ex As Exception
            RaiseError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' True unless some server's last known status is exactly "Running". An empty list gives True,
    ''' and so does an exception raised before any running server is found.
    ''' </summary>
    Public ReadOnly Property AllStopped() As Boolean
        Get
            Dim bResult As Boolean = False
            Try
                For Each oServer As uiServer In malServers
                    If oServer.LastKnowServerStatus = "Running" Then
                        bResult = True
                    End If
                Next

            Catch ex As Exception
                RaiseError(ex)
            End Try

            Return Not bResult
        End Get
    End Property

    ''' <summary>
    ''' Returns the first server's hit in list order. When no server is hit, the manager itself is
    ''' returned, so a click on empty canvas lands here and gets the Connect item from
    ''' CreateContextMenu.
    ''' </summary>
    Public Overrides Function IsOver(ByVal ptPosition As System.Drawing.PointF, ByRef oDrawOptions As uiDrawOptions) As uiElement
        Try
            For Each oServer As uiServer In malServers
                Dim oResult As uiElement
                oResult = oServer.IsOver(ptPosition, oDrawOptions)
                If Not oResult Is Nothing Then
                    Return oResult
                End If
            Next

            Return Me

        Catch ex As Exception
            RaiseError(ex)

        End Try
    End Function

    ''' <summary>
    ''' True as soon as any server is dirty; an empty list gives False.
    ''' </summary>
    Public ReadOnly Property IsDirty() As Boolean
        Get
            For Each oServer As uiServer In malServers
                If oServer.IsDirty Then
                    Return True
                End If
            Next

            Return False

        End Get
    End Property

    Public Overrides Function CanDrop(ByVal bAction As Boolean) As Boolean
        Return False
    End Function
    Public Overrides Function CreateContextMenu(ByRef oMenu As uiContextMenu) As Boolean
        oMenu.AddMenuItem(eUiMenuCommand.Connect, True)
        Return True
    End Function
    ''' <summary>
    ''' Any command on this element opens the server dialog, whichever menu item was chosen, and
    ''' connects the chosen server over tcp through ConnectServer.
    ''' </summary>
    Public Overrides Sub DoCommand(ByRef oMenuItem As uiMenuItem)
        Dim frm As New frmServers
        If frm.ShowDialog(moMainForm) = DialogResult.OK Then
            ConnectServer(frm.Server, "tcp", frm.Local)
        End If
    End Sub

    ''' <summary>
    ''' Nothing becomes the default Point, which the overload replaces anyway; ToSize truncates the
    ''' scaled width and height.
    ''' </summary>
    Public Overloads Function CalculatePositions() As System.Drawing.Size
        Return CalculatePositions(Nothing).Size.ToSize
    End Function

    ''' <summary>
    ''' Lays servers out from (20,20), across or down according to ui.arrange_servers_across, with
    ''' 20 between them. Example, across: a first server 100 by 50 ends at x 120, so the second
    ''' starts at (140,20). If the second is 80 by 60, the union is 220 by 80, and the result is 240
    ''' by 100 times ui.scale_factor.
    ''' </summary>
    Public Overrides Function CalculatePositions(ByVal ptOffset As System.Drawing.Point) As System.Drawing.RectangleF
        Try
            Dim rectChildSize As RectangleF
            Dim rectTotalSize As RectangleF

            ' always 20,20 from left
            ptOffset = New Point(20, 20)
            rectTotalSize = New RectangleF(0, 0, 20, 20)

            For Each oServer As uiServer In malServers
                rectChildSize = oServer.CalculatePositions(ptOffset)
                If ui.arrange_servers_across Then
                    ptOffset = New Point(rectChildSize.Right + 20, 20)
                Else
                    ptOffset = New Point(ptOffset.X, rectChildSize.Bottom + 20)
                End If
                ' The union with the starting 20 by 20 box keeps the origin at 0,0, so the total
                ' grows from the top-left corner.
                rectTotalSize = RectangleF.Union(rectChildSize, rectTotalSize)
            Next

            ' add 20 from bottom and right
            Return New RectangleF(0, 0, (rectTotalSize.Width + 20) * ui.scale_factor, (rectTotalSize.Height + 20) * ui.scale_factor)

        Catch ex As Exception
            RaiseError(ex)

        End Try
    End Function

    Public Sub RevertToServerWorkload()
        Try
            For Each oServer As uiServer In malServers
                oServer.RevertToServerWorkload()
            Next

        Catch ex As Exception
            RaiseError(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Each server's FindNearestTask gets the proximity so far and the current best task. Proximity
    ''' starts at Int32.MaxValue, so the first measured distance can win; with no servers the result
    ''' is Nothing.
    ''' </summary>
    Public Function GetNearestTask(ByVal ptPosition As PointF, ByRef oDrawOptions As uiDrawOptions) As uiTask
        Dim iCurrentProximity As Int32 = Int32.MaxValue
        Dim oNearestTask As uiTask

        ' return nearest task (or nothing if position is after last task in the last node in scope)
        For Each oServer As uiServer In malServers
            oServer.FindNearestTask(ptPosition, oDrawOptions, iCurrentProximity, oNearestTask)
        Next

        Return oNearestTask
    End Function

    ''' <summary>
    ''' Errors go to subscribers as gfMessage with the Err code instead of being thrown.
    ''' </summary>
    Private Sub RaiseError(ByVal ex As System.Exception)
        RaiseEvent gfMessage(gfInterface.Utils.FormatError(ex), gfInterface.egfMessageCodes.Err)
    End Sub

    Public Sub RegisterRemotingEventsChannels()
        ' register a channel from which we will listen for events back from the server
        Dim oClientSinkProvider As New System.Runtime.Remoting.Channels.BinaryClientFormatterSinkProvider
        Dim oServerSinkProvider As New System.Runtime.Remoting.Channels.BinaryServerFormatterSinkProvider

        ' the engine sends this channel only its messages (text, guid, code), which the Low level takes
        oServerSinkProvider.TypeFilterLevel = System.Runtime.Serialization.Formatters.TypeFilterLevel.Low

        ' create a channel for this consumer
        Dim oProperties As New Hashtable
        ' The port and channel name come from the shared remoting settings.
        oProperties.Add("port", gfInterface.gfComInterface.gfRemotingSettings.client_events_port)
        oProperties.Add("name", gfInterface.gfComInterface.gfRemotingSettings.client_events_name)

        ' over the transport the engine serves
        If gfInterface.gfComInterface.gfRemotingSettings.remoting_over_http Then
            ' Only the transport matching remoting_over_http is registered, leaving the other
            ' channel field Nothing.
            moRemotingChannelHTTP = New System.Runtime.Remoting.Channels.Http.HttpChannel(oProperties, oClientSinkProvider, oServerSinkProvider)
            System.Runtime.Remoting.Channels.ChannelServices.RegisterChannel(moRemotingChannelHTTP)
        Else
            moRemotingChannelTCP = New System.Runtime.Remoting.Channels.Tcp.TcpChannel(oProperties, oClientSinkProvider, oServerSinkProvider)
            System.Runtime.Remoting.Channels.ChannelServices.RegisterChannel(moRemotingChannelTCP)
        End If

    End Sub
    ''' <summary>
    ''' Unregisters whichever channel was registered and clears its field, so a second call does
    ''' nothing.
    ''' </summary>
    Public Sub UnregisterRemotingEventsChannels()
        ' Unregister the channel.
        If Not moRemotingChannelTCP Is Nothing Then
            System.Runtime.Remoting.Channels.ChannelServices.UnregisterChannel(moRemotingChannelTCP)
            moRemotingChannelTCP = Nothing
        End If
        If Not moRemotingChannelHTTP Is Nothing Then
            System.Runtime.Remoting.Channels.ChannelServices.UnregisterChannel(moRemotingChannelHTTP)
            moRemotingChannelHTTP = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Background, foreground and container passes each go to every server in list order, and
    ''' nothing is painted once IsDeleted reports true.
    ''' </summary>
    Public Overrides Sub PaintChildBackground(ByRef oCanvas As System.Drawing.Graphics, ByRef oSelected As uiElement, ByRef oHovered As uiElement)
        Try
            If Not IsDeleted() Then
                For Each oServer As uiServer In malServers
                    oServer.PaintBackground(oCanvas, oSelected, oHovered)
                Next
            End If

        Catch ex As Exception
            RaiseError(ex)

        End Try
    End Sub
    Public Overrides Sub PaintChildForeground(ByRef oCanvas As System.Drawing.Graphics, ByRef oSelected As uiElement, ByRef oHovered As uiElement)
        Try
            If Not IsDeleted() Then
                For Each oServer As uiServer In malServers
                    oServer.PaintForeground(oCanvas, oSelected, oHovered)
                Next
            End If

        Catch ex As Exception
            RaiseError(ex)

        End Try
    End Sub
    Public Overrides Sub PaintChildContainer(ByRef oCanvas As System.Drawing.Graphics, ByRef oSelected As uiElement, ByRef oHovered As uiElement)
        Try
            If Not IsDeleted() Then
                For Each oServer As uiServer In malServers
                    oServer.PaintContainer(oCanvas, oSelected, oHovered)
                Next
            End If

        Catch ex As Exception
            RaiseError(ex)

        End Try
    End Sub
    ''' <summary>
    ''' Deletes each server's element but leaves the servers in the list and connected;
    ''' _RemoveServer is the path that also disconnects them and detaches their handlers.
    ''' </summary>
    Public Overrides Sub DeleteChildren()
        Try
            For Each oServer As uiServer In malServers
                oServer.DeleteElement()
            Next
        Catch ex As Exception
            RaiseError(ex)
        End Try
    End Sub
End Class
