Imports MarkSpooling

''' <summary>
''' MarkSpooling as its user runs it: started through its application framework, with the settings
''' in MarkSpooling.ini beside it pointing at this test's folders.
''' </summary>
Public Class SpoolingTests

    ''' <summary>
    ''' Output is Input with "-out" appended, so the two folders are siblings, e.g. spool-1a2b and
    ''' spool-1a2b-out. xUnit makes a new instance for each test, so each test gets its own pair.
    ''' </summary>
    Private ReadOnly Input As String = Path.Combine(Path.GetTempPath(), "spool-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Output As String = Input & "-out"

    ''' <summary>
    ''' Writes the key=value lines that LoadIniFiles reads. Timer=100 makes Lancia poll every 100
    ''' ms, and Filter=*.iso limits what FSW reports. By default AutoDelete is "True" and
    ''' AddExtension is "False".
    ''' </summary>
    Private Sub WriteSettings(Optional ByVal addExtension As String = "False", Optional ByVal autoDelete As String = "True")
        File.WriteAllLines(Path.Combine(Application.StartupPath, "MarkSpooling.ini"),
                           {"SpoolInput=" & Input, "SpoolOutput=" & Output, "AutoDelete=" & autoDelete, "Timer=100", "Extension=plt", "AddExtension=" & addExtension, "Filter=*.iso"})
    End Sub

    Private Shared Sub RunProgram(ByVal action As Action(Of frmMain))
        HostedTest.RunProgram(MarkSpooling.My.MyProject.Application, MarkSpooling.My.MyProject.Forms.frmMain, action)
    End Sub

    <Fact>
    Public Sub StartLoadsTheSettingsWatchesTheInputFolderAndOffersToEmptyIt()
        If RunInOwnProcess(Me) Then Return
        WriteSettings()
        Directory.CreateDirectory(Input)
        ' The leftover file leaves the input folder non-empty, so frmMain_Load asks whether to
        ' delete its contents; the watcher answers Yes.
        File.WriteAllText(Path.Combine(Input, "left.iso"), "x")

        Using watcher As New MessageBoxWatcher(DialogResult.Yes)
            RunProgram(Sub(form)
                           ' These values reach the form through LoadIniFiles, then LoadInitForm.
                           ' "True" and "False" pass through CBool into the two checkboxes.
                           Assert.Equal({Input, Output, "100", "plt"}, {form.txtSpoolIn.Text, form.txtSpoolOUT.Text, form.txtTimer2.Text, form.txtEstenzione.Text})
                           Assert.Equal({True, False}, {form.ckAutoDel.Checked, form.ckAddValue.Checked})
                           Assert.Equal({Input, "*.iso"}, {form.FSW.Path, form.FSW.Filter})
                           Assert.True(form.FSW.EnableRaisingEvents)
                           Assert.True(form.Timer1.Enabled)
                           Assert.False(form.ShowInTaskbar)
                           Assert.True(form.NotifyIcon1.Visible)
                       End Sub)

            Assert.Equal({"Eliminare i file presenti nella cartella di spooling?"}, watcher.Messages)
            ' This is checked after the program has ended. The purge runs before Timer1 starts, so
            ' left.iso is deleted without ever being handed to Mark.exe.
            Assert.Empty(Directory.GetFiles(Input))
        End Using
    End Sub

    ''' <summary>
    ''' A file dropped in the input folder is handed to Mark.exe with /Z; once the plot file stands
    ''' under the destination name (a leftover one is removed first), the input is deleted.
    ''' </summary>
    Private Sub SpoolJob(ByVal addExtension As String, ByVal destination As String)
        WriteSettings(addExtension)
        Dim markLog As String = Path.Combine(Application.StartupPath, "Mark.log")
        File.Delete(markLog)
        Directory.CreateDirectory(Output)
        File.WriteAllText(Path.Combine(Output, destination), "old")
        Dim job As String = Path.Combine(Input, "job.iso")

        Using watcher As New MessageBoxWatcher
            RunProgram(Sub(form)
                           ' The job is written after Load has started FSW and Timer1. Either an
                           ' FSW event or the next 1000 ms rescan sets g_vNomeFile, and then
                           ' Time_Tick hands the file to Lancia.
                           File.WriteAllText(job, "ISO")
                           ' With AutoDelete True, the job disappears only after its plot file
                           ' exists, so this wait covers the whole conversion.
                           WaitFor(Function() Not File.Exists(job))
                       End Sub)
            Assert.Empty(watcher.Messages)
        End Using
        Assert.Equal("Mark.exe started with: " & job & " /Z", File.ReadAllText(markLog).Trim())
        ' Only the destination name is left in Output, so the new plot file replaced the leftover
        ' rather than sitting beside it.
        Assert.Equal({destination}, Directory.GetFiles(Output).Select(Function(f) Path.GetFileName(f)))
        Assert.Equal("ISO", File.ReadAllText(Path.Combine(Output, destination)))
    End Sub

    <Fact>
    Public Sub DroppedFileGoesToTheOutputFolderUnderTheNewExtension()
        If RunInOwnProcess(Me) Then Return
        ' AddExtension False drops the old extension: job.iso becomes job.plt.
        SpoolJob("False", "job.plt")
    End Sub

    <Fact>
    Public Sub WithAddExtensionTheDestinationKeepsTheOldExtension()
        If RunInOwnProcess(Me) Then Return
        ' AddExtension True keeps the whole name: job.iso becomes job.iso.plt.
        SpoolJob("True", "job.iso.plt")
    End Sub

    ''' <summary>
    ''' The program goes on as it runs for the seconds given (a hung program never returns).
    ''' </summary>
    Private Shared Sub KeepRunning(ByVal seconds As Integer)
        Dim until As Date = Date.Now.AddSeconds(seconds)
        WaitFor(Function() Date.Now > until)
    End Sub

    <Fact>
    Public Sub WithoutAutoDeleteEachSpooledFileIsPlottedOnceAndKept()
        If RunInOwnProcess(Me) Then Return
        ' With AutoDelete False the inputs stay in the folder, and Timer1 sees them every second.
        ' vHandled holds each file's last write time from when it was handed over, so unchanged
        ' files are skipped.
        WriteSettings(autoDelete:="False")
        Dim markLog As String = Path.Combine(Application.StartupPath, "Mark.log")
        File.Delete(markLog)
        Dim jobs As String() = {Path.Combine(Input, "a.iso"), Path.Combine(Input, "b.iso")}

        RunProgram(Sub(form)
                       For Each job As String In jobs
                           File.WriteAllText(job, "ISO")
                       Next
                       WaitFor(Function() File.Exists(Path.Combine(Output, "a.plt")) AndAlso File.Exists(Path.Combine(Output, "b.plt")))
                       KeepRunning(7)
                   End Sub)
        ' The lines are sorted because the two jobs may be handled in either order. FSW events and
        ' rescans all overwrite the single g_vNomeFile.
        Assert.Equal(jobs.Select(Function(j) "Mark.exe started with: " & j & " /Z"), File.ReadAllLines(markLog).OrderBy(Function(l) l))
        Assert.True(jobs.All(Function(j) File.Exists(j)))
    End Sub

    <Fact>
    Public Sub WhenMarkWritesNoPlotFileTheSpoolerGoesOnAndKeepsTheInput()
        If RunInOwnProcess(Me) Then Return
        WriteSettings()
        ' A plain file at the Output path means no plot file can appear there. Lancia's wait ends
        ' only when Mark.exe has exited, and the auto-delete step is never reached.
        File.WriteAllText(Output, "a file, where Mark.exe cannot create the output folder")
        Dim markLog As String = Path.Combine(Application.StartupPath, "Mark.log")
        File.Delete(markLog)
        Dim job As String = Path.Combine(Input, "job.iso")

        Using watcher As New MessageBoxWatcher
            RunProgram(Sub(form)
                           File.WriteAllText(job, "ISO")
                           WaitFor(Function() File.Exists(markLog))
                           ' The job stays in the folder, but vHandled already holds its unchanged
                           ' write time. Later ticks skip it, so Mark.log keeps a single line.
                           KeepRunning(3)
                       End Sub)
            Assert.Empty(watcher.Messages)
        End Using
        Assert.Equal({"Mark.exe started with: " & job & " /Z"}, File.ReadAllLines(markLog))
        Assert.True(File.Exists(job))
    End Sub

    <Fact>
    Public Sub AnInputFolderThatIsGoneForAWhileIsScannedAgainOnceItIsBack()
        If RunInOwnProcess(Me) Then Return
        WriteSettings()
        Dim job As String = Path.Combine(Input, "job.iso")

        Using watcher As New MessageBoxWatcher
            RunProgram(Sub(form)
                           ' With the folder gone, Timer1's GetFiles throws and the catch ends
                           ' that scan quietly, which is why no message box appears.
                           Directory.Delete(Input)
                           KeepRunning(2)
                           Directory.CreateDirectory(Input)
                           ' Once the folder is back, the next Timer1 scan finds the job at the
                           ' latest.
                           File.WriteAllText(job, "ISO")
                           WaitFor(Function() Not File.Exists(job))
                       End Sub)
            Assert.Empty(watcher.Messages)
        End Using
        Assert.True(File.Exists(Path.Combine(Output, "job.plt")))
    End Sub

    <Fact>
    Public Sub FermaStopsWatchingAndAvviaSavesTheEditedSettingsForTheNextStart()
        If RunInOwnProcess(Me) Then Return
        WriteSettings()
        Dim newOutput As String = Output & "2"

        RunProgram(Sub(form)
                       ' Ferma turns FSW off and re-enables GroupBox1, so the fields can be
                       ' edited.
                       form.btnFerma.PerformClick()
                       Assert.False(form.FSW.EnableRaisingEvents)
                       Assert.True(form.GroupBox1.Enabled)

                       form.txtSpoolOUT.Text = newOutput
                       form.txtTimer2.Text = "250"
                       form.txtEstenzione.Text = "hpg"
                       form.ckAutoDel.Checked = False
                       form.ckAddValue.Checked = True
                       ' Avvia copies the fields into the String globals, so the checkboxes become
                       ' "False" and "True". It then restarts FSW and saves the ini.
                       form.btnAvvia.PerformClick()
                       Assert.True(form.FSW.EnableRaisingEvents)
                       form.btnClose.PerformClick()
                   End Sub)

        ' The globals are shared module state in this process. Clearing two of them shows that
        ' LoadIniFiles reads the values back from the file. Filter is unchanged because no field
        ' edits it.
        g_vSpoolOutputValue = Nothing
        g_vAutoDelValue = Nothing
        LoadIniFiles()
        Assert.Equal({Input, newOutput, "False", "250", "hpg", "True", "*.iso"},
                     {g_vSpoolInputValue, g_vSpoolOutputValue, g_vAutoDelValue, g_vTimer2Value, g_vExtentionsValue, g_vAddExtValue, g_vFilter})
    End Sub

    <Fact>
    Public Sub ApriShowsTheWindowInTheTaskbarAndEsciClosesTheProgram()
        If RunInOwnProcess(Me) Then Return
        WriteSettings()

        RunProgram(Sub(form)
                       ' Apri unhooks Load, then hides and re-shows the form with ShowInTaskbar
                       ' set, in Normal state.
                       form.ApriToolStripMenuItem.PerformClick()
                       Assert.Equal({True, True}, {form.Visible, form.ShowInTaskbar})
                       Assert.Equal(FormWindowState.Normal, form.WindowState)
                       form.EsciToolStripMenuItem.PerformClick()
                       ' Esci saves the ini and closes the main form, which leaves it disposed.
                       Assert.True(form.IsDisposed)
                   End Sub)
    End Sub

    <Fact>
    Public Sub TrayMenuOpensTheFoldersAndStartsMark()
        If RunInOwnProcess(Me) Then Return
        WriteSettings()
        ' explorer.exe is found on PATH; the stand-ins lie beside MarkSpooling.exe, as here.
        Environment.SetEnvironmentVariable("PATH", Application.StartupPath & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
        ' Shell runs "explorer.exe" followed by the folder. It is resolved through PATH, which now
        ' starts with the program's folder.
        Dim explorerLog As String = Path.Combine(Application.StartupPath, "explorer.log")
        Dim markLog As String = Path.Combine(Application.StartupPath, "Mark.log")
        File.Delete(explorerLog)
        File.Delete(markLog)

        RunProgram(Sub(form)
                       form.SpoolingOutpuToolStripMenuItem.PerformClick()
                       WaitFor(Function() File.Exists(explorerLog))
                       form.MarkToolStripMenuItem.PerformClick()
                       WaitFor(Function() File.Exists(markLog))
                       form.EsciToolStripMenuItem.PerformClick()
                   End Sub)

        ' The logs already exist. The pause gives the started processes time to finish writing
        ' them before they are read.
        Threading.Thread.Sleep(500)
        ' The path ends in a separator because the menu handler passes it through AddBackSlash.
        Assert.Equal("explorer.exe asked to open: " & AddBackSlash(Output), File.ReadAllText(explorerLog).Trim())
        ' Started from the tray menu, Mark.exe gets no Arguments, so nothing follows the colon.
        Assert.Equal("Mark.exe started with:", File.ReadAllText(markLog).Trim())
    End Sub

    <Fact>
    Public Sub FileInUseWhileAnotherHolderHasItOpenOrItIsMissing()
        Dim fileName As String = Path.GetTempFileName()
        ' While the file is open with FileShare.Read, FileInUse's exclusive ReadWrite open throws
        ' IOException, so it returns True.
        Using File.Open(fileName, FileMode.Open, FileAccess.Read, FileShare.Read)
            Assert.True(FileInUse(fileName))
        End Using
        Assert.False(FileInUse(fileName))
        File.Delete(fileName)
        ' A missing file throws FileNotFoundException, which is an IOException, so FileInUse
        ' returns True here too.
        Assert.True(FileInUse(fileName))
    End Sub
End Class
