''' <summary>
''' Started as "mono DXFASTM.Tests.exe arguments", this assembly runs DXFASTM's own Sub main, which
''' reads those arguments from the command line, answers its message boxes (No when
''' DXFASTM_TEST_ANSWER says so, else Yes) and prints what each one said.
''' </summary>
Module TestHost

    Sub Main()
        Dim answer As DialogResult = If(Environment.GetEnvironmentVariable("DXFASTM_TEST_ANSWER") = "No", DialogResult.No, DialogResult.Yes)
        Using watcher As New MessageBoxWatcher(answer)
            DXF_ASTM.modMain.main()
            For Each m As String In watcher.Messages
                Console.WriteLine("MESSAGE " & m.Replace(vbCr, "\r").Replace(vbLf, "\n"))
            Next
            For Each f As String In watcher.FormsBehind
                Console.WriteLine("BEHIND " & f)
            Next
        End Using
    End Sub

    Friend Class HostResult
        Friend Messages As New List(Of String)
        Friend FormsBehind As New List(Of String)
    End Class

    ''' <summary>
    ''' Runs DXFASTM with these arguments in a new process through Main above.
    ''' </summary>
    Friend Function RunDxfAstm(ByVal answer As String, ByVal ParamArray args As String()) As HostResult
        Dim output As String = Nothing
        RunThisAssembly(args, "DXFASTM_TEST_ANSWER", answer, output)
        Dim result As New HostResult
        For Each line As String In output.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
            If line.StartsWith("MESSAGE ") Then result.Messages.Add(line.Substring(8).Replace("\n", vbLf).Replace("\r", vbCr))
            If line.StartsWith("BEHIND ") Then result.FormsBehind.Add(line.Substring(7))
        Next
        Return result
    End Function

    Friend Function Text(ByVal id As String) As String
        Return DXF_ASTM.modMain.GetLocalizedResourceString(id)
    End Function

    ''' <summary>
    ''' A new folder holding a copy of the test data.
    ''' </summary>
    Friend Function NewWorkFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "dxfastm-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        For Each f As String In Directory.GetFiles(Path.Combine(AppContext.BaseDirectory, "data"))
            File.Copy(f, Path.Combine(folder, Path.GetFileName(f)))
        Next
        Return folder
    End Function

    Friend Function CommandFile(ByVal folder As String, ByVal ParamArray elements As String()) As String
        Dim fileName As String = Path.Combine(folder, Guid.NewGuid().ToString("N") & ".xml")
        File.WriteAllText(fileName, "<?xml version=""1.0""?>" & vbLf & "<DXFASTM>" & String.Concat(elements) & "</DXFASTM>")
        Return fileName
    End Function
End Module
