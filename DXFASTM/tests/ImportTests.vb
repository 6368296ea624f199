Imports DXF_ASTM

''' <summary>
''' The import job: DXF blocks of the base size become .pzo pieces, read back as the program reads
''' them (clsPZO.ReadFile).
''' </summary>
Public Class ImportTests

    ''' <summary>
    ''' The destination is the source folder and StartID is 100, so pieces are written from 100.pzo
    ''' upward. Extra elements, such as &lt;Sizes&gt;, are appended after the fixed ones.
    ''' </summary>
    Friend Shared Function ImportCommand(ByVal folder As String, ByVal dxf As String, ByVal ParamArray extra As String()) As String
        Return CommandFile(folder, {"<Action>Import</Action><FileName>" & dxf & "</FileName><DestinationPath>" & folder & "</DestinationPath><StartID>100</StartID>"}.Concat(extra).ToArray())
    End Function

    ''' <summary>
    ''' A False return from ReadFile, or any message box raised while reading, fails the test.
    ''' </summary>
    Friend Shared Function ReadPiece(ByVal fileName As String) As clsPZO
        Dim piece As New clsPZO
        Using watcher As New MessageBoxWatcher
            Assert.True(piece.ReadFile(fileName))
            Assert.Empty(watcher.Messages)
        End Using
        Return piece
    End Function

    Private Shared Function Points(ByVal nodes As PZO_Nodes) As String()
        ' Each node becomes "x,y #regola", so position and rule are checked in one string.
        Return nodes.attributi_nodi.Select(Function(n) n.p.x & "," & n.p.y & " #" & n.regola).ToArray()
    End Function

    <Fact>
    Public Sub ImportWritesEachBaseSizePieceWithItsGrading()
        Dim folder As String = NewWorkFolder()

        Dim result = RunDxfAstm("Yes", ImportCommand(folder, Path.Combine(folder, "pieces.dxf")))

        Assert.Empty(result.Messages)
        ' Blocks 1 (FRONT, M) and 3 (BACK, M); block 2 is size S and is left out.
        Assert.Equal({"100.pzo", "101.pzo"}, Directory.GetFiles(folder, "*.pzo").Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        ' FRONT's nodes come in boundary order, each with its rule number.
        Dim front As clsPZO = ReadPiece(Path.Combine(folder, "100.pzo"))
        Assert.Equal({"10,10 #2", "210,10 #1", "210,110 #1", "10,110 #2"}, Points(front.GetNodes()))
        Assert.Equal({"10,10 #2", "160,10 #1", "160,90 #1", "10,90 #2"}, Points(ReadPiece(Path.Combine(folder, "101.pzo")).GetNodes()))

        ' tipo goes through CSng so it can share a Single array with H and B.
        Dim notch As PZO_AttributiTacca = front.GetNotchAtPoint(1, -1)
        Assert.Equal({2.0!, 6.0!, 2.0!}, {CSng(notch.tipo), notch.H, notch.B})
        Dim marker As PZO_AttributiPunto = front.GetMarkers().attributi_punti.Single()
        ' The array is typed Single, so regola and dimension are compared as Singles.
        Assert.Equal({60.0!, 60.0!, 1, 2}, {marker.p.x, marker.p.y, marker.regola, marker.dimension})
        ' Drill hole 8, sized (Z 2.5) 1, mirrored 2: no "NM" text at the point.
        Assert.Equal(11S, marker.attributes)
        ' Exactly one text block, holding "CUT 2".
        Assert.Equal("CUT 2", front.GetTextBlocks().attributi_etichette.Single().testo)
        Assert.Equal({110.0!, 20.0!, 110.0!, 100.0!}, {front.GetGrainLine().p1.x, front.GetGrainLine().p1.y, front.GetGrainLine().p2.x, front.GetGrainLine().p2.y})

        ' Sizes S;M;L with base M; rule 1 steps 5,2 from S to M and from M to L (rules.rul).
        Dim baseIndex As Integer
        ' There are three vectors for three sizes: the S-to-M and M-to-L steps, then zero.
        ' baseIndex 1 is M's place in S;M;L.
        Assert.Equal({New PointF(5, 2), New PointF(5, 2), New PointF(0, 0)}, front.GetRuleVectors(1, baseIndex))
        Assert.Equal(1, baseIndex)
        ' Rule 2 has unequal steps, 1,0 then 3,1, so a node on it moves by different amounts going
        ' down and going up.
        Assert.Equal({New PointF(1, 0), New PointF(3, 1), New PointF(0, 0)}, front.GetRuleVectors(2, baseIndex))
    End Sub

    <Fact>
    Public Sub RuleTableWithoutUnitsLineStillGivesItsSizesAndRules()
        Dim folder As String = NewWorkFolder()
        Dim rules As String = Path.Combine(folder, "rules.rul")
        ' rules.rul is rewritten in place without its UNITS line before the import reads it.
        File.WriteAllLines(rules, File.ReadAllLines(rules).Where(Function(l) Not l.StartsWith("UNITS")))

        Dim result = RunDxfAstm("Yes", ImportCommand(folder, Path.Combine(folder, "pieces.dxf")))

        Assert.Empty(result.Messages)
        Dim baseIndex As Integer
        ' The rule 1 vectors are the same as with the UNITS line.
        Assert.Equal({New PointF(5, 2), New PointF(5, 2), New PointF(0, 0)}, ReadPiece(Path.Combine(folder, "100.pzo")).GetRuleVectors(1, baseIndex))
    End Sub

    ''' <summary>
    ''' The first block of pieces.dxf with, before its grade reference line, an alternate grade
    ''' reference line labelled 0 (taken by the node at 210,10 with "# 1, 0") and a mirror line on
    ''' the first side of the boundary, and a closed internal cutout with a notch on its first node.
    ''' </summary>
    Friend Shared Function VariantDxf(ByVal folder As String) As String
        ' The replaces below only hit if pieces.dxf uses LF line ends and exactly these spellings.
        Dim dxf As String = File.ReadAllText(Path.Combine(folder, "pieces.dxf"))
        ' This is the grade reference line as Entity spells it: layer 5, from 0,0 to 30,0.
        Dim gradeLine As String = Entity("LINE", 5, "10", "0.0", "20", "0.0", "11", "30.0", "21", "0.0")
        ' Inserted ahead of it, in this order: the alternate line on layer 5 from 210,10 to
        ' 210,40, its TEXT label "0" at the upper end, and the mirror line on layer 6 from 10,10
        ' to 210,10.
        dxf = ReplaceFirst(dxf, gradeLine, Entity("LINE", 5, "10", "210.0", "20", "10.0", "11", "210.0", "21", "40.0") &
                                           Entity("TEXT", 5, "10", "210.0", "20", "40.0", "40", "10.0", "1", "0") &
                                           Entity("LINE", 6, "10", "10.0", "20", "10.0", "11", "210.0", "21", "10.0") & gradeLine)
        ' Only the first "# 1" text written after y 10.0 and height 10.0 gains ", 0".
        dxf = ReplaceFirst(dxf, "20" & vbLf & "10.0" & vbLf & "40" & vbLf & "10.0" & vbLf & "1" & vbLf & "# 1" & vbLf, "20" & vbLf & "10.0" & vbLf & "40" & vbLf & "10.0" & vbLf & "1" & vbLf & "# 1, 0" & vbLf)
        ' Group 70 = 1 marks the polyline closed and 66 = 1 says vertices follow; everything is on
        ' layer 11.
        Dim cutout As String = Entity("POLYLINE", 11, "66", "1", "70", "1")
        ' Five vertices, the last repeating 40,30.
        For Each xy As String() In {({"40.0", "30.0"}), ({"80.0", "30.0"}), ({"80.0", "50.0"}), ({"40.0", "50.0"}), ({"40.0", "30.0"})}
            cutout &= Entity("VERTEX", 11, "10", xy(0), "20", xy(1))
        Next
        ' SEQEND closes the vertex list, and the POINT on layer 4 sits on the cutout's first node,
        ' 40,30.
        cutout &= "0" & vbLf & "SEQEND" & vbLf & Entity("POINT", 4, "10", "40.0", "20", "30.0", "30", "6.0", "39", "2.0")
        ' The cutout goes before the first ENDBLK only, so only the first block gets it.
        dxf = ReplaceFirst(dxf, "0" & vbLf & "ENDBLK" & vbLf, cutout & "0" & vbLf & "ENDBLK" & vbLf)
        Dim fileName As String = Path.Combine(folder, "variant.dxf")
        File.WriteAllText(fileName, dxf)
        Return fileName
    End Function

    Private Shared Function Entity(ByVal kind As String, ByVal layer As Integer, ByVal ParamArray groups As String()) As String
        ' One line per code or value, without padding, ending in a line feed so that entities can
        ' be concatenated.
        Return String.Join(vbLf, {"0", kind, "8", layer.ToString()}.Concat(groups)) & vbLf
    End Function

    Private Shared Function ReplaceFirst(ByVal text As String, ByVal oldValue As String, ByVal newValue As String) As String
        ' With no match, IndexOf gives -1 and Substring throws, so a DXF lacking the text stops
        ' VariantDxf rather than passing through unchanged.
        Dim i As Integer = text.IndexOf(oldValue)
        Return text.Substring(0, i) & newValue & text.Substring(i + oldValue.Length)
    End Function

    <Fact>
    Public Sub AlternateGradeLineBeforeTheMainOneAndMirrorLineOnTheFirstSide()
        Dim folder As String = NewWorkFolder()

        Dim result = RunDxfAstm("Yes", ImportCommand(folder, VariantDxf(folder)))

        Assert.Empty(result.Messages)
        Dim front As clsPZO = ReadPiece(Path.Combine(folder, "100.pzo"))
        ' The main grade reference line gives the origin; the boundary starts after the mirror line.
        Assert.Equal({0.0!, 0.0!, 30.0!, 0.0!}, {front.GetGradingLine().p1.x, front.GetGradingLine().p1.y, front.GetGradingLine().p2.x, front.GetGradingLine().p2.y})
        ' Unlike pieces.dxf imported as is, the node list now starts at 210,10, the end of the
        ' mirror line, and wraps round to 10,10.
        Assert.Equal({"210,10 #1", "210,110 #1", "10,110 #2", "10,10 #2"}, Points(front.GetNodes()))
        ' The cutout gives four nodes, the repeated closing vertex dropped, each on rule 0.
        Assert.Equal({"40,30 #0", "80,30 #0", "80,50 #0", "40,50 #0"}, Points(front.GetInnerShapes().Single().Nodes))
    End Sub

    <Fact>
    Public Sub PieceFileThatCannotBeCreatedIsReportedOncePerPiece()
        Dim folder As String = NewWorkFolder()
        ' The "missing" folder is never created, so creating each piece file fails.
        Dim missing As String = Path.Combine(folder, "missing")

        Dim result = RunDxfAstm("Yes", CommandFile(folder, "<Action>Import</Action><FileName>" & Path.Combine(folder, "pieces.dxf") & "</FileName><DestinationPath>" & missing & "</DestinationPath><StartID>100</StartID>"))

        ' There is one message per piece. Only the part before msg0006's text is compared:
        ' msg0022, the piece path, a CRLF, msg0033 and "(CreateDocFile)".
        Assert.Equal({"100", "101"}.Select(Function(id) Text("msg0022") & Path.Combine(missing, id & ".pzo") & vbCrLf & Text("msg0033") & "(CreateDocFile)"),
                     result.Messages.Select(Function(m) m.Split({Text("msg0006")}, StringSplitOptions.None)(0)))
    End Sub

    <Fact>
    Public Sub RuleTableWhoseSampleSizeDiffersFromTheDxfStopsTheImport()
        Dim folder As String = NewWorkFolder()
        ' The rule table's sample becomes L, while the DXF's stays M.
        File.WriteAllText(Path.Combine(folder, "rules.rul"), File.ReadAllText(Path.Combine(folder, "rules.rul")).Replace("SAMPLE SIZE: M", "SAMPLE SIZE: L"))

        Dim result = RunDxfAstm("Yes", ImportCommand(folder, Path.Combine(folder, "pieces.dxf")))

        ' A single message, compared up to msg0006's text, and no piece file is written.
        Assert.Equal(Text("msg0015") & vbCrLf & Text("msg0011"), result.Messages.Single().Split({Text("msg0006")}, StringSplitOptions.None)(0))
        Assert.Empty(Directory.GetFiles(folder, "*.pzo"))
    End Sub

    <Fact>
    Public Sub SampleSizeMissingFromTheCommandSizesStopsTheImport()
        Dim folder As String = NewWorkFolder()
        Dim dxf As String = Path.Combine(folder, "unruled.dxf")
        ' The DXF no longer names rules as its grade rule table, and the command's sizes S;L leave
        ' out the sample M.
        File.WriteAllText(dxf, File.ReadAllText(Path.Combine(folder, "pieces.dxf")).Replace("Grade Rule Table: rules", "Grade Rule Table: none"))

        Dim result = RunDxfAstm("Yes", ImportCommand(folder, dxf, "<Sizes>S;L;</Sizes>"))

        Assert.Equal(Text("msg0015") & vbCrLf & Text("msg0012"), result.Messages.Single().Split({Text("msg0006")}, StringSplitOptions.None)(0))
        Assert.Empty(Directory.GetFiles(folder, "*.pzo"))
    End Sub

    <Theory>
    <InlineData("Yes")>
    <InlineData("No")>
    Public Sub DxfWithoutSampleSizeAsksForTheSizeOfItsFirstBlock(ByVal answer As String)
        Dim folder As String = NewWorkFolder()
        Dim dxf As String = Path.Combine(folder, "unsized.dxf")
        ' The "Sample Size: M" label is removed, so the DXF names no sample.
        File.WriteAllText(dxf, File.ReadAllText(Path.Combine(folder, "pieces.dxf")).Replace("Sample Size: M", "Sample: none"))

        ' RunDxfAstm gets the answer to give to the question that follows.
        Dim result = RunDxfAstm(answer, ImportCommand(folder, dxf))

        ' The question ends with the size of the first block, M.
        Assert.Equal(Text("msg0007") & vbCrLf & Text("msg0008") & "M)?", result.Messages(0))
        If answer = "Yes" Then
            Assert.Single(result.Messages)
            ' With Yes, both M blocks become piece files.
            Assert.Equal(2, Directory.GetFiles(folder, "*.pzo").Length)
        Else
            ' With No, a second message stops the import.
            Assert.StartsWith(Text("msg0015") & vbCrLf & Text("msg0009"), result.Messages(1))
            Assert.Empty(Directory.GetFiles(folder, "*.pzo"))
        End If
    End Sub
End Class
