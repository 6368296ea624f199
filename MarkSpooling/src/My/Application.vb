Namespace My
    ' The application framework opens frmMain as the main form.
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.MarkSpooling.frmMain
            ' Set before the first show, as frmMain_Load sets it: under Mono, a window recreated
            ' while the form is first shown waits forever for its own show message.
            Me.MainForm.ShowInTaskbar = False
        End Sub
    End Class
End Namespace
