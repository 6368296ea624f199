' Stand-in for explorer.exe, the Windows file manager that MarkSpooling's tray menu starts through
' Shell, found on PATH. It only shows which folder it was asked to open: it prints it and adds it
' as a line to explorer.log beside itself.
Module explorer
    Sub Main(ByVal args As String())
        Dim line As String = "explorer.exe asked to open: " & String.Join(" ", args)
        Console.WriteLine(line)
        System.IO.File.AppendAllText(System.IO.Path.Combine(Folder(), "explorer.log"), line & Environment.NewLine)
    End Sub

    ' The folder of this executable, also when it was started by a path written with backslashes.
    Private Function Folder() As String
        Return System.IO.Path.GetDirectoryName(Environment.GetCommandLineArgs()(0).Replace("\"c, "/"c))
    End Function
End Module
