Imports GalteRio

''' <summary>
''' The installer as its user runs it: started through its application framework, with a Software
''' folder beside it, and the Installa button pressed.
''' </summary>
Public Class InstallTests

    <Fact>
    Public Sub InstallaCreatesTheFoldersThenCopiesTheSoftware()
        If RunInOwnProcess(Me) Then Return
        Dim software As String = Path.Combine(Application.StartupPath, "Software")
        Directory.CreateDirectory(Path.Combine(software, "Pro2CAD"))
        File.WriteAllText(Path.Combine(software, "Pro2CAD", "Setup.exe"), "setup")
        File.WriteAllText(Path.Combine(software, "Pro2Cad.mdb"), "mdb")
        ' Drive letters are not mapped here, so "C:\GalteRio\" is a folder "C:" below this one.
        Environment.CurrentDirectory = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "galterio-" & Guid.NewGuid().ToString("N"))).FullName
        Dim log As String = Nothing, reply As String = Nothing

        Using watcher As New MessageBoxWatcher
            RunProgram(GalteRio.My.MyProject.Application, GalteRio.My.MyProject.Forms.frmMain,
                       Sub(form)
                           form.btnInstalla.PerformClick()
                           log = form.txtLog.Text
                           reply = form.txtReply.Text
                       End Sub)

            ' The Windows folder is "" under Mono, so CreaCartelle stops at its own message.
            Assert.Equal({"Attenzione l'unità predefinita di sistena non risulta essere C:\ proseguire l'installazione manualmente"}, watcher.Messages)
        End Using
        Assert.Equal(vbCrLf & "[+]: Copia Software in corso ... ", log)
        Assert.Equal(vbCrLf & "COMPLETATA", reply)
        Assert.Equal("setup", File.ReadAllText(Path.Combine("C:", "GalteRio", "Backup", "Pro2CAD", "Setup.exe")))
        Assert.Equal("mdb", File.ReadAllText(Path.Combine("C:", "GalteRio", "Modelli", "Pro2CAD.mdb")))
    End Sub
End Class
