Imports System.IO

''' <summary>
''' The spooler's settings and the file helpers that frmMain uses. The settings are text, as the
''' form shows them ("True"/"False" for the two flags), kept as key=value lines in MarkSpooling.ini
''' beside the executable.
''' </summary>
Module modSpooling

    Public g_vSpoolInputValue As String
    Public g_vSpoolOutputValue As String
    Public g_vAutoDelValue As String
    Public g_vTimer2Value As String
    Public g_vExtentionsValue As String
    Public g_vAddExtValue As String
    Public g_vFilter As String

    ''' <summary>
    ''' The file found in the input folder that waits to be handed to Mark.exe.
    ''' </summary>
    Public g_vNomeFile As String

    Private ReadOnly Property IniFile As String
        Get
            Return Path.Combine(Application.StartupPath, "MarkSpooling.ini")
        End Get
    End Property

    Public Sub LoadIniFiles()
        For Each line As String In File.ReadAllLines(IniFile)
            Dim i As Integer = line.IndexOf("="c)
            If i < 0 Then Continue For
            Dim value As String = line.Substring(i + 1).Trim()
            Select Case line.Substring(0, i).Trim().ToUpperInvariant()
                Case "SPOOLINPUT" : g_vSpoolInputValue = value
                Case "SPOOLOUTPUT" : g_vSpoolOutputValue = value
                Case "AUTODELETE" : g_vAutoDelValue = value
                Case "TIMER" : g_vTimer2Value = value
                Case "EXTENSION" : g_vExtentionsValue = value
                Case "ADDEXTENSION" : g_vAddExtValue = value
                Case "FILTER" : g_vFilter = value
            End Select
        Next
    End Sub

    Public Sub saveINI()
        File.WriteAllLines(IniFile, {
            "SpoolInput=" & g_vSpoolInputValue,
            "SpoolOutput=" & g_vSpoolOutputValue,
            "AutoDelete=" & g_vAutoDelValue,
            "Timer=" & g_vTimer2Value,
            "Extension=" & g_vExtentionsValue,
            "AddExtension=" & g_vAddExtValue,
            "Filter=" & g_vFilter})
    End Sub

    ''' <summary>
    ''' True while the file cannot be opened exclusively: another program still has it open, or it
    ''' is not there.
    ''' </summary>
    Public Function FileInUse(ByVal filePath As String) As Boolean
        Try
            Using File.Open(filePath, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            End Using
            Return False
        Catch ex As IOException
            Return True
        End Try
    End Function

    ''' <summary>
    ''' The folder with the separator at its end: "C:\Spool" gives "C:\Spool\" on Windows.
    ''' </summary>
    Public Function AddBackSlash(ByVal folder As String) As String
        If folder.EndsWith(Path.DirectorySeparatorChar) Then Return folder
        Return folder & Path.DirectorySeparatorChar
    End Function
End Module
