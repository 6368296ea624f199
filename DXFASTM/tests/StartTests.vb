''' <summary>
''' DXFASTM's start: the usage help, a missing command file, and an import whose DXF is missing.
''' </summary>
Public Class StartTests

    <Theory>
    <InlineData("")>
    <InlineData("/?")>
    Public Sub NoArgumentOrHelpSwitchShowsTheUsage(ByVal argument As String)
        ' An empty argument becomes no arguments at all, so both cases reach the same usage
        ' message, with each message box answered Yes.
        Dim result = RunDxfAstm("Yes", If(argument = "", {}, {argument}))

        Assert.Equal({Text("msg0001")}, result.Messages)
        Assert.StartsWith("Usage: DXFASTM.exe", Text("msg0001"))
    End Sub

    <Fact>
    Public Sub MissingCommandFileIsNamed()
        Dim result = RunDxfAstm("Yes", "missing.xml")

        ' The one expected message joins msg0002, a CR LF, and the file name wrapped in msg0003
        ' and msg0004. RunDxfAstm restores the escaped CR and LF, so the line break compares
        ' exactly.
        Assert.Equal({Text("msg0002") & vbCrLf & Text("msg0003") & "missing.xml" & Text("msg0004")}, result.Messages)
    End Sub

    <Fact>
    Public Sub ImportOfMissingDxfShowsProgressWindowThenTheMissingFile()
        Dim folder As String = NewWorkFolder()
        Dim dxf As String = Path.Combine(folder, "absent.dxf")
        Dim cmd As String = CommandFile(folder, "<Action>Import</Action><FileName>" & dxf & "</FileName><DestinationPath>" & folder & "</DestinationPath><StartID>1</StartID>")

        Dim result = RunDxfAstm("Yes", cmd)

        Assert.Equal({"The file " & dxf & " does not exist."}, result.Messages)
        ' The one message box came up while frmMain was showing its progress text, as FormsBehind
        ' lists it.
        Assert.Equal({"frmMain: Processing, please wait... | "}, result.FormsBehind)
    End Sub
End Class
