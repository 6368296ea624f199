' Watches a spool input folder and hands each new or rewritten file to Mark.exe, found in the
' application folder, with the /Z switch. It then waits for the matching output file in the output
' folder. Two sources feed the shared g_vNomeFile: the FileSystemWatcher events and a
' once-a-second folder scan in Timer1_Tick. Both only store a path and enable the Time timer,
' whose tick waits for the file to be free, records it in vHandled and calls Lancia. Lancia blocks
' the UI thread until output appears or Mark.exe exits. Settings live in shared g_v values that
' are loaded at start, edited through the form and written back by saveINI.
Imports System.IO
Imports System.Threading

Public Class frmMain

#Region "Grid Topbar Events"

#Region "WatchDog Setting"
    ''' <summary>
    ''' Only stores the path and arms Time. A second event before the tick overwrites g_vNomeFile,
    ''' so only the last path reaches Lancia from here; Timer1's scan queues the others on later
    ''' ticks.
    ''' </summary>
    Private Sub FSW_Changed(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles FSW.Changed
        Try
            g_vNomeFile = e.FullPath
            Time.Enabled = True
        Catch ex As Exception
            MsgBox("Attenzione impossibile elaborare il file" & vbNewLine & vbNewLine & ex.Message, vbCritical, "Attenzione")
        End Try

    End Sub
    ''' <summary>
    ''' Works like FSW_Changed. When both events fire for one file before the tick, the second only
    ''' rewrites the same path.
    ''' </summary>
    Private Sub FSW_Created(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles FSW.Created
        Try
            g_vNomeFile = e.FullPath()
            Time.Enabled = True
        Catch ex As Exception
            MsgBox("Attenzione impossibile elaborare il file" & vbNewLine & vbNewLine & ex.Message, vbCritical, "Attenzione")
        End Try

    End Sub
#End Region
    ''' <summary>
    ''' Each file handed to Mark.exe, with its last write time then: Timer1 queues it again only once
    ''' it is written anew.
    ''' </summary>
    Private vHandled As New Dictionary(Of String, Date)
    Private Sub Time_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Time.Tick
        Try
            Dim vInUse As Boolean = True
            Dim i As Integer = 0
            ' Polls FileInUse up to 1000 times with no pause between checks. If the file stays
            ' locked through all of them, nothing runs and Time stays enabled to try again on its
            ' next tick.
            Do While (vInUse And (i < 1000))
                vInUse = FileInUse(g_vNomeFile)
                i = i + 1
            Loop
            If vInUse = False Then
                ' Recorded before Lancia runs and keyed by full path. Timer1's scan, which
                ' compares against FileInfo.FullName, then skips this file until its last write
                ' time changes.
                vHandled(Path.GetFullPath(g_vNomeFile)) = File.GetLastWriteTime(g_vNomeFile)
                Lancia(g_vNomeFile)
                ' Disabled only after Lancia returns. Because Lancia blocks until output exists (or
                ' Mark.exe has ended), each tick handles one file at most.
                Time.Enabled = False
            End If
        Catch ex As Exception
            MsgBox("Attenzione il file risulta bloccato" & vbNewLine & vbNewLine & ex.Message, vbCritical, "Attenzione")
        End Try
    End Sub
    Private Sub Lancia(ByVal Percorso As String)
        Try
            Dim vDestinationPath As String = String.Empty
            Dim vIn As String = Path.GetFileName(Percorso)

            ' For input job.txt and extension prn, the value "False" gives the name job.prn and
            ' any other value gives job.txt.prn, placed in the output folder.
            If g_vAddExtValue = "False" Then
                Dim parName As String = Path.GetFileNameWithoutExtension(vIn)
                vDestinationPath = AddBackSlash(g_vSpoolOutputValue) & parName & "." & g_vExtentionsValue
            Else
                vDestinationPath = AddBackSlash(g_vSpoolOutputValue) & vIn & "." & g_vExtentionsValue
            End If

            ' An older output of the same name is removed first. Otherwise the wait loop below
            ' would find it at once and return before Mark.exe had written anything.
            If File.Exists(vDestinationPath) Then
                File.Delete(vDestinationPath)
            End If

            ' ProcessStartInfo takes the file itself, spaces and all; written in quotes, Mono looks the
            ' quotes up as part of the name. The Arguments keep the input path in quotes.
            Dim strProgramma As String = Application.StartupPath & "\Mark.exe"
            Dim vMark As New Process
            vMark.StartInfo.FileName = strProgramma
            vMark.StartInfo.Arguments = Chr(34) & Percorso & Chr(34) & " " & "/Z"
            vMark.Start()
            ' Runs on the UI thread, which is blocked until the destination appears, or Mark.exe has
            ' ended without writing it. The loop polls every g_vTimer2Value ms.
            While True
                ' The wait ends as soon as the output exists, whether or not Mark.exe has finished
                ' writing it.
                If File.Exists(vDestinationPath) Then
                    If g_vAutoDelValue Then
                        Dim vInUse As Boolean = True
                        Dim i As Integer = 0
                        Do While (vInUse And (i < 1000))
                            ' This checks g_vNomeFile rather than Percorso; the two are the same
                            ' when Time_Tick is the caller.
                            vInUse = FileInUse(g_vNomeFile)
                            i = i + 1
                        Loop
                        If vInUse = False Then
                            ' The input is deleted only with auto-delete on and once the lock
                            ' check passes. If it stays in use it is kept, and vHandled still
                            ' blocks a rerun until it is written again.
                            File.Delete(g_vNomeFile)
                        End If
                    End If
                    Exit While
                Else
                    ' The wait ends when Mark.exe exits without output, so a failed run does not
                    ' hang the form. The repeated File.Exists test catches output written between
                    ' the two checks, and the next pass then takes the branch above.
                    If vMark.HasExited AndAlso Not File.Exists(vDestinationPath) Then Exit While
                    System.Threading.Thread.Sleep(g_vTimer2Value)
                End If
            End While
            ' Dispose frees only the Process object; Mark.exe may still be running when the
            ' destination has appeared.
            vMark.Dispose()
        Catch ex As Exception
            MsgBox("Attenzione errore irreversibile sul lancio di IxlaNia" & vbNewLine & vbNewLine & ex.Message, vbCritical, "Attenzione")
        End Try

    End Sub
    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Order matters: settings come first, then the form fields built from them, then the
        ' watcher. The watcher creates the input folder if it is missing, so the GetFiles below
        ' has a folder to read.
        Call LoadIniFiles()
        Call LoadInitForm()
        Call WatchDogOn()

        ' Length = Nothing compares against 0, so an empty folder skips the question.
        If Directory.GetFiles(g_vSpoolInputValue).Length = Nothing Then

        Else
            Dim MsgResult As Integer
            MsgResult = MsgBox("Eliminare i file presenti nella cartella di spooling?", MsgBoxStyle.YesNo, "Attenzione")
            If MsgResult = MsgBoxResult.Yes Then
                ' Leftover files are deleted on request before Timer1 starts, so they are never
                ' sent to Mark.exe. Existing files raise no watcher events, so if the user
                ' declines, the first scan queues them.
                For Each vFile As String In My.Computer.FileSystem.GetFiles(g_vSpoolInputValue)
                    File.Delete(vFile)
                Next
            End If

        End If

        ' Scanning begins only after the prompt above has been answered.
        Timer1.Enabled = True

    End Sub

    ''' <summary>
    ''' The form starts minimized and out of the taskbar; the context menu's Apri item brings it
    ''' back. CBool turns the stored auto-delete and add-extension values into the checkbox states.
    ''' </summary>
    Private Sub LoadInitForm()
        Me.WindowState = FormWindowState.Minimized
        Me.ShowInTaskbar = False
        txtSpoolIn.Text = g_vSpoolInputValue
        txtSpoolOUT.Text = g_vSpoolOutputValue
        If CBool(g_vAutoDelValue) = True Then
            ckAutoDel.Checked = True
        Else
            ckAutoDel.Checked = False
        End If
        txtTimer2.Text = g_vTimer2Value
        If CBool(g_vAddExtValue) = True Then
            ckAddValue.Checked = True
        Else
            ckAddValue.Checked = False
        End If
        txtEstenzione.Text = g_vExtentionsValue
    End Sub

    Private Sub WatchDogOn()
        Try
            ' WatchDogOn runs both at load and from Avvia. Setting Path each time lets a changed
            ' input folder take effect.
            If Not Directory.Exists(g_vSpoolInputValue) Then
                Directory.CreateDirectory(g_vSpoolInputValue)
            End If
            FSW.Path = g_vSpoolInputValue
            FSW.Filter = g_vFilter
            ' Only files matching g_vFilter raise events. Timer1's scan uses no pattern and queues
            ' every file in the folder.
            FSW.EnableRaisingEvents = True
        Catch ex As Exception
            MsgBox("Attenzione il servizio non è riuscito ad avviarsi" & vbNewLine & vbNewLine & ex.Message, vbCritical, "Attenzione")
        End Try

    End Sub

    Public Sub WatchDogOff()
        Try
            ' Only the watcher stops; Timer1 keeps scanning the input folder.
            FSW.EnableRaisingEvents = False
        Catch ex As Exception
            MsgBox("Attenzione il servizio si è arrestato" & vbNewLine & vbNewLine & ex.Message, vbCritical, "Attenzione")
        End Try

    End Sub

    Private Sub btnOUT_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOUT.Click
        Try
            If FolderBrowserDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
                g_vSpoolOutputValue = AddBackSlash(FolderBrowserDialog1.SelectedPath)
                txtSpoolOUT.Text = g_vSpoolOutputValue
            End If
            ' saveINI runs even when the dialog is cancelled, writing the current values again.
            saveINI()
        Catch ex As Exception
            MsgBox(ex.Message, vbCritical, "Attenzione")

        End Try

    End Sub

    Private Sub btnSpooling_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSpooling.Click
        Try
            If FolderBrowserDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
                ' Timer1 uses the new input folder at its next tick. The watcher keeps its old
                ' Path until WatchDogOn runs again from Avvia.
                g_vSpoolInputValue = AddBackSlash(FolderBrowserDialog1.SelectedPath)
                txtSpoolIn.Text = g_vSpoolInputValue
            End If
            saveINI()
        Catch ex As Exception
            MsgBox(ex.Message, vbCritical, "Attenzione")
        End Try
    End Sub

    Private Sub btnAvvia_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAvvia.Click
        Try
            btnFerma.Enabled = True
            btnAvvia.Enabled = False
            Me.WindowState = FormWindowState.Minimized
            Me.ShowInTaskbar = False
            g_vSpoolInputValue = txtSpoolIn.Text
            g_vSpoolOutputValue = txtSpoolOUT.Text
            g_vAutoDelValue = ckAutoDel.Checked
            ' Text goes into the settings as typed. g_vTimer2Value later serves as the
            ' Thread.Sleep period in Lancia, so a value that is not a whole number of milliseconds
            ' ends that run in its error message.
            g_vTimer2Value = txtTimer2.Text
            g_vExtentionsValue = txtEstenzione.Text
            g_vAddExtValue = ckAddValue.Checked
            ' The watcher starts once the fields above are copied back, on the input folder typed.
            Call WatchDogOn()
            ' Settings are locked while the watcher runs; Ferma enables them again.
            GroupBox1.Enabled = False
            saveINI()
        Catch ex As Exception
            MsgBox(ex.Message, vbCritical, "Attenzione")
        End Try
    End Sub

    Private Sub btnFerma_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFerma.Click
        Try
            Call WatchDogOff()
            btnFerma.Enabled = False
            btnAvvia.Enabled = True
            GroupBox1.Enabled = True
        Catch ex As Exception
            MsgBox(ex.Message, vbCritical, "Attenzione")

        End Try

    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Try
            saveINI()
            ' saveINI runs before Close so the current settings are kept.
            Call Close()
        Catch ex As Exception
            MsgBox(ex.Message, vbCritical, "Attenzione")
        End Try
    End Sub
#End Region

#Region "Context Menu"
    Private Sub ApriToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ApriToolStripMenuItem.Click
        WindowState = FormWindowState.Normal
        ' ShowInTaskbar recreates the window. Under Mono that never returns for a form that was
        ' minimized before, unless the form is hidden meanwhile, and the new window raises Load
        ' again (it would minimize the form once more): Load, raised once on Windows, is unhooked.
        RemoveHandler MyBase.Load, AddressOf frmMain_Load
        Me.Hide()
        Me.ShowInTaskbar = True
        Me.Show()
    End Sub

    Private Sub MarkToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MarkToolStripMenuItem.Click
        Try
            ' Opens Mark.exe on its own, with no input file, for manual use.
            Dim strProgramma As String = Application.StartupPath & "\" & "Mark.exe"
            If File.Exists(strProgramma) Then
                Dim vMark As New Process
                vMark.StartInfo.FileName = strProgramma
                vMark.Start()
            Else
                MsgBox("Attenzione il programma IxlaNia, non risulta installato su questo computer", MsgBoxStyle.Information, "IxlaNia Spooling")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, vbCritical, "Attenzione")

        End Try
    End Sub

    Private Sub EsciToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EsciToolStripMenuItem.Click
        Call saveINI()
        Call Close()
    End Sub
#End Region

#Region "Folder Menu"

    Private Sub SistemaToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SistemaToolStripMenuItem.Click
        ' Each folder item opens Explorer on the folder, using the stored path with a trailing
        ' backslash.
        Call Shell("explorer.exe " & AddBackSlash(Application.StartupPath), AppWinStyle.MinimizedFocus)
    End Sub

    Private Sub SpoolingInputToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SpoolingInputToolStripMenuItem.Click
        Call Shell("explorer.exe " & AddBackSlash(g_vSpoolInputValue), AppWinStyle.MinimizedFocus)
    End Sub

    Private Sub SpoolingOutpuToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SpoolingOutpuToolStripMenuItem.Click
        Call Shell("explorer.exe " & AddBackSlash(g_vSpoolOutputValue), AppWinStyle.MinimizedFocus)
    End Sub

    ''' <summary>
    ''' Runs every 1000 ms. Each file found that was not handed to Mark.exe since it was last written
    ''' overwrites g_vNomeFile, so the last of them is left pending for Time_Tick, the others for
    ''' later ticks.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' On an exception (the input folder is missing or unreadable) the scan waits for the next
        ' tick.
        While True
            Try
                Dim di As New IO.DirectoryInfo(g_vSpoolInputValue)
                Dim aryFi As IO.FileInfo() = di.GetFiles
                Dim fi As IO.FileInfo
                For Each fi In aryFi
                    ' A file already handed over is skipped only while its write time still
                    ' matches. Rewriting it, for example with the same name, queues it again.
                    If vHandled.ContainsKey(fi.FullName) AndAlso vHandled(fi.FullName) = fi.LastWriteTime Then Continue For
                    ' Each unhandled file arms Time. Because Time_Tick disables Time after one
                    ' successful run, one tick of Time handles only the last path set here.
                    g_vNomeFile = AddBackSlash(g_vSpoolInputValue) & fi.Name
                    Time.Enabled = True
                Next
                ' The While loop runs once; it exists only so both paths can leave through Exit
                ' While.
                Exit While
            Catch ex As Exception
                Exit While
            End Try
        End While

    End Sub

#End Region

End Class
