Imports gfUserInterface

''' <summary>The designer's dialogs, through its own classes on a virtual server.</summary>
Public Class DialogTests

    Private Shared Function Connect(frm As frmMain) As uiServer
        Dim hWnd As IntPtr = frm.Handle
        Dim oServer As New uiServer(New uiServerConnectionManager(frm, frm.Toolbox, frm.panFlowchart), "dialog-test", frm, frm.panFlowchart, "tcp", True)
        Dim bComplete As Boolean = False
        AddHandler oServer.gfMessage, Sub(sText, eCode) bComplete = bComplete OrElse eCode = egfMessageCodes.Success
        oServer.Connect()
        Dim dtUntil As Date = Now.AddSeconds(30)
        Do Until bComplete OrElse Now > dtUntil
            Application.DoEvents()
        Loop
        Return oServer
    End Function

    Private Shared Function Page(frm As frmToolProperties) As mshtml.HTMLDocument
        Return frm.Controls.OfType(Of AxSHDocVw.AxWebBrowser).First.Document
    End Function

    <Fact>
    Public Sub EveryIntervalChangedThroughThePage()
        Using frm As New frmMain
            Dim oServer As uiServer = Connect(frm)
            Dim oTask As New uiTask(oServer, oServer.PlugInManager.GetPlugIn("every"), 1)
            Using frmProps As New frmToolProperties
                frmProps.DisplayElement(oTask.Trigger)
                Dim oDoc As mshtml.HTMLDocument = Page(frmProps)
                Console.WriteLine(oDoc.body.innerHTML)
                oDoc.body.innerHTML = oDoc.body.innerHTML.Replace("value=''", "value='7s'")
                frmProps.cmdOK.PerformClick()
                Console.WriteLine(oTask.Trigger.getXML)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub PerfPage()
        Using frm As New frmMain
            Dim oServer As uiServer = Connect(frm)
            Dim oTask As New uiTask(oServer, oServer.PlugInManager.GetPlugIn("performance_counter_changes"), 1)
            Using frmProps As New frmToolProperties
                frmProps.DisplayElement(oTask.Trigger)
                Dim oDoc As mshtml.HTMLDocument = Page(frmProps)
                Console.WriteLine(oDoc.body.innerHTML)
                oDoc.title = "%0%PC%category%change%Processor"
                Console.WriteLine(oDoc.getElementById("0%PC").innerHTML)
                Dim ht = frmProps.moClientSettings.SubmitForm()
                For Each k In ht.Keys
                    Console.WriteLine(k & " -> " & String.Join(";", ht(k).malMessages.Cast(Of Object).Select(Function(m) m.ControlId & "=" & m.Value)))
                Next
            End Using
        End Using
    End Sub

End Class
