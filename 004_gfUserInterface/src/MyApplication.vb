Namespace My

    ''' <summary>The start of the program: frmMain is its main form.</summary>
    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.gfUserInterface.My.Forms.frmMain
        End Sub

    End Class

End Namespace
