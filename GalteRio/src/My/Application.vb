Namespace My
    ' The application framework opens frmMain as the main form.
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.GalteRio.frmMain
        End Sub
    End Class
End Namespace
