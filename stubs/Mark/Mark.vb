' Stand-in for Mark.exe, the suite's plotting program, a host program that is not rebuilt here.
' It prints its arguments and adds them as a line to Mark.log beside itself. Started with a spool
' file and /Z, as MarkSpooling hands a file on, it writes the plot file that MarkSpooling waits
' for: the input's content, in the SpoolOutput folder of MarkSpooling.ini beside it, named
' <name>.<Extension>, or <name>.<old extension>.<Extension> with AddExtension True. Started bare
' (the tray menu's Mark item) it only logs.
Module Mark
    Sub Main(ByVal args As String())
        Dim line As String = "Mark.exe started with: " & String.Join(" ", args)
        Console.WriteLine(line)
        System.IO.File.AppendAllText(System.IO.Path.Combine(Folder(), "Mark.log"), line & Environment.NewLine)
        If args.Length = 2 AndAlso args(1) = "/Z" Then Plot(args(0))
    End Sub

    Private Sub Plot(ByVal input As String)
        Dim settings As New System.Collections.Generic.Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each setting As String In System.IO.File.ReadAllLines(System.IO.Path.Combine(Folder(), "MarkSpooling.ini"))
            Dim i As Integer = setting.IndexOf("="c)
            If i > 0 Then settings(setting.Substring(0, i).Trim()) = setting.Substring(i + 1).Trim()
        Next
        Dim name As String = System.IO.Path.GetFileName(input)
        If Not CBool(settings("AddExtension")) Then name = System.IO.Path.GetFileNameWithoutExtension(name)
        System.IO.Directory.CreateDirectory(settings("SpoolOutput"))
        System.IO.File.Copy(input, System.IO.Path.Combine(settings("SpoolOutput"), name & "." & settings("Extension")), True)
    End Sub

    ' The folder of this executable, also when it was started by a path written with backslashes.
    Private Function Folder() As String
        Return System.IO.Path.GetDirectoryName(Environment.GetCommandLineArgs()(0).Replace("\"c, "/"c))
    End Function
End Module
