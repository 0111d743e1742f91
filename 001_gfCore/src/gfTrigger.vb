Imports gfInterface

Public MustInherit Class gfTrigger
    Inherits gfTool


    Public Enum eReturnCode
        Started_OK
        Error_Starting
        Error_Running
    End Enum

    Enum eTaskThreadStatus
        initiaising
        initialised
        started
        working
        stopping
        stopped
    End Enum
    <System.ComponentModel.Description("Raised when the task starts")> _
        Public on_start As New gfEventClass("on_start")
    <System.ComponentModel.Description("Raised when the task stops")> _
        Public on_stop As New gfEventClass("on_stop")
    Private msWhen As String
    Private meStatus As eTaskThreadStatus = eTaskThreadStatus.initiaising
    Private mdNextRun As Date
    Private mdLastRun As Date
    Private moThread As System.Threading.Thread
    Private mbStopRequested As Boolean

    Private msLabel As String
    Private msComment As String
    Private moTaskManager As gfTaskManager

    Private msTaskLabel As String

    Public Sub New()
        ' The Start nearest the concrete trigger; the throwing Start below is found only when no
        ' plug-in class declares one.
        ExecuteMethodInfo = gfHelper.GetDeclaredMethod(Me.GetType(), "Start")
    End Sub

    Public Property RunWhen() As String
        Get
            Return msWhen
        End Get
        Set(ByVal Value As String)
            msWhen = Value
        End Set
    End Property

    Public ReadOnly Property IsStopped() As Boolean
        Get
            ' Return True if the thread has ended
            Return meStatus = eTaskThreadStatus.stopped
        End Get
    End Property

    Public ReadOnly Property StopRequested() As Boolean
        Get
            Return mbStopRequested
        End Get
    End Property

    Public Sub Initialise(ByRef oTriggerNode As Xml.XmlNode, ByVal dWorkloadLastModified As Date, ByRef oPlugInManager As gfPluginManager, ByRef oTaskManager As gfTaskManager)
        ' Called to tell me to finish set up

        ' Save attributes

        msLabel = Utils.safeGetStrAttribute(oTriggerNode, "label", "")
        msComment = Utils.safeGetStrAttribute(oTriggerNode, "comment", "")
        msTaskLabel = Utils.safeGetStrAttribute(oTriggerNode, "task_label", "")
        moTaskManager = oTaskManager

        ' Call base class to do all the rest of the work 
        MyBase.Initialise(oTriggerNode, oPlugInManager, Nothing, Me)

        meStatus = eTaskThreadStatus.initialised
    End Sub

    Public Function StartThread()
        ' Start thread doing the requested work
        Dim oThreadStart As New System.Threading.ThreadStart(AddressOf ThreadMain)

        moThread = New System.Threading.Thread(oThreadStart)
        moThread.Name = msLabel
        ' Stop requests count from here on, while Start runs too; one made earlier is cleared.
        mbStopRequested = False
        moThread.Start()
    End Function

    Public Sub ThreadMain()
        ' This is the main task thread that gets all the work done
        Dim lnSleepInterval As Integer
        Dim lafArgs() As Object = Nothing

        Try
            ' Start thread running with Low priority
            System.Threading.Thread.CurrentThread.Priority = System.Threading.ThreadPriority.BelowNormal

            ' If the parameters cannot be bound, Start and the loop are skipped and on_stop is
            ' raised at once.
            If gfHelper.ProcessArgs(Parameters, ExecuteMethodInfo, Values, lafArgs) Then
                ' Start runs before on_start is raised. An exception from either goes to the
                ' Catch, so on_stop and Stopping are not run on that path.
                ExecuteMethodInfo.Invoke(Me, lafArgs)
                Raise_Event(on_start, Nothing)
                ' Calculate time interval to sleep between each check to see if time to do some work or if was asked to quit
                ' In theory you could work out the time to the next time to run and sleep that long.
                ' However in practise someone could change the time to run after we have calculated the next run time. So just in case
                ' we need to be looking everytime the certain time ticks past. So only sleep for a few seconds,
                Dim ldSleepInterval As TimeSpan = TimeSpan.FromSeconds(2)
                meStatus = eTaskThreadStatus.started

                ' Calculate time of next run 
                ' If we ever ran (ie there is a last run time) work out when the next run time is
                ' If we never ran then we need to run as soon as we can
                If mdLastRun = DateTime.MinValue Then
                    mdNextRun = Now
                Else
                    mdNextRun = Utils.CalcNextRunTime(mdLastRun, msWhen)
                End If

                Do
                    ' Keep working until we're asked to quit

                    ' When it's time to do some work do it. 
                    If mdNextRun > Now Then
                        ' DateDiff counts whole seconds. A run due in 30 seconds sleeps 30000 ms
                        ' plus Utils.RandomNumber(1000); a longer gap is slept a minute at a time.
                        lnSleepInterval = CInt(Math.Min(DateDiff(DateInterval.Second, Now, mdNextRun), 60) * 1000 + Utils.RandomNumber(1000))
                        ' RequestStop interrupts this sleep; the loop then sees the stop request.
                        Try
                            System.Threading.Thread.Sleep(lnSleepInterval)
                        Catch ex As System.Threading.ThreadInterruptedException
                        End Try
                    Else
                        ' It's time to do some work. Only allow one thread to do this at once
                        If Not (meStatus = eTaskThreadStatus.working Or mbStopRequested) Then
                            meStatus = eTaskThreadStatus.working
                            Raise_Message("Task Timer Started", egfMessageCodes.Task_Start)
                            OnTimer() ' Do some work
                            ' The next run is measured from when OnTimer finished, not from when
                            ' it started.
                            mdLastRun = Now
                            mdNextRun = Utils.CalcNextRunTime(mdLastRun, msWhen)
                            Raise_Message("Task Timer Finished", egfMessageCodes.Task_Finish)
                            meStatus = eTaskThreadStatus.started
                        End If
                    End If

                    ' Periodically do a doevents so we don't starve the system if quit early
                    System.Windows.Forms.Application.DoEvents()
                    GC.Collect() ' Free up resources 
                    ' If we do a quit then return
                    If mbStopRequested Then
                        Raise_Message("Task stopping - as requested", egfMessageCodes.Information_Low)
                        Exit Do
                    End If

                    If meStatus = eTaskThreadStatus.working Then
                        System.Threading.Thread.Sleep(ldSleepInterval)
                    End If
                Loop
            End If
            Raise_Event(on_stop, Nothing)
            ' Say stopping
            Stopping()

        Catch e As Exception
            Raise_Message(Utils.FormatError(e), egfMessageCodes.Err)
        Finally
            ' Set status to say we've quit
            meStatus = eTaskThreadStatus.stopped
        End Try
    End Sub

    Public Sub RequestStop()
        ' Set flag to say we should quit tasks as soon as we can
        mbStopRequested = True
        ' Only a sleeping or waiting thread is interrupted. A busy thread sees the flag at its
        ' next check. StartThread must have been called first, or moThread is Nothing.
        If (moThread.ThreadState = Threading.ThreadState.WaitSleepJoin) Then
            moThread.Interrupt()
        End If
    End Sub

    Public Function Start() As eReturnCode
        ' Not sure if actually called.
        Throw New Exception("Please add a start method to your trigger")
    End Function

    Public Overrides Sub Raise_Message(ByVal sMessage As String, ByVal eSeverity As egfMessageCodes)
        ' Uses this trigger's own ID as the message source.
        Raise_Message(sMessage, ID, eSeverity)
    End Sub
    Public Overloads Sub Raise_Message(ByVal sMessage As String, ByVal guidID As Guid, Optional ByVal eSeverity As egfMessageCodes = egfMessageCodes.Information)
        ' moTaskManager is only set by Initialise.
        moTaskManager.Raise_Message(sMessage, guidID, eSeverity)
    End Sub

    ''' <summary>
    ''' Runs on the trigger's own thread at BelowNormal priority, between the on_start and on_stop
    ''' events.
    ''' </summary>
    Public MustOverride Sub OnTimer()
    Public MustOverride Sub Stopping()

End Class
