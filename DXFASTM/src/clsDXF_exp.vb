' Writes a DXF drawing through a shared StreamWriter as pairs of group-code and value lines. The
' drawing has a HEADER section, a TABLES section with line-type, layer and text-style tables, a
' BLOCKS section filled block by block, and an ENTITIES section that inserts those blocks. The
' per-piece methods read the outline, grading line, grain line, mirror line, markers, notches,
' annotation and inner shapes from a clsPZO and emit POLYLINE, LINE, POINT and TEXT entities. Each
' emitting path feeds its points to m_boundingBox, and WriteStyleSystemText places the style
' summary below that box, so it belongs after the piece geometry. With rule gradings on, rules
' found on points go into m_ruleTable and are labelled "# n", and Eof ends the DXF and then calls
' the rule table's Eof.
Option Explicit On
Imports System.IO

Public Class clsDXF_exp

    ''' <summary>
    ''' Collects the grading rules of labelled points; SetRuleTable gives it a header and Eof is
    ''' called on it after the DXF end marker.
    ''' </summary>
    Dim m_ruleTable As New clsRUL_exp

    ''' <summary>
    ''' When False, no rule labels are written and SetRuleTable is skipped; the property is typed
    ''' Object, so an assigned value is converted to Boolean when stored.
    ''' </summary>
    Private m_rulGradings As Boolean
    Friend Property RuleGradings As Object
        Get
            Return m_rulGradings
        End Get
        Set(value As Object)
            m_rulGradings = value
        End Set
    End Property

    ''' <summary>
    ''' Next text baseline for WriteStyleSystemText; it starts at the bounding box bottom-left and
    ''' moves down 12 units per line.
    ''' </summary>
    Private m_styleSystemTextPosition As PointF

    ''' <summary>
    ''' Layer records queued by InsertLayer and written in insertion order by WriteLayers.
    ''' </summary>
    Private m_layers As New Collection
    ''' <summary>
    ''' One layer table row: the layer name is number as text, and color goes out under group 62.
    ''' </summary>
    Private Structure Layer
        Dim number As Integer
        Dim color As Integer
    End Structure

    Private m_styleSystemText As StyleSystemText
    ''' <summary>
    ''' Setting this rebuilds the rule table header only if RuleGradings is already True, so
    ''' RuleGradings has to be set first.
    ''' </summary>
    Friend Property StyleSystemText As Object
        Get
            Return m_styleSystemText
        End Get
        Set(value As Object)
            m_styleSystemText = value
            If m_rulGradings Then SetRuleTable()
        End Set
    End Property

    'objects
    Private m_streamWriter As StreamWriter
    ''' <summary>
    ''' Every DXF line goes to this writer, so it must be set before WriteHeader or any other write.
    ''' </summary>
    Friend Property Writer As Object
        Get
            Return m_streamWriter
        End Get
        Set(value As Object)
            m_streamWriter = value
        End Set
    End Property
    ''' <summary>
    ''' Grows with every point passed to EvaluatePoint; its BottomLeft anchors the style summary
    ''' text.
    ''' </summary>
    Private m_boundingBox As New clsBoundingBox

    ''' <summary>
    ''' Copies the style data into a rule table header only when the grade rule table name is
    ''' non-empty. Any exception, such as Length on a Nothing name, is swallowed, and this call then
    ''' assigns no header. NumberOfSizes is the SizeList upper bound plus one: a list indexed 0 to 4
    ''' gives 5.
    ''' </summary>
    Private Sub SetRuleTable()
        Dim header As New RuleTableHeader
        Try
            If m_styleSystemText.GradeRuleTable.Length > 0 Then
                header.GradeRuleTable = m_styleSystemText.GradeRuleTable
                header.Author = m_styleSystemText.Author
                header.CreationDate = m_styleSystemText.CreationDate
                header.CreationTime = m_styleSystemText.CreationTime
                header.SampleSize = m_styleSystemText.SampleSize
                header.SizeList = m_styleSystemText.SizeList
                header.NumberOfSizes = header.SizeList.GetUpperBound(0) + 1
                header.StandardVersion = m_styleSystemText.StandardVersion
                header.Units = m_styleSystemText.Units
                m_ruleTable.RuleTableHeader = header
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Writes a HEADER section that sets the current layer ($CLAYER, group 8) to "1", then opens
    ''' TABLES and fills its LTYPE, LAYER and STYLE tables; Styles closes the TABLES section, so
    ''' this runs before StartBlocks.
    ''' </summary>
    Friend Sub WriteHeader()
        StartSection()
        m_streamWriter.WriteLine("  2")
        m_streamWriter.WriteLine("HEADER")
        m_streamWriter.WriteLine("  9")
        m_streamWriter.WriteLine("$CLAYER")
        m_streamWriter.WriteLine("  8")
        m_streamWriter.WriteLine("1")
        EndSection()
        LineTypes()

        ' Queues pairs of layer number and color index; WriteLayers emits them in exactly this
        ' order.
        InsertLayer(1, 7)
        InsertLayer(2, 1)
        InsertLayer(3, 2)
        InsertLayer(4, 3)
        InsertLayer(5, 5)
        InsertLayer(6, 5)
        InsertLayer(7, 5)
        InsertLayer(8, 4)
        InsertLayer(9, 5)
        InsertLayer(10, 5)
        InsertLayer(11, 4)
        InsertLayer(12, 6)
        InsertLayer(13, 4)

        InsertLayer(14, 7)
        InsertLayer(15, 7)

        InsertLayer(50, 7)
        InsertLayer(51, 7)
        InsertLayer(52, 7)
        InsertLayer(53, 7)
        InsertLayer(54, 7)
        InsertLayer(55, 7)

        InsertLayer(80, 7)
        InsertLayer(81, 7)
        InsertLayer(82, 7)
        InsertLayer(83, 7)
        InsertLayer(84, 7)
        InsertLayer(85, 7)
        InsertLayer(86, 7)
        InsertLayer(87, 7)
        WriteLayers()
        Styles()
    End Sub

    ''' <summary>
    ''' Opens the TABLES section and defines a single line type, CONTINUOUS, which every layer row
    ''' names under group 6.
    ''' </summary>
    Private Sub LineTypes()
        StartTables()
        StartTable()
        m_streamWriter.WriteLine("  2")
        m_streamWriter.WriteLine("LTYPE")
        m_streamWriter.WriteLine(" 70")
        m_streamWriter.WriteLine("  1")
        m_streamWriter.WriteLine("  0")
        m_streamWriter.WriteLine("LTYPE")
        m_streamWriter.WriteLine("  2")
        m_streamWriter.WriteLine("CONTINUOUS")
        m_streamWriter.WriteLine(" 70")
        m_streamWriter.WriteLine(" 64")
        m_streamWriter.WriteLine("  3")
        m_streamWriter.WriteLine("SOLIDLINE")
        m_streamWriter.WriteLine(" 72")
        m_streamWriter.WriteLine(" 65")
        m_streamWriter.WriteLine(" 73")
        m_streamWriter.WriteLine("  0")
        m_streamWriter.WriteLine(" 40")
        m_streamWriter.WriteLine("0.000")
        EndTable()
    End Sub

    ''' <summary>
    ''' The Long arguments are narrowed into the Integer fields of Layer.
    ''' </summary>
    Private Sub InsertLayer(number As Long, color As Long)
        Dim lay As New Layer
        lay.number = number
        lay.color = color
        m_layers.Add(lay)
    End Sub

    ''' <summary>
    ''' Group 70 carries the row count from m_layers; with the layers queued by WriteHeader that is
    ''' 29, written as " 29". Each row then gets flags 0, its color under group 62 and the
    ''' CONTINUOUS line type.
    ''' </summary>
    Private Sub WriteLayers()
        StartTable()
        m_streamWriter.WriteLine("  2")
        m_streamWriter.WriteLine("LAYER")
        m_streamWriter.WriteLine(" 70")
        m_streamWriter.WriteLine(" " & m_layers.Count.ToString)
        Dim lay As New Layer
        For Each lay In m_layers
            m_streamWriter.WriteLine("  0")
            m_streamWriter.WriteLine("LAYER")
            m_streamWriter.WriteLine("  2")
            m_streamWriter.WriteLine(lay.number.ToString)
            m_streamWriter.WriteLine(" 70")
            m_streamWriter.WriteLine("  0")
            m_streamWriter.WriteLine(" 62")
            m_streamWriter.WriteLine("  " & lay.color.ToString)
            m_streamWriter.WriteLine("  6")
            m_streamWriter.WriteLine("CONTINUOUS")
        Next
        EndTable()
    End Sub

    ''' <summary>
    ''' Defines one text style, STANDARD, with fixed height 0 so each TEXT entity gives its own
    ''' height under group 40, then closes this table and the TABLES section opened by LineTypes.
    ''' </summary>
    Private Sub Styles()
        StartTable()
        m_streamWriter.WriteLine("  2")
        m_streamWriter.WriteLine("STYLE")
        m_streamWriter.WriteLine(" 70")
        m_streamWriter.WriteLine("  1")
        m_streamWriter.WriteLine("  0")
        m_streamWriter.WriteLine("STYLE")
        m_streamWriter.WriteLine("  2")
        m_streamWriter.WriteLine("STANDARD")
        m_streamWriter.WriteLine(" 70")
        m_streamWriter.WriteLine("  0")
        m_streamWriter.WriteLine(" 40")
        m_streamWriter.WriteLine("0.0000")
        m_streamWriter.WriteLine(" 41")
        m_streamWriter.WriteLine("1.000")
        m_streamWriter.WriteLine(" 50")
        m_streamWriter.WriteLine("0.000")
        m_streamWriter.WriteLine(" 71")
        m_streamWriter.WriteLine("  0")
        m_streamWriter.WriteLine(" 42")
        m_streamWriter.WriteLine("1.000")
        m_streamWriter.WriteLine("  3")
        m_streamWriter.WriteLine("txt")
        m_streamWriter.WriteLine("  4")
        m_streamWriter.WriteLine("   ")
        EndTable()
        EndSection()
    End Sub

    ''' <summary>
    ''' Opens the BLOCKS section; StartBlock and EndBlock pairs follow, and EndSection must close it
    ''' after the last EndBlock.
    ''' </summary>
    Friend Sub StartBlocks()
        StartSection()
        m_streamWriter.WriteLine("  2")
        m_streamWriter.WriteLine("BLOCKS")
    End Sub

    ''' <summary>
    ''' The block's base point is the origin on layer "1". InsertEntities inserts blocks named "1"
    ''' to n, so block names have to be those numbers as text.
    ''' </summary>
    Friend Sub StartBlock(blockName As String)
        m_streamWriter.WriteLine("  0")
        m_streamWriter.WriteLine("BLOCK")
        m_streamWriter.WriteLine("  8")
        m_streamWriter.WriteLine("1")
        m_streamWriter.WriteLine("  2")
        m_streamWriter.WriteLine(blockName)
        m_streamWriter.WriteLine(" 70")
        m_streamWriter.WriteLine("0")
        m_streamWriter.WriteLine(" 10")
        m_streamWriter.WriteLine("0.000")
        m_streamWriter.WriteLine(" 20")
        m_streamWriter.WriteLine("0.000")
    End Sub

    ''' <summary>
    ''' Group 66 set to 1 says VERTEX entities follow until SEQEND; a flag of 1 marks the polyline
    ''' closed and 0 leaves it open.
    ''' </summary>
    Private Sub StartPolyline(layer As Integer, flag As Integer)
        m_streamWriter.WriteLine("  0")
        m_streamWriter.WriteLine("POLYLINE")
        m_streamWriter.WriteLine("  8")
        m_streamWriter.WriteLine(layer.ToString)
        m_streamWriter.WriteLine(" 66")
        m_streamWriter.WriteLine("1")
        m_streamWriter.WriteLine(" 70")
        m_streamWriter.WriteLine("  " & flag.ToString)
    End Sub

    ''' <summary>
    ''' Ends the vertex list begun by StartPolyline.
    ''' </summary>
    Private Sub EndPolyline()
        m_streamWriter.WriteLine("  0")
        m_streamWriter.WriteLine("SEQEND")
    End Sub

    ''' <summary>
    ''' Stacks piece labels upward from the first point of the text line, 12 units apart at height
    ''' 10, so for p1.y = 100 the lines sit at 100, 112 and 124. An empty size falls back to the
    ''' style sample size, which needs StyleSystemText set. The base size adds seven more lines, ten
    ''' in all.
    ''' </summary>
    Friend Sub WritePieceSystemText(pzo As clsPZO, size As String, isBaseSize As Boolean)
        Dim textLine As PZO_Line = pzo.GetTextLine
        Dim x As Single = textLine.p1.x
        Dim y As Single = textLine.p1.y
        WriteText(x, y, DXF_Layers.piece_boundary, "Piece Name: " & pzo.PieceName, 0, 10)
        y += 12
        If size = String.Empty Then size = m_styleSystemText.SampleSize
        WriteText(x, y, DXF_Layers.piece_boundary, "Size: " & size, 0, 10)
        y += 12
        WriteText(x, y, DXF_Layers.piece_boundary, "Quantity: " & pzo.Quantity, 0, 10)
        y += 12
        If isBaseSize Then
            WriteText(x, y, DXF_Layers.piece_boundary, "Rotation: " & pzo.Rotation, 0, 10)
            y += 12
            WriteText(x, y, DXF_Layers.piece_boundary, "Flip: " & pzo.Flip, 0, 10)
            y += 12
            WriteText(x, y, DXF_Layers.piece_boundary, "Tilt: " & pzo.Tilt, 0, 10)
            y += 12
            WriteText(x, y, DXF_Layers.piece_boundary, "Fold: " & pzo.Fold, 0, 10)
            y += 12
            WriteText(x, y, DXF_Layers.piece_boundary, "Annotation: " & pzo.AnnotationText, 0, 10)
            y += 12
            WriteText(x, y, DXF_Layers.piece_boundary, "Category: " & pzo.Category, 0, 10)
            y += 12
            WriteText(x, y, DXF_Layers.piece_boundary, "Material: " & pzo.Category, 0, 10)
            y += 12
        End If
    End Sub

    ''' <summary>
    ''' Only X and Y are written, so the polyline vertices are two-dimensional.
    ''' </summary>
    Private Sub WriteVertex(x As Single, y As Single, layer As Integer)
        m_streamWriter.WriteLine("  0")
        m_streamWriter.WriteLine("VERTEX")
        m_streamWriter.WriteLine("  8")
        m_streamWriter.WriteLine(layer.ToString)
        m_streamWriter.WriteLine(" 10")
        m_streamWriter.WriteLine(FmtSngValue(x, 3))
        m_streamWriter.WriteLine(" 20")
        m_streamWriter.WriteLine(FmtSngValue(y, 3))
    End Sub

    Private Sub WriteLine(x1 As Single, y1 As Single, x2 As Single, y2 As Single, layer As Integer)
        m_streamWriter.WriteLine("  0")
        m_streamWriter.WriteLine("LINE")
        m_streamWriter.WriteLine("  8")
        m_streamWriter.WriteLine(layer.ToString)
        m_streamWriter.WriteLine(" 10")
        m_streamWriter.WriteLine(FmtSngValue(x1, 3))
        m_streamWriter.WriteLine(" 20")
        m_streamWriter.WriteLine(FmtSngValue(y1, 3))
        m_streamWriter.WriteLine(" 11")
        m_streamWriter.WriteLine(FmtSngValue(x2, 3))
        m_streamWriter.WriteLine(" 21")
        m_streamWriter.WriteLine(FmtSngValue(y2, 3))
    End Sub

    ''' <summary>
    ''' The entity is left open after group 20, so WritePoints and WriteInnerShapePoints can append
    ''' Z (30), thickness (39) and angle (50) groups to it before the next "  0".
    ''' </summary>
    Private Sub WritePoint(x As Single, y As Single, layer As Integer)
        m_streamWriter.WriteLine("  0")
        m_streamWriter.WriteLine("POINT")
        m_streamWriter.WriteLine("  8")
        m_streamWriter.WriteLine(layer.ToString)
        m_streamWriter.WriteLine(" 10")
        m_streamWriter.WriteLine(FmtSngValue(x, 3))
        m_streamWriter.WriteLine(" 20")
        m_streamWriter.WriteLine(FmtSngValue(y, 3))
    End Sub

    ''' <summary>
    ''' Only the insertion point reaches the bounding box, not the extent of the text; the angle is
    ''' in degrees, as group 50 expects.
    ''' </summary>
    Private Sub WriteText(x As Single, y As Single, layer As Integer, _
                          text As String, Optional angle As Single = 0, Optional height As Single = 10)
        m_boundingBox.EvaluatePoint(x, y)
        m_streamWriter.WriteLine("  0")
        m_streamWriter.WriteLine("TEXT")
        m_streamWriter.WriteLine("  8")
        m_streamWriter.WriteLine(layer.ToString)
        m_streamWriter.WriteLine(" 10")
        m_streamWriter.WriteLine(FmtSngValue(x, 3))
        m_streamWriter.WriteLine(" 20")
        m_streamWriter.WriteLine(FmtSngValue(y, 3))
        m_streamWriter.WriteLine(" 40")
        m_streamWriter.WriteLine(FmtSngValue(height, 3))
        m_streamWriter.WriteLine(" 50")
        m_streamWriter.WriteLine(FmtSngValue(angle, 3))
        m_streamWriter.WriteLine("  1")
        m_streamWriter.WriteLine(text)
    End Sub

    Friend Sub EndBlock()
        m_streamWriter.WriteLine("  0")
        m_streamWriter.WriteLine("ENDBLK")
    End Sub

    Private Sub StartTables()
        StartSection()
        m_streamWriter.WriteLine("  2")
        m_streamWriter.WriteLine("TABLES")
    End Sub

    Friend Sub StartSection()
        m_streamWriter.WriteLine("  0")
        m_streamWriter.WriteLine("SECTION")
    End Sub

    Friend Sub EndSection()
        m_streamWriter.WriteLine("  0")
        m_streamWriter.WriteLine("ENDSEC")
    End Sub

    ''' <summary>
    ''' Nothing may be written to the DXF after EOF; the rule table's Eof runs right after it.
    ''' </summary>
    Friend Sub Eof()
        m_streamWriter.WriteLine("  0")
        m_streamWriter.WriteLine("EOF")
        m_ruleTable.Eof()
    End Sub

    Private Sub StartTable()
        m_streamWriter.WriteLine("  0")
        m_streamWriter.WriteLine("TABLE")
    End Sub

    Private Sub EndTable()
        m_streamWriter.WriteLine("  0")
        m_streamWriter.WriteLine("ENDTAB")
    End Sub

    ''' <summary>
    ''' Writes eight lines under the drawn geometry, starting at the bounding box bottom-left and
    ''' stepping 12 units down each time, so a bottom at y = 0 puts them at -12 through -96. Each
    ''' line also pushes the box lower, so this call belongs after all piece geometry.
    ''' </summary>
    Friend Sub WriteStyleSystemText()
        SetStyleSystemTextPosition()

        m_styleSystemTextPosition.Y -= 12
        WriteText(m_styleSystemTextPosition.X, m_styleSystemTextPosition.Y, DXF_Layers.piece_boundary, _
                  "ASTM/D13Proposal 1 Version: " & m_styleSystemText.StandardVersion, 0, 10)
        m_styleSystemTextPosition.Y -= 12
        WriteText(m_styleSystemTextPosition.X, m_styleSystemTextPosition.Y, DXF_Layers.piece_boundary, _
                  "Units: " & m_styleSystemText.Units, 0, 10)
        m_styleSystemTextPosition.Y -= 12
        WriteText(m_styleSystemTextPosition.X, m_styleSystemTextPosition.Y, DXF_Layers.piece_boundary, _
                  "Grade Rule Table: " & Path.GetFileNameWithoutExtension(m_styleSystemText.GradeRuleTable), 0, 10)
        m_styleSystemTextPosition.Y -= 12
        WriteText(m_styleSystemTextPosition.X, m_styleSystemTextPosition.Y, DXF_Layers.piece_boundary, _
                  "Sample Size: " & m_styleSystemText.SampleSize, 0, 10)
        m_styleSystemTextPosition.Y -= 12
        WriteText(m_styleSystemTextPosition.X, m_styleSystemTextPosition.Y, DXF_Layers.piece_boundary, _
                  "Author: " & m_styleSystemText.Author, 0, 10)
        m_styleSystemTextPosition.Y -= 12
        WriteText(m_styleSystemTextPosition.X, m_styleSystemTextPosition.Y, DXF_Layers.piece_boundary, _
                  "Creation Time: " & m_styleSystemText.CreationTime, 0, 10)
        m_styleSystemTextPosition.Y -= 12
        WriteText(m_styleSystemTextPosition.X, m_styleSystemTextPosition.Y, DXF_Layers.piece_boundary, _
                  "Creation Date: " & m_styleSystemText.CreationDate, 0, 10)
        m_styleSystemTextPosition.Y -= 12
        WriteText(m_styleSystemTextPosition.X, m_styleSystemTextPosition.Y, DXF_Layers.piece_boundary, _
                  "Style Name: " & m_styleSystemText.StyleName, 0, 10)
    End Sub

    ''' <summary>
    ''' BottomLeft is read at call time, so the position reflects only the points evaluated so far.
    ''' </summary>
    Private Sub SetStyleSystemTextPosition()
        Dim pt As PointF = m_boundingBox.BottomLeft
        m_styleSystemTextPosition.X = pt.X
        m_styleSystemTextPosition.Y = pt.Y
    End Sub

    ''' <summary>
    ''' The grading line goes on the grade reference layer, and for the base size its two ends are
    ''' also written as turn points; the alternate grade reference lines follow.
    ''' </summary>
    Friend Sub WriteGradingLine(pzo As clsPZO, isBaseSize As Boolean)
        Dim gradingLine As PZO_GradingLine = pzo.GetGradingLine()
        m_boundingBox.EvaluatePoint(gradingLine.p1.x, gradingLine.p1.y)
        m_boundingBox.EvaluatePoint(gradingLine.p2.x, gradingLine.p2.y)
        WriteLine(gradingLine.p1.x, gradingLine.p1.y, gradingLine.p2.x, gradingLine.p2.y, DXF_Layers.grade_reference_lines)
        If isBaseSize Then
            WritePoint(gradingLine.p1.x, gradingLine.p1.y, DXF_Layers.turn_points)
            WritePoint(gradingLine.p2.x, gradingLine.p2.y, DXF_Layers.turn_points)
        End If
        WriteAlternateGradeReferenceLines(pzo, isBaseSize)
    End Sub

    ''' <summary>
    ''' Returns at once when the piece has no alternate lines. For the base size, each line's start
    ''' point is labelled with its array index j, such as "0" for the first line of a zero-based
    ''' array.
    ''' </summary>
    Private Sub WriteAlternateGradeReferenceLines(pzo As clsPZO, isBaseSize As Boolean)
        Dim alternateGradeReferenceLines As PZO_Line() = pzo.GetAlternateGradeReferenceLines
        If alternateGradeReferenceLines Is Nothing Then Exit Sub
        For j As Integer = alternateGradeReferenceLines.GetLowerBound(0) To alternateGradeReferenceLines.GetUpperBound(0)
            m_boundingBox.EvaluatePoint(alternateGradeReferenceLines(j).p1.x, alternateGradeReferenceLines(j).p1.y)
            m_boundingBox.EvaluatePoint(alternateGradeReferenceLines(j).p2.x, alternateGradeReferenceLines(j).p2.y)
            WriteLine(alternateGradeReferenceLines(j).p1.x, alternateGradeReferenceLines(j).p1.y, _
                      alternateGradeReferenceLines(j).p2.x, alternateGradeReferenceLines(j).p2.y, DXF_Layers.grade_reference_lines)
            If isBaseSize Then
                WritePoint(alternateGradeReferenceLines(j).p1.x, alternateGradeReferenceLines(j).p1.y, DXF_Layers.turn_points)
                WritePoint(alternateGradeReferenceLines(j).p2.x, alternateGradeReferenceLines(j).p2.y, DXF_Layers.turn_points)
                WriteText(alternateGradeReferenceLines(j).p1.x, alternateGradeReferenceLines(j).p1.y, DXF_Layers.grade_reference_lines, j.ToString, 0, 10)
            End If
        Next
        alternateGradeReferenceLines = Nothing
    End Sub

    ''' <summary>
    ''' Rule labels appear only for the base size, only with RuleGradings on, and only at an end
    ''' whose rule number (n1 or n2) is nonzero. The label is "# " followed by the value InsertRule
    ''' returns for that end's rule vectors.
    ''' </summary>
    Friend Sub WriteGrainLine(pzo As clsPZO, isBaseSize As Boolean)
        Dim rule As Integer
        Dim grainLine As PZO_Line = pzo.GetGrainLine()
        m_boundingBox.EvaluatePoint(grainLine.p1.x, grainLine.p1.y)
        m_boundingBox.EvaluatePoint(grainLine.p2.x, grainLine.p2.y)
        WriteLine(grainLine.p1.x, grainLine.p1.y, grainLine.p2.x, grainLine.p2.y, DXF_Layers.grain_line)
        If isBaseSize Then
            WritePoint(grainLine.p1.x, grainLine.p1.y, DXF_Layers.turn_points)

            ' Not applies to the comparison, so this reads as n1 <> 0 And m_rulGradings.
            If Not grainLine.n1 = 0 And m_rulGradings Then
                Dim nextMove As PointF() = pzo.GetRuleVectors(grainLine.n1, rule)
                Dim val As String = "# " & CStr(m_ruleTable.InsertRule(nextMove, rule))
                nextMove = Nothing
                WriteText(grainLine.p1.x, grainLine.p1.y, DXF_Layers.turn_points, val, 0, 10)
            End If

            WritePoint(grainLine.p2.x, grainLine.p2.y, DXF_Layers.turn_points)
            If Not grainLine.n2 = 0 And m_rulGradings Then
                Dim nextMove As PointF() = pzo.GetRuleVectors(grainLine.n2, rule)
                Dim val As String = "# " & CStr(m_ruleTable.InsertRule(nextMove, rule))
                nextMove = Nothing
                WriteText(grainLine.p2.x, grainLine.p2.y, DXF_Layers.turn_points, val, 0, 10)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Appends a copy of node 0 so the closed boundary polyline ends where it began; a piece with 4
    ''' nodes writes 5 vertices. Points and notches are written only for the base size, and the
    ''' mirror line for every size.
    ''' </summary>
    Friend Sub WriteOuterShape(pzo As clsPZO, isBaseSize As Boolean)
        Dim nodes As PZO_Nodes = pzo.GetNodes()
        nodes.numero_nodi += 1
        ReDim Preserve nodes.attributi_nodi(nodes.numero_nodi - 1)
        nodes.attributi_nodi(nodes.numero_nodi - 1) = nodes.attributi_nodi(0)
        StartPolyline(DXF_Layers.piece_boundary, 1)
        For i As Integer = 0 To nodes.numero_nodi - 1
            m_boundingBox.EvaluatePoint(nodes.attributi_nodi(i).p.x, nodes.attributi_nodi(i).p.y)
            WriteVertex(nodes.attributi_nodi(i).p.x, nodes.attributi_nodi(i).p.y, DXF_Layers.piece_boundary)
        Next
        EndPolyline()
        If isBaseSize Then WritePoints(pzo)
        WriteMirrorLine(pzo)
    End Sub

    ''' <summary>
    ''' A mirror line whose ends coincide counts as absent, and nothing is written for it.
    ''' </summary>
    Private Sub WriteMirrorLine(pzo As clsPZO)
        Dim mirrorLine As PZO_Line = pzo.GetMirrorLine()
        If mirrorLine.p1.x = mirrorLine.p2.x And mirrorLine.p1.y = mirrorLine.p2.y Then Exit Sub
        m_boundingBox.EvaluatePoint(mirrorLine.p1.x, mirrorLine.p1.y)
        m_boundingBox.EvaluatePoint(mirrorLine.p2.x, mirrorLine.p2.y)
        WriteLine(mirrorLine.p1.x, mirrorLine.p1.y, mirrorLine.p2.x, mirrorLine.p2.y, DXF_Layers.mirror_line)
    End Sub

    ''' <summary>
    ''' Builds the same closed node list as WriteOuterShape, with node 0 repeated at the end, and
    ''' finds its orientation once for the notch angles.
    ''' </summary>
    Private Sub WritePoints(pzo As clsPZO)
        Dim rule As Integer
        Dim j As Integer
        Dim nodes As PZO_Nodes = pzo.GetNodes()
        nodes.numero_nodi += 1
        ReDim Preserve nodes.attributi_nodi(nodes.numero_nodi - 1)
        nodes.attributi_nodi(nodes.numero_nodi - 1) = nodes.attributi_nodi(0)
        Dim isClockwise As Boolean = PolygonIsOrientedClockwise(nodes)
        ' Corner nodes (tipo 1) go on the turn points layer, and curve nodes on the curve points
        ' layer.
        For i As Integer = 0 To nodes.numero_nodi - 1
            m_boundingBox.EvaluatePoint(nodes.attributi_nodi(i).p.x, nodes.attributi_nodi(i).p.y)
            Dim nodeLayer As Short
            If nodes.attributi_nodi(i).tipo = 1 Then '1 = corner, 0 = curve
                nodeLayer = DXF_Layers.turn_points
            Else
                nodeLayer = DXF_Layers.curve_points
            End If
            WritePoint(nodes.attributi_nodi(i).p.x, nodes.attributi_nodi(i).p.y, nodeLayer)

            ' j maps the closing copy back to node 0, the index that the rule, grade line and
            ' notch lookups use for it.
            If (i = nodes.numero_nodi - 1) Then
                j = 0
            Else
                j = i
            End If
            ' A nonzero regola with gradings on adds a rule label, unless GetRuleVectors returns
            ' Nothing for that rule.
            If Not nodes.attributi_nodi(j).regola = 0 And m_rulGradings Then
                Dim nextMove As PointF() = pzo.GetRuleVectors(nodes.attributi_nodi(j).regola, rule)
                If nextMove IsNot Nothing Then
                    Dim val As String = "# " & CStr(m_ruleTable.InsertRule(nextMove, rule))
                    nextMove = Nothing
                    Dim gradeReferenceLineIndex As Integer
                    ' A node with nonzero rotaz gets ", k" appended, where k is the grade
                    ' reference line found for it, so "# 3" may become "# 3, 1"; a negative k adds
                    ' nothing. The outline passes -1 as the source, markers pass -2 and inner
                    ' shapes pass their own index.
                    If Not nodes.attributi_nodi(j).rotaz = 0 Then
                        gradeReferenceLineIndex = pzo.GetGradeReferenceLineAtPoint(j, -1)
                        If Not gradeReferenceLineIndex < 0 Then
                            val &= ", " & gradeReferenceLineIndex.ToString
                        End If
                    End If

                    WriteText(nodes.attributi_nodi(j).p.x, nodes.attributi_nodi(j).p.y, _
                              nodeLayer, val, 0, 10)
                End If
            End If
            ' Notches are handled once per real node and never for the closing copy.
            If Not i = nodes.numero_nodi - 1 Then
                Dim notch As PZO_AttributiTacca = pzo.GetNotchAtPoint(j, -1)
                ' A zero size bitmask means no notch at this node; a nonzero distanza shows a
                ' warning and writes no notch point.
                If Not notch.bitmask_taglie = 0 Then
                    If Not notch.distanza = 0 Then
                        MsgBox(GetLocalizedResourceString("msg0049") & pzo.PieceName & _
                               GetLocalizedResourceString("msg0050") & vbCrLf & GetLocalizedResourceString("msg0051"), _
                               MsgBoxStyle.Exclamation, My.Application.Info.AssemblyName)
                    Else
                        ' The notch is a POINT whose Z (group 30) holds H and whose thickness
                        ' (group 39) holds B, or 0 when tipo is below 2; group 50 then carries its
                        ' angle.
                        WritePoint(nodes.attributi_nodi(j).p.x, nodes.attributi_nodi(j).p.y, DXF_Layers.V_notch_I_notch)
                        m_streamWriter.WriteLine(" 30")
                        m_streamWriter.WriteLine(FmtSngValue(notch.H, 3))
                        m_streamWriter.WriteLine(" 39")
                        If notch.tipo < 2 Then
                            m_streamWriter.WriteLine("0.000")
                        Else
                            m_streamWriter.WriteLine(FmtSngValue(notch.B, 3))
                        End If

                        ' The neighbours wrap around the closed list: with 5 real nodes
                        ' numero_nodi is 6, so node 0 takes node 4 as previous and node 1 as next,
                        ' and node 4 takes node 5, the copy of node 0, as next.
                        Dim i2 As Integer = j 'index of vertex
                        Dim i1, i3 As Integer
                        If (i2 = 0) Then
                            i1 = nodes.numero_nodi - 2
                        Else
                            i1 = i2 - 1
                        End If
                        i3 = i2 + 1
                        Dim p1, p2, p3 As PointF
                        p1.X = nodes.attributi_nodi(i1).p.x
                        p1.Y = nodes.attributi_nodi(i1).p.y
                        p2.X = nodes.attributi_nodi(i2).p.x
                        p2.Y = nodes.attributi_nodi(i2).p.y
                        p3.X = nodes.attributi_nodi(i3).p.x
                        p3.Y = nodes.attributi_nodi(i3).p.y
                        ' RAD2DEG is 180/π and turns radians into degrees, so π/2 becomes 90.
                        Dim bisectorAngle As Single = CSng((GetAngleBisector(p1, p2, p3, isClockwise) + notch.angolo) * RAD2DEG)
                        ' The written angle is the bisector at the vertex, oriented by
                        ' isClockwise, plus the notch's own angolo, converted to degrees.
                        m_streamWriter.WriteLine(" 50")
                        m_streamWriter.WriteLine(FmtSngValue(bisectorAngle, 3))
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each marker is a point on the drill holes layer. Rule labels use the same "# n" and ", k"
    ''' form as outline nodes, with -2 given as the source for the grade line lookup.
    ''' </summary>
    Friend Sub WriteMarkers(pzo As clsPZO)
        Dim rule As Integer
        Dim markers As PZO_Markers = pzo.GetMarkers
        For i As Integer = 0 To markers.numero_punti - 1
            m_boundingBox.EvaluatePoint(markers.attributi_punti(i).p.x, markers.attributi_punti(i).p.y)
            WritePoint(markers.attributi_punti(i).p.x, markers.attributi_punti(i).p.y, DXF_Layers.drill_holes)

            If Not markers.attributi_punti(i).regola = 0 And m_rulGradings Then
                Dim nextMove As PointF() = pzo.GetRuleVectors(markers.attributi_punti(i).regola, rule)
                Dim val As String = "# " & CStr(m_ruleTable.InsertRule(nextMove, rule))
                nextMove = Nothing
                If Not markers.attributi_punti(i).rotaz = 0 Then
                    Dim gradeReferenceLineIndex As Integer = pzo.GetGradeReferenceLineAtPoint(i, -2)
                    If Not gradeReferenceLineIndex < 0 Then
                        val &= ", " & gradeReferenceLineIndex.ToString
                    End If
                End If
                WriteText(markers.attributi_punti(i).p.x, markers.attributi_punti(i).p.y, DXF_Layers.drill_holes, val, 0, 10)
            End If

        Next
    End Sub

    ''' <summary>
    ''' Line feeds (character 10) become backslashes, so "A", LF, "B" is written as "A\B"; every
    ''' other character, carriage returns included, passes through. The angle is converted from
    ''' radians, and the height comes from the text block.
    ''' </summary>
    Friend Sub WriteAnnotationText(pzo As clsPZO)
        Dim etichette As PZO_TextBlocks = pzo.GetTextBlocks
        For i As Integer = 0 To etichette.numero - 1
            Dim s As String = etichette.attributi_etichette(i).testo
            Dim c() As Char = s.ToCharArray
            s = String.Empty
            For j As Integer = c.GetLowerBound(0) To c.GetUpperBound(0)
                If Asc(c(j)) = 10 Then '\par
                    s &= "\"
                Else
                    s &= c(j)
                End If
            Next
            c = Nothing
            WriteText(etichette.attributi_etichette(i).p.x, etichette.attributi_etichette(i).p.y, _
                      DXF_Layers.annotation_text, s, CSng(etichette.attributi_etichette(i).angolo * RAD2DEG), etichette.attributi_etichette(i).altezza_testo)
        Next
    End Sub

    ''' <summary>
    ''' For each inner shape, bit 1 of flags marks it closed, and the bits 4 and 8 choose the layer:
    ''' 0 or 4 gives internal lines and 8 gives internal cutouts. For example, flags 9 gives a
    ''' closed cutout.
    ''' </summary>
    Friend Sub WriteInnerShapes(pzo As clsPZO, isBaseSize As Boolean)
        Dim inner_shape As New clsInnerShape
        Dim attributes As New PZO_Attributes
        Dim nodes As New PZO_Nodes
        Dim notches As New PZO_Notches
        Dim closed, internal As Boolean
        Dim j As Integer
        Dim layer As Integer
        Dim flag As Byte
        Dim innerShapes As clsInnerShape() = pzo.GetInnerShapes
        If innerShapes Is Nothing Then Exit Sub
        For i As Integer = innerShapes.GetLowerBound(0) To innerShapes.GetUpperBound(0)
            inner_shape = innerShapes(i)
            attributes = inner_shape.Attributes
            nodes = inner_shape.Nodes
            notches = inner_shape.Notches
            closed = attributes.flags And 1
            internal = attributes.flags And 2
            flag = attributes.flags And 12
            Select Case flag
                Case 0, 4
                    layer = DXF_Layers.internal_lines
                Case 8
                    layer = DXF_Layers.internal_cutouts
            End Select
            ' A closed shape whose last node differs from its first gets node 0 appended so the
            ' polyline returns to its start; shapes already ending on their first point, and open
            ' shapes, are left as they are.
            If Not (nodes.attributi_nodi(0).p.x = nodes.attributi_nodi(nodes.numero_nodi - 1).p.x And _
                nodes.attributi_nodi(0).p.y = nodes.attributi_nodi(nodes.numero_nodi - 1).p.y) And _
                closed Then
                nodes.numero_nodi += 1
                ReDim Preserve nodes.attributi_nodi(nodes.numero_nodi - 1)
                nodes.attributi_nodi(nodes.numero_nodi - 1) = nodes.attributi_nodi(0)
            End If
            ' IIf returns Object, which is converted to the Integer flag: 1 for closed and 0 for
            ' open.
            StartPolyline(layer, IIf(closed, 1, 0))
            For j = 0 To nodes.numero_nodi - 1
                m_boundingBox.EvaluatePoint(nodes.attributi_nodi(j).p.x, nodes.attributi_nodi(j).p.y)
                WriteVertex(nodes.attributi_nodi(j).p.x, nodes.attributi_nodi(j).p.y, layer)
            Next
            EndPolyline()
            ' The shape index is passed on so that notches and grade lines are looked up on this
            ' inner shape.
            If isBaseSize Then WriteInnerShapePoints(pzo, inner_shape, i)
        Next
        inner_shape = Nothing
        innerShapes = Nothing
    End Sub

    ''' <summary>
    ''' Here a closed shape always gets a closing copy. Only for a closed shape does the last index
    ''' read rule data from node 0, and write no notch; an open shape uses its own last node.
    ''' </summary>
    Private Sub WriteInnerShapePoints(pzo As clsPZO, sh As clsInnerShape, index As Integer)
        Dim rule As Integer
        Dim nodes As New PZO_Nodes
        Dim notches As New PZO_Notches
        Dim attributes As New PZO_Attributes
        Dim j As Integer 'index of node
        attributes = sh.Attributes
        nodes = sh.Nodes
        notches = sh.Notches
        Dim closed As Boolean = attributes.flags And 1
        If closed Then
            nodes.numero_nodi += 1
            ReDim Preserve nodes.attributi_nodi(nodes.numero_nodi - 1)
            nodes.attributi_nodi(nodes.numero_nodi - 1) = nodes.attributi_nodi(0)
        End If
        ' Node layers follow the same corner and curve rule as the outer outline.
        For k As Integer = 0 To nodes.numero_nodi - 1
            m_boundingBox.EvaluatePoint(nodes.attributi_nodi(k).p.x, nodes.attributi_nodi(k).p.y)
            Dim nodeLayer As Short
            If nodes.attributi_nodi(k).tipo = 1 Then '1 = corner, 0 = curve
                nodeLayer = DXF_Layers.turn_points
            Else
                nodeLayer = DXF_Layers.curve_points
            End If
            WritePoint(nodes.attributi_nodi(k).p.x, nodes.attributi_nodi(k).p.y, nodeLayer)

            If (k = nodes.numero_nodi - 1 And closed) Then
                j = 0
            Else
                j = k
            End If
            If Not nodes.attributi_nodi(j).regola = 0 And m_rulGradings Then
                Dim nextMove As PointF() = pzo.GetRuleVectors(nodes.attributi_nodi(j).regola, rule)
                Dim val As String = "# " & CStr(m_ruleTable.InsertRule(nextMove, rule))
                nextMove = Nothing
                If Not nodes.attributi_nodi(j).rotaz = 0 Then
                    Dim gradeReferenceLineIndex As Integer = pzo.GetGradeReferenceLineAtPoint(j, index)
                    If Not gradeReferenceLineIndex < 0 Then
                        val &= ", " & gradeReferenceLineIndex.ToString
                    End If
                End If
                WriteText(nodes.attributi_nodi(j).p.x, nodes.attributi_nodi(j).p.y, nodeLayer, val, 0, 10)
            End If

            ' Inner-shape notches get Z and thickness groups but, unlike outline notches, no group
            ' 50 angle.
            Dim notch As PZO_AttributiTacca = pzo.GetNotchAtPoint(j, index)
            ' As for the outer outline, the closing copy writes no notch: node 0's is written once.
            If Not notch.bitmask_taglie = 0 And Not (k = nodes.numero_nodi - 1 And closed) Then
                If Not notch.distanza = 0 Then
                    MsgBox(GetLocalizedResourceString("msg0049") & pzo.PieceName & _
                           GetLocalizedResourceString("msg0050") & vbCrLf & GetLocalizedResourceString("msg0051"), _
                           MsgBoxStyle.Exclamation, My.Application.Info.AssemblyName)
                Else
                    WritePoint(nodes.attributi_nodi(j).p.x, nodes.attributi_nodi(j).p.y, DXF_Layers.V_notch_I_notch)
                    m_streamWriter.WriteLine(" 30")
                    m_streamWriter.WriteLine(FmtSngValue(notch.H, 3))
                    m_streamWriter.WriteLine(" 39")
                    If notch.tipo < 2 Then
                        m_streamWriter.WriteLine("0.000")
                    Else
                        m_streamWriter.WriteLine(FmtSngValue(notch.B, 3))
                    End If
                End If
            End If
        Next
        sh = Nothing
    End Sub

    ''' <summary>
    ''' Opens ENTITIES and inserts blocks named "1" to number, each at the origin on layer "1"; with
    ''' number 3, blocks "1", "2" and "3" are placed. ENDSEC is not written here, so EndSection must
    ''' follow before Eof.
    ''' </summary>
    Friend Sub InsertEntities(number As Integer)
        StartSection()
        m_streamWriter.WriteLine("  2")
        m_streamWriter.WriteLine("ENTITIES")
        For i As Integer = 1 To number
            m_streamWriter.WriteLine("  0")
            m_streamWriter.WriteLine("INSERT")
            m_streamWriter.WriteLine("  8")
            m_streamWriter.WriteLine("1")
            m_streamWriter.WriteLine("  2")
            m_streamWriter.WriteLine(i.ToString)
            m_streamWriter.WriteLine(" 10")
            m_streamWriter.WriteLine("0.000")
            m_streamWriter.WriteLine(" 20")
            m_streamWriter.WriteLine("0.000")
        Next
    End Sub

End Class
