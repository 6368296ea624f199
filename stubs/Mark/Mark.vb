' Stand-in for Mark.exe, the suite's plotting program, a host program that is not rebuilt here.
' It only shows that it was started and with what arguments: it prints them and adds them as a
' line to Mark.log beside itself.
Module Mark
    Sub Main(ByVal args As String())
        Dim line As String = "Mark.exe started with: " & String.Join(" ", args)
        Console.WriteLine(line)
        System.IO.File.AppendAllText(System.IO.Path.Combine(Folder(), "Mark.log"), line & Environment.NewLine)
    End Sub

    ' The folder of this executable, also when it was started by a path written with backslashes.
    Private Function Folder() As String
        Return System.IO.Path.GetDirectoryName(Environment.GetCommandLineArgs()(0).Replace("\"c, "/"c))
    End Function
End Module
