Imports System.Text.RegularExpressions
Imports DXF_ASTM

''' <summary>
''' The export job: .pzo pieces (made by importing tests/data/pieces.dxf) become one DXF block per
''' piece and size, re-based by the ChangeBaseSize stand-in, and the grade rules a .rul file.
''' </summary>
Public Class ExportTests

    ''' <summary>
    ''' Imports pieces.dxf from a fresh work folder into that same folder with StartID 100. The
    ''' tests after it can then count on 100.pzo (FRONT), 101.pzo (BACK) and the folder's rules.rul.
    ''' Any message at import fails the test here rather than later.
    ''' </summary>
    Private Shared Function ImportedPieces() As String
        Dim folder As String = NewWorkFolder()
        Assert.Empty(RunDxfAstm("Yes", ImportTests.ImportCommand(folder, Path.Combine(folder, "pieces.dxf"))).Messages)
        Return folder
    End Function

    ''' <summary>
    ''' Fields are concatenated without escaping, which lets a test splice the XML with plain string
    ''' replaces. Quantity, rotation, flip, tilt, fold, annotation and category are the same for
    ''' every piece.
    ''' </summary>
    Private Shared Function Piece(ByVal fileName As String, ByVal name As String) As String
        Return "<Piece><FileName>" & fileName & "</FileName><PieceName>" & name & "</PieceName><Quantity>1</Quantity><Rotation>0</Rotation><Flip>0</Flip><Tilt>0</Tilt><Fold>0</Fold><AnnotationText>A</AnnotationText><Category>C</Category></Piece>"
    End Function

    ''' <summary>
    ''' The export writes out.dxf and out.rul into the work folder for style SHIRT, with sizes S;M;L
    ''' and M as sample. The gradings argument picks what is graded ("DXF;RUL", "DXF", "RUL" or "").
    ''' The literals "&lt;SampleSize&gt;M&lt;" and "&lt;Sizes&gt;S;M;L;&lt;" are matched by string
    ''' replace further down, so they must keep this exact form.
    ''' </summary>
    Private Shared Function ExportCommand(ByVal folder As String, ByVal gradings As String, ByVal ParamArray pieces As String()) As String
        Return CommandFile(folder, "<Action>Export</Action><Pieces>" & String.Concat(pieces) & "</Pieces><FileName>" & Path.Combine(folder, "out.dxf") &
                           "</FileName><StyleName>SHIRT</StyleName><SampleSize>M</SampleSize><GradeRuleTable>" & Path.Combine(folder, "out.rul") &
                           "</GradeRuleTable><Units>Metric</Units><Sizes>S;M;L;</Sizes><Gradings>" & gradings & "</Gradings>")
    End Function

    ''' <summary>
    ''' Each block of the DXF as its texts (group 1), its vertices ("x,y") and its lines ("LINE layer").
    ''' </summary>
    Private Shared Function Blocks(ByVal dxf As String) As List(Of List(Of String))
        ' Trimming drops the padding before group codes, so a code compares equal to "0" or "1".
        ' The loop then walks code/value pairs, with index i the code and i + 1 its value.
        Dim lines As String() = File.ReadAllLines(dxf).Select(Function(l) l.Trim()).ToArray()
        Dim result As New List(Of List(Of String))
        Dim inBlock As Boolean
        For i As Integer = 0 To lines.Length - 2 Step 2
            ' Each group 0 sets the block state afresh: true on BLOCK, kept true for every other
            ' entity inside a block, and false on ENDBLK and on any entity met outside a block.
            If lines(i) = "0" Then inBlock = lines(i + 1) = "BLOCK" OrElse (inBlock AndAlso lines(i + 1) <> "ENDBLK")
            ' A new list opens on each BLOCK, and the later steps always add to the last one, so
            ' entries land in the block being read.
            If lines(i) = "0" AndAlso lines(i + 1) = "BLOCK" Then result.Add(New List(Of String))
            ' The vertex's x and y values sit five and seven lines past its code, after the layer
            ' pair and the 10 and 20 codes. Going through CSng turns "10.000" into "10", the form
            ' of the expected vertices.
            If inBlock AndAlso lines(i) = "0" AndAlso lines(i + 1) = "VERTEX" Then result.Last().Add(CSng(lines(i + 5)) & "," & CSng(lines(i + 7)))
            ' The tests rely on a block's first two group-1 texts being its piece name and its
            ' size.
            If inBlock AndAlso lines(i) = "1" Then result.Last().Add(lines(i + 1))
            If inBlock AndAlso lines(i) = "0" AndAlso lines(i + 1) = "LINE" Then result.Last().Add("LINE " & lines(i + 3))
        Next
        Return result
    End Function

    Private Shared Function Vertices(ByVal block As List(Of String)) As String()
        Return block.Where(Function(t) t Like "*#,*#" AndAlso Not t.Contains(":")).ToArray()
    End Function

    ''' <summary>
    ''' Exports both imported pieces with DXF and RUL grading, checks blocks, graded vertices and
    ''' the rule file, then re-imports the DXF and compares the pieces.
    ''' </summary>
    <Fact>
    Public Sub ExportWritesEveryPieceInEverySizeAndTheRules()
        Dim folder As String = ImportedPieces()

        ' Two pieces in three sizes give six blocks.
        Dim result = RunDxfAstm("Yes", ExportCommand(folder, "DXF;RUL", Piece(Path.Combine(folder, "100.pzo"), "FRONT"), Piece(Path.Combine(folder, "101.pzo"), "BACK")))

        Assert.Empty(result.Messages)
        Dim dxf As String = Path.Combine(folder, "out.dxf")
        Dim written = Blocks(dxf)
        ' Blocks come piece by piece and, within a piece, in the S;M;L order of the command.
        Assert.Equal({"Piece Name: FRONT|Size: S", "Piece Name: FRONT|Size: M", "Piece Name: FRONT|Size: L", "Piece Name: BACK|Size: S", "Piece Name: BACK|Size: M", "Piece Name: BACK|Size: L"},
                     written.Select(Function(b) b(0) & "|" & b(1)))
        ' Base points 10,10 (rule 2: steps 1,0 and 3,1) and 210,10 (rule 1: steps 5,2 and 5,2).
        Assert.Equal({"9,10", "205,8", "205,108", "9,110", "9,10"}, Vertices(written(0)))
        ' The sample size M carries the imported points unchanged; each list repeats its first
        ' vertex to close the boundary.
        Assert.Equal({"10,10", "210,10", "210,110", "10,110", "10,10"}, Vertices(written(1)))
        ' Size L adds the M-to-L step to each node: 10,10 + 3,1 = 13,11, and 210,110 + 5,2 =
        ' 215,112.
        Assert.Equal({"13,11", "215,12", "215,112", "13,111", "13,11"}, Vertices(written(2)))

        Dim text As String = File.ReadAllText(dxf)
        ' One INSERT per block: two pieces times three sizes.
        Assert.Equal(6, Regex.Matches(text, "INSERT").Count)
        Assert.Contains("Sample Size: M", text)
        ' The DXF is written with Environment.NewLine line ends and group codes padded to three
        ' characters, and it ends on EOF.
        Assert.EndsWith("ENDSEC" & Environment.NewLine & "  0" & Environment.NewLine & "EOF" & Environment.NewLine, text)

        Dim rul As String() = File.ReadAllLines(Path.Combine(folder, "out.rul"))
        ' The first four lines are not checked. The table name is out.rul without its extension.
        Assert.Equal({"UNITS: Metric", "GRADE RULE TABLE: out", "NUMBER OF SIZES: 3", "SIZE LIST: S M L", "SAMPLE SIZE: M"}, rul.Skip(4).Take(5))
        Assert.Equal("RULE: DELTA 1", rul(9))
        ' A rule gives one position per size relative to the sample: S is -1,0, M is 0,0 and L is
        ' 3,1, which is node 10,10's imported rule 2. Whitespace is collapsed because only the
        ' numbers are checked.
        Assert.Equal("-1.00, 0.00 0.00, 0.00 3.00, 1.00", Regex.Replace(rul(10), "\s+", " ").Trim())
        Assert.Equal("END", rul.Last())

        ' Imported again, the pieces have the points and the grading they were exported with.
        Dim again As String = Path.Combine(folder, "again")
        Directory.CreateDirectory(again)
        ' Importing out.dxf into a separate folder with the same StartID reuses the names 100.pzo
        ' and 101.pzo, so each pair of files can be compared by name.
        Assert.Empty(RunDxfAstm("Yes", CommandFile(folder, "<Action>Import</Action><FileName>" & dxf & "</FileName><DestinationPath>" & again & "</DestinationPath><StartID>100</StartID>")).Messages)
        For Each id As String In {"100.pzo", "101.pzo"}
            Dim before As clsPZO = ImportTests.ReadPiece(Path.Combine(folder, id))
            Dim after As clsPZO = ImportTests.ReadPiece(Path.Combine(again, id))
            ' GetRuleVectors fills baseIndex by reference; one variable serves all calls, since
            ' only the vectors are compared.
            Dim baseIndex As Integer
            ' Node by node, the coordinates and the rule vectors of each node's rule must match.
            Assert.Equal(before.GetNodes().attributi_nodi.Select(Function(n) n.p.x & "," & n.p.y & ":" & String.Join(";", before.GetRuleVectors(n.regola, baseIndex))),
                         after.GetNodes().attributi_nodi.Select(Function(n) n.p.x & "," & n.p.y & ":" & String.Join(";", after.GetRuleVectors(n.regola, baseIndex))))
        Next
    End Sub

    ''' <summary>
    ''' With "DXF", every piece is graded into three sizes; with "", only the sample size is
    ''' written, one block per piece. Neither case writes out.rul.
    ''' </summary>
    <Theory>
    <InlineData("DXF", 6)>
    <InlineData("", 2)>
    Public Sub WithoutRulGradingNoRuleFileIsWrittenAndWithoutDxfOnlyTheBaseSize(ByVal gradings As String, ByVal blockCount As Integer)
        Dim folder As String = ImportedPieces()

        Dim result = RunDxfAstm("Yes", ExportCommand(folder, gradings, Piece(Path.Combine(folder, "100.pzo"), "FRONT"), Piece(Path.Combine(folder, "101.pzo"), "BACK")))

        Assert.Empty(result.Messages)
        Assert.Equal(blockCount, Blocks(Path.Combine(folder, "out.dxf")).Count)
        Assert.False(File.Exists(Path.Combine(folder, "out.rul")))
    End Sub

    <Fact>
    Public Sub PieceThatIsNoCompoundFileIsDroppedAndTheOthersExported()
        Dim folder As String = ImportedPieces()
        Dim note As String = Path.Combine(folder, "note.txt")
        ' A text file at a real path that is no piece file.
        File.WriteAllText(note, "not a piece")

        ' The dropped piece names its file last: the fields of a piece go to the piece last added.
        Dim dropped As String = Piece("", "NOTE").Replace("<FileName></FileName>", "").Replace("</Piece>", "<FileName>" & note & "</FileName></Piece>")

        ' The dropped piece comes first, so BACK being exported shows the export goes on after the
        ' drop. The "" grading keeps it to one block per piece.
        Dim result = RunDxfAstm("Yes", ExportCommand(folder, "", dropped, Piece(Path.Combine(folder, "101.pzo"), "BACK")))

        ' The only message is msg0017 formatted with the text file's path.
        Assert.Equal({String.Format(Text("msg0017"), note)}, result.Messages)
        Assert.Equal({"Piece Name: BACK"}, Blocks(Path.Combine(folder, "out.dxf")).Select(Function(b) b(0)))
    End Sub

    <Fact>
    Public Sub SameNamedPiecesGetRunningNumbers()
        Dim folder As String = ImportedPieces()
        Dim front As String = Path.Combine(folder, "100.pzo")

        ' Messages aren't checked here; with no grading, each piece gives one block.
        RunDxfAstm("Yes", ExportCommand(folder, "", Piece(front, "Front"), Piece(front, "FRONT"), Piece(front, "Front1")))

        ' Names clash regardless of case. FRONT meets Front and becomes FRONT1; then Front1 meets
        ' FRONT1 and becomes Front11. So a new name is checked against the names already given,
        ' renamed ones included.
        Assert.Equal({"Piece Name: Front", "Piece Name: FRONT1", "Piece Name: Front11"}, Blocks(Path.Combine(folder, "out.dxf")).Select(Function(b) b(0)))
    End Sub

    <Fact>
    Public Sub AlternateGradeLinesGoIntoEverySizeAndACutoutNotchOnce()
        Dim folder As String = NewWorkFolder()
        ' VariantDxf adds an alternate grade reference line, a mirror line and a closed cutout
        ' with a notch to the FRONT block before import.
        Assert.Empty(RunDxfAstm("Yes", ImportTests.ImportCommand(folder, ImportTests.VariantDxf(folder))).Messages)

        ' FRONT alone, graded for DXF and RUL, gives three blocks.
        Dim result = RunDxfAstm("Yes", ExportCommand(folder, "DXF;RUL", Piece(Path.Combine(folder, "100.pzo"), "FRONT")))

        Assert.Empty(result.Messages)
        Dim dxf As String = Path.Combine(folder, "out.dxf")
        ' The grade reference line and the alternate one, in each size.
        Assert.Equal({2, 2, 2}, Blocks(dxf).Select(Function(b) b.Where(Function(e) e = "LINE 5").Count()))
        ' The notch on the first node of the closed cutout, written with the base size.
        Assert.Single(Regex.Matches(File.ReadAllText(dxf), "POINT\s+8\s+4\s+10\s+40\.000\s+20\s+30\.000\s"))
    End Sub

    ''' <summary>
    ''' The lines of a .rul record that WriteLine may have wrapped, from the line that starts with
    ''' start up to the next record, as one line with single spaces.
    ''' </summary>
    Private Shared Function RulRecord(ByVal rul As String(), ByVal start As String) As String
        ' Takes the first line starting with start. start must occur: FindIndex would give -1, and
        ' rul(i) would throw.
        Dim i As Integer = Array.FindIndex(rul, Function(l) l.StartsWith(start))
        ' Continuation lines are taken until one that opens with capitals or spaces and a colon,
        ' such as "RULE:". Number lines start with a digit or a minus and never stop it, while
        ' "END" has no colon and would join the last record.
        Dim record As IEnumerable(Of String) = rul.Skip(i + 1).TakeWhile(Function(l) Not Regex.IsMatch(l, "^[A-Z ]+:"))
        ' The record's first line and its continuations are joined with spaces and the whitespace
        ' is collapsed, so a list wrapped over two lines reads as one.
        Return Regex.Replace(String.Join(" ", {rul(i)}.Concat(record)), "\s+", " ").Trim()
    End Function

    <Fact>
    Public Sub RuleFileWithALongSizeListAndTheLastSizeAsSample()
        Dim folder As String = NewWorkFolder()
        ' Seven named sizes plus 3XL to 15XL make 20 sizes, enough to push the size list past 80
        ' characters. M sits at index 3.
        Dim sizes As String() = {"XXS", "XS", "S", "M", "L", "XL", "XXL"}.Concat(Enumerable.Range(3, 13).Select(Function(n) n & "XL")).ToArray()
        ' Rule 1 steps 5,2 and rule 2 steps 1,0 from each size to the next.
        File.WriteAllLines(Path.Combine(folder, "rules.rul"), {"UNITS: METRIC", "NUMBER OF SIZES: " & sizes.Length, "SIZE LIST: " & String.Join(" ", sizes), "SAMPLE SIZE: M",
                           "RULE: DELTA 1", String.Join(" ", sizes.Select(Function(s, i) 5 * (i - 3) & ".00, " & 2 * (i - 3) & ".00")),
                           "RULE: DELTA 2", String.Join(" ", sizes.Select(Function(s, i) i - 3 & ".00, 0.00")), "END"})
        ' The import reads the rules.rul just written, so the node rules carry these 20-size
        ' steps.
        Assert.Empty(RunDxfAstm("Yes", ImportTests.ImportCommand(folder, Path.Combine(folder, "pieces.dxf"))).Messages)
        Dim command As String = ExportCommand(folder, "RUL", Piece(Path.Combine(folder, "101.pzo"), "BACK"))
        ' The command file is rewritten in place: the sample becomes 15XL, the last size at index
        ' 19, and the size list holds all 20 sizes.
        File.WriteAllText(command, File.ReadAllText(command).Replace("<SampleSize>M<", "<SampleSize>15XL<").Replace("<Sizes>S;M;L;<", "<Sizes>" & String.Join(";", sizes) & ";<"))

        ' Only RUL grading is asked for, so out.rul is the file to check.
        Assert.Empty(RunDxfAstm("Yes", command).Messages)

        Dim rul As String() = File.ReadAllLines(Path.Combine(folder, "out.rul"))
        ' No line passes 80 characters, so long records wrap and are read back through RulRecord.
        Assert.True(rul.All(Function(l) l.Length <= 80))
        ' After rejoining, the size list must come back complete and in order.
        Assert.Equal("SIZE LIST: " & String.Join(" ", sizes), RulRecord(rul, "SIZE LIST:"))
        ' The first rule is node 10,10's rule 2, from 19 steps below the sample to zero.
        Assert.Equal("RULE: DELTA 1 " & String.Join(" ", sizes.Select(Function(s, i) i - 19 & ".00, 0.00")), RulRecord(rul, "RULE: DELTA 1"))
    End Sub

    <Fact>
    Public Sub SetSizeReBasesUpAndDownByTheRuleSteps()
        Dim folder As String = ImportedPieces()
        Dim fileName As String = Path.Combine(folder, "100.pzo")
        Dim baseIndex As Integer

        ' From M to L the points move by the M-to-L step, as in the export: the marker at 60,60 on
        ' rule 1 goes to 65,62.
        Assert.True(modChangeBaseSize.SetSize(fileName, "L"))
        Dim large As clsPZO = ImportTests.ReadPiece(fileName)
        Assert.Equal({"13,11", "215,12", "215,112", "13,111"}, large.GetNodes().attributi_nodi.Select(Function(n) n.p.x & "," & n.p.y))
        Assert.Equal({"65,62"}, large.GetMarkers().attributi_punti.Select(Function(m) m.p.x & "," & m.p.y))
        ' Called only for its baseIndex output, which now names L, index 2 of S;M;L.
        large.GetRuleVectors(1, baseIndex)
        Assert.Equal(2, baseIndex)

        ' Lower-case "s" is accepted. From L the points go back both steps: 13,11 - 3,1 - 1,0 =
        ' 9,10, and 215,12 - 5,2 - 5,2 = 205,8.
        Assert.True(modChangeBaseSize.SetSize(fileName, "s"))
        Dim small As clsPZO = ImportTests.ReadPiece(fileName)
        Assert.Equal({"9,10", "205,8", "205,108", "9,110"}, small.GetNodes().attributi_nodi.Select(Function(n) n.p.x & "," & n.p.y))
        small.GetRuleVectors(1, baseIndex)
        Assert.Equal(0, baseIndex)
    End Sub

    <Fact>
    Public Sub SetSizeLeavesTheBaseSizeAsItIsAndRefusesAnUnknownSize()
        Dim folder As String = ImportedPieces()
        Dim fileName As String = Path.Combine(folder, "100.pzo")
        Dim before As Byte() = File.ReadAllBytes(fileName)

        ' Setting the size that is already the base returns True and leaves the file byte for byte
        ' as it was.
        Assert.True(modChangeBaseSize.SetSize(fileName, "M"))
        Assert.Equal(before, File.ReadAllBytes(fileName))

        ' XL isn't in S;M;L. SetSize throws a clsCustomExceptions whose message is
        ' "ChangeBaseSize.dll", a CRLF and msg0053, and the file stays as it was.
        Dim refused = Assert.Throws(Of clsCustomExceptions)(Sub() modChangeBaseSize.SetSize(fileName, "XL"))
        Assert.Equal("ChangeBaseSize.dll" & vbCrLf & Text("msg0053"), refused.Message)
        Assert.Equal(before, File.ReadAllBytes(fileName))

        ' rules.rul is no piece file, and the message then ends in msg0052.
        Dim notAPiece As String = Path.Combine(folder, "rules.rul")
        Assert.Equal("ChangeBaseSize.dll" & vbCrLf & Text("msg0052"), Assert.Throws(Of clsCustomExceptions)(Sub() modChangeBaseSize.SetSize(notAPiece, "M")).Message)
    End Sub
End Class
