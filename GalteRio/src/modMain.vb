' Builds a fixed folder tree for an installation and copies bundled software into it, showing
' progress in the main form's log and reply boxes. CreaCartelle should run first: it sets the box
' text that CopiaCartelle appends to, and makes the Modelli folder that receives the database
' copy. Both routines catch errors and show them in a message box.
Imports System.IO

Module modMain
    ''' <summary>
    ''' Root for every path built here. It must end in a backslash because subfolder names are
    ''' appended directly.
    ''' </summary>
    Public sPathInstall As String = "C:\GalteRio\"

    Public Sub CreaCartelle()
        Try
            Dim windowsPath As String = Environment.GetFolderPath(Environment.SpecialFolder.Windows)
            ' Folders are created only when the Windows path contains C:\ (for example
            ' C:\Windows).
            If windowsPath.Contains("C:\") Then
                frmMain.txtLog.Text = "[+]: Creazione struttura directory ... "
                Directory.CreateDirectory(sPathInstall & "Backup\Pro2CAD\")
                Directory.CreateDirectory(sPathInstall & "Backup\Pro2Fashion\")
                Directory.CreateDirectory(sPathInstall & "Backup\Pro2SDK\")

                Directory.CreateDirectory(sPathInstall & "Modelli\")

                Directory.CreateDirectory(sPathInstall & "Plotter\HPGL")
                Directory.CreateDirectory(sPathInstall & "Plotter\ISO")
                Directory.CreateDirectory(sPathInstall & "Plotter\PDF")

                Directory.CreateDirectory(sPathInstall & "DXF-Exchange")

                frmMain.txtReply.Text = "COMPLETATA"
            Else
                MsgBox("Attenzione l'unità predefinita di sistena non risulta essere C:\ proseguire l'installazione manualmente", MsgBoxStyle.Information, "Informazioni")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, ex.InnerException)
        End Try
    End Sub

    Public Sub CopiaCartelle()
        Try
            frmMain.txtLog.Text &= vbCrLf & "[+]: Copia Software in corso ... "
            My.Computer.FileSystem.CopyDirectory(Application.StartupPath & "\Software\Pro2CAD", sPathInstall & "Backup\Pro2CAD", True)

            ' Pro2Fashion is optional and is copied only if its Setup.exe exists. Pro2CAD has no
            ' such check, so if its folder is missing the rest of the routine is skipped.
            If File.Exists(Application.StartupPath & "\Software\Pro2Fashion\Setup.exe") Then
                My.Computer.FileSystem.CopyDirectory(Application.StartupPath & "\Software\Pro2Fashion", sPathInstall & "Backup\Pro2Fashion", True)
            End If

            My.Computer.FileSystem.CopyFile(Application.StartupPath & "\Software\Pro2Cad.mdb", sPathInstall & "Modelli\Pro2CAD.mdb", True)

            frmMain.txtReply.Text &= vbCrLf & "COMPLETATA"
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, ex.InnerException)
        End Try
    End Sub

End Module
