' Reads one DXF block section into collections of texts, lines, points and polylines, moves them
' so the block's grade reference line starts at the origin, and writes them out as a .pzo compound
' storage file made of named streams. Load must run first: it fills the four collections that
' every later query and Save read, then calls Normalize and TransformInternalLineIntoPolyline in
' that order. Texts are tied to points and shapes through Guid and owner fields set during Load.
' Save follows those links to read rule numbers and alternate grade reference line numbers for
' each node and marker. SizeList and BaseSizeIndex should be set before Save, since the size
' bitmask and the sizes stream come from them.
Imports System.IO

Partial Public Class clsBlock
    Inherits clsObjBase

    ''' <summary>
    ''' Zero-based index of the base size within SizeList; Save copies it unchanged into the sizes
    ''' stream as indice_base.
    ''' </summary>
    Dim m_baseSizeIndex As Integer
    ''' <summary>
    ''' Semicolon-separated size names. Save splits this string again to write the names and their
    ''' count, so it and m_bitmask_taglie must describe the same list.
    ''' </summary>
    Dim m_sizeList As String
    ''' <summary>
    ''' Text entities collected by Load. Besides labels, they carry rule numbers ("#n"), alternate
    ''' grade reference line numbers ("#n,m"), "NM" marks and numeric labels on grade reference line
    ''' ends, all matched to other entities by position.
    ''' </summary>
    Dim m_texts As New Collection
    ''' <summary>
    ''' Line entities. The grade, grain and mirror lines are looked up here, and lines on inner
    ''' layers are also copied into m_polylines after loading.
    ''' </summary>
    Dim m_lines As New Collection
    ''' <summary>
    ''' Point entities marking vertex attributes, notches and drill holes. Their Z and Width hold
    ''' notch depth, notch width or marker dimension.
    ''' </summary>
    Dim m_points As New Collection
    ''' <summary>
    ''' Polyline entities read from the DXF, plus the ones that TransformInternalLineIntoPolyline
    ''' derives from single lines.
    ''' </summary>
    Dim m_polylines As New Collection
    ''' <summary>
    ''' One bit per size, built by SetBitmaskTaglie and copied into every node, notch, marker and
    ''' label record that Save writes.
    ''' </summary>
    Dim m_bitmask_taglie As Integer

    Friend Property BaseSizeIndex
        Get
            Return m_baseSizeIndex
        End Get
        Set(ByVal value)
            m_baseSizeIndex = value
        End Set
    End Property

    Friend Property SizeList
        Get
            Return m_sizeList
        End Get
        Set(ByVal value)
            m_sizeList = value
            ' The SizeList setter is the only place in the class that rebuilds the bitmask, so
            ' writing m_sizeList directly would leave the two out of step.
            SetBitmaskTaglie()
        End Set
    End Property

    ''' <summary>
    ''' Builds a mask with the lowest n bits set for n sizes. Each size shifts the current byte left
    ''' one bit and sets bit 0, and after eight sizes the next byte is used. With 3 sizes byte 0
    ''' goes 1, 3, 7, giving 7; with 10 sizes byte 0 ends at 255 and byte 1 at 3.
    ''' </summary>
    Private Sub SetBitmaskTaglie()
        Dim byteIndex As Integer
        Dim maskBytes As Byte()
        Dim sizesInByte As Integer
        Dim sizes() As String

        ' Four bytes hold at most 32 sizes. A 33rd size indexes maskBytes(4) and raises
        ' IndexOutOfRangeException.
        ReDim maskBytes(3)
        byteIndex = 0

        ' sizesInByte is one more than the sizes already placed in the current byte, so the test
        ' below fires right after the eighth size is written. Resetting to 0 and then adding 1
        ' restarts the count for the next byte.
        sizesInByte = 1
        sizes = Split(m_sizeList, ";", -1, CompareMethod.Text)
        For Each s As String In sizes
            ' Doubling and adding 1 shifts in a set bit. After 8 steps the byte is 255 and a ninth
            ' step would overflow a Byte, which is why the index moves to the next byte at that
            ' point.
            maskBytes(byteIndex) = maskBytes(byteIndex) * 2 + 1
            If sizesInByte = 8 Then
                byteIndex += 1
                sizesInByte = 0
            End If
            sizesInByte += 1
        Next

        ' BitConverter reads the four bytes in the machine's byte order. On a little-endian
        ' machine byte 0 holds the low bits, so the 10-size example gives 1023, which is bits 0 to
        ' 9 set.
        m_bitmask_taglie = BitConverter.ToInt32(maskBytes, 0)
        sizes = Nothing
    End Sub

    ''' <summary>
    ''' Reads DXF group code/value pairs from mf until a value equals ENDBLK. Header codes fill the
    ''' block's own properties. A "0" code naming TEXT, LINE, POLYLINE or POINT hands the reader to
    ''' that entity's Load, which consumes that entity's own pairs. Returns False on any exception
    ''' and keeps whatever entities were already added.
    ''' </summary>
    Friend Function Load(ByRef mf As clsMemoryFile) As Boolean

        ' code1 starts as "0" and is passed to GetLineCouple by reference, so the comparisons
        ' below always test the pair just read.
        Dim code1 As String = "0"
        Dim code2 As String
        Try
            ' These two trackers link entities by stream order. entityGuid holds the Guid of the
            ' last line or polyline loaded and entityOwner that of the last point, so later texts
            ' and points attach to whatever precedes them.
            Dim entityGuid As String = String.Empty
            Dim entityOwner As String = String.Empty

            code2 = "0"
            Do
                mf.GetLineCouple(code1, code2)

                ' String.Compare with True ignores case, so "text" and "TEXT" both match.
                If String.Compare(code1, "8", True) = 0 Then             'layer name
                    Layer = code2
                ElseIf String.Compare(code1, "2", True) = 0 Then         'block name
                    ID = code2
                ElseIf String.Compare(code1, "70", True) = 0 Then        'flags
                    ' Only bit 0 of group 70 is kept: 65 gives 1 and 64 gives 0.
                    Flag = CLng(code2) And 1
                ElseIf String.Compare(code1, "10", True) = 0 Then        'insertion x
                    ' Before the value reaches the X and Y properties, "." is swapped for
                    ' g_NumberDecimalSeparator. So "12.5" becomes "12,5" where that separator is a
                    ' comma, and it converts under that setting.
                    X = code2.Replace(".", modGlobalDeclarations.g_NumberDecimalSeparator)
                ElseIf String.Compare(code1, "20", True) = 0 Then        'insertion y
                    Y = code2.Replace(".", modGlobalDeclarations.g_NumberDecimalSeparator)
                ElseIf String.Compare(code1, "0", True) = 0 And String.Compare(code2, "TEXT", True) = 0 Then
                    Dim t As New clsText

                    If t.Load(mf) Then
                        ' A text gets the last point as owner and the last shape as ownerOfowner.
                        ' GetRuleNumberAtPoint and GetAlternateGradeReferenceLineNumberAtPoint
                        ' match on these, so a text must follow its point in the DXF.
                        t.owner = entityOwner
                        t.ownerOfowner = entityGuid
                        m_texts.Add(t)
                    End If
                ElseIf String.Compare(code1, "0", True) = 0 And String.Compare(code2, "LINE", True) = 0 Then
                    Dim l As New clsLine

                    If l.Load(mf) Then
                        entityGuid = l.Guid
                        m_lines.Add(l)
                    End If
                ElseIf String.Compare(code1, "0", True) = 0 And String.Compare(code2, "POLYLINE", True) = 0 Then
                    Dim pl As New clsPolyline

                    If pl.Load(mf) Then
                        entityGuid = pl.Guid
                        m_polylines.Add(pl)
                    End If
                ElseIf String.Compare(code1, "0", True) = 0 And String.Compare(code2, "POINT", True) = 0 Then
                    Dim p As New clsPoint

                    If p.Load(mf) Then
                        ' A point is owned by the last line or polyline before it, and it becomes
                        ' the owner recorded for the texts that follow.
                        p.owner = entityGuid
                        entityOwner = p.Guid
                        m_points.Add(p)
                    End If
                End If
            Loop Until String.Compare(code2, "ENDBLK", True) = 0

            ' Normalize runs before TransformInternalLineIntoPolyline, so the polylines built from
            ' single lines copy coordinates that are already shifted to the grade reference
            ' origin.
            Normalize()

            TransformInternalLineIntoPolyline()

            Return True

        Catch ex As Exception
            ' Any parsing or conversion error ends up here, such as a non-numeric group 70 value
            ' reaching CLng.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Scans texts in load order. For the first text that contains item (case-insensitive) and also
    ''' a colon, returns the trimmed part after its first colon. Example: "Piece name: Front" with
    ''' item "name" gives "Front". Returns an empty string when no text qualifies.
    ''' </summary>
    Friend Function GetPieceSystemTextItem(ByVal item As String) As String
        Dim i As Integer

        For Each t As clsText In m_texts
            i = t.Text.IndexOf(item, 0, StringComparison.CurrentCultureIgnoreCase)
            If i <> -1 Then
                Dim j As Integer

                j = t.Text.IndexOf(":", 0, StringComparison.CurrentCultureIgnoreCase)
                If j <> -1 Then
                    Return t.Text.Substring(j + 1).trim
                End If
            End If

        Next

        Return String.Empty
    End Function

    ''' <summary>
    ''' Subtracts the start point of the first unlabelled grade reference line from every entity,
    ''' making that point the origin. A text at (120, 70) with the line starting at (100, 50) moves
    ''' to (20, 20). With no such line the offset is (0, 0) and nothing moves.
    ''' </summary>
    Private Sub Normalize()
        Dim offset As PointF

        offset = GetOffSet()

        For Each t As clsText In m_texts
            t.X -= offset.X
            t.Y -= offset.Y
        Next

        For Each l As clsLine In m_lines
            l.X -= offset.X
            l.Y -= offset.Y
            l.X2 -= offset.X
            l.Y2 -= offset.Y
        Next

        For Each p As clsPoint In m_points
            p.X -= offset.X
            p.Y -= offset.Y
        Next

        ' Polylines shift their own vertices through clsPolyline.Normalize with the same offset.
        For Each p As clsPolyline In m_polylines
            p.Normalize(offset)
        Next
    End Sub

    ''' <summary>
    ''' Multiplies positions and size values by unitsConv; with 10, a point at (2.5, 1) goes to (25,
    ''' 10). Point Z and Width are scaled because Save writes them as notch depth and width and as
    ''' marker dimension. Text Height is scaled because it feeds label height.
    ''' </summary>
    Friend Sub SetUnits(ByVal unitsConv As Single)

        For Each t As clsText In m_texts
            t.X *= unitsConv
            t.Y *= unitsConv
            t.Z *= unitsConv
            t.Height *= unitsConv
        Next

        For Each l As clsLine In m_lines
            l.X *= unitsConv
            l.Y *= unitsConv
            l.X2 *= unitsConv
            l.Y2 *= unitsConv
            l.Z *= unitsConv
        Next

        For Each p As clsPoint In m_points
            p.X *= unitsConv
            p.Y *= unitsConv
            p.Z *= unitsConv
            p.Width *= unitsConv
        Next

        For Each p As clsPolyline In m_polylines
            p.SetUnits(unitsConv)
        Next
    End Sub

    ''' <summary>
    ''' GetOffSet starts as an empty PointF, so (0, 0) comes back when the block has no usable grade
    ''' reference line.
    ''' </summary>
    Private Function GetOffSet() As PointF
        Dim li As clsLine

        GetOffSet = New PointF

        li = GetLayerFirstLine(DXF_Layers.grade_reference_lines)
        If Not li Is Nothing Then
            GetOffSet.X = li.X
            GetOffSet.Y = li.Y
        End If
    End Function

    ''' <summary>
    ''' Returns the first line on layer in load order, or Nothing. For grade reference lines,
    ''' labelled lines are skipped as described below. Save uses this for the grading line, the
    ''' grain line and the mirror line.
    ''' </summary>
    Private Function GetLayerFirstLine(ByVal layer As Integer) As clsLine
        For Each l As clsLine In m_lines
            If l.Layer = layer Then
                If layer = DXF_Layers.grade_reference_lines Then
                    ' An alternate grade reference line has its number as a text on one of its
                    ' ends (GetAlternateGradeReferenceLine); the first line without one is taken,
                    ' also in a block with no texts. Uses exact equality, not PointsAreCoincident.
                    Dim labelled As Boolean = False
                    For Each t As clsText In m_texts
                        If ((t.X = l.X And t.Y = l.Y) Or _
                           (t.X = l.X2 And t.Y = l.Y2)) And IsNumeric(t.Text) Then
                            labelled = True
                        End If
                    Next
                    If Not labelled Then
                        GetLayerFirstLine = l

                        Exit Function
                    End If
                Else
                    GetLayerFirstLine = l

                    Exit Function
                End If
            End If
        Next

        GetLayerFirstLine = Nothing
    End Function

    ''' <summary>
    ''' Finds the grade reference line that has a text equal to number, trimmed and ignoring case,
    ''' at one of its ends within PointsAreCoincident's tolerance. Save passes the number read from
    ''' a point's "#n,m" text. With no such text the number is Integer.MaxValue, which only a text
    ''' of exactly that value could match, so the result is Nothing and the rotation stays 0.
    ''' </summary>
    Private Function GetAlternateGradeReferenceLine(ByVal number As Integer) As clsLine
        For Each l As clsLine In m_lines
            If l.Layer = DXF_Layers.grade_reference_lines Then
                For Each t As clsText In m_texts

                    If (PointsAreCoincident(t.X, t.Y, l.X, l.Y) = True Or _
                       PointsAreCoincident(t.X, t.Y, l.X2, l.Y2)) AndAlso _
                       String.Compare(t.Text.trim, number.ToString, True) = 0 Then 'REMEMBER: con questa condizione qui si presume che tutte le coordinate delle linee sulla reference line siano le stesse definite per i punti

                        GetAlternateGradeReferenceLine = l
                        Exit Function
                    End If
                Next
            End If
        Next

        GetAlternateGradeReferenceLine = Nothing
    End Function

    ''' <summary>
    ''' Collects, in load order, the points whose layer appears in layers, growing the array by one
    ''' slot per match. Returns Nothing rather than an empty array when nothing matches, so callers
    ''' test for Nothing before reading bounds.
    ''' </summary>
    Private Function GetLayerPoints(ByVal layers() As Integer) As clsPoint()
        Dim result() As clsPoint

        result = Nothing
        Try

            For Each p As clsPoint In m_points
                If ArrayContains(Of Integer)(layers, p.Layer) Then
                    If result Is Nothing Then
                        ReDim result(0)
                    Else
                        ReDim Preserve result(result.GetUpperBound(0) + 1)
                    End If

                    result(result.GetUpperBound(0)) = p
                End If
            Next
        Catch ex As Exception
            ' On failure the message is shown and Nothing is returned, which callers treat like
            ' "no points".
            MsgBox(ex.Message)
            result = Nothing
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Same pattern as GetLayerPoints, but for texts: matching texts in load order, or Nothing when
    ''' there are none or on error.
    ''' </summary>
    Private Function GetLayersTextBlocks(ByVal layers() As Integer) As clsText()
        Dim result() As clsText

        result = Nothing
        Try

            For Each t As clsText In m_texts
                If ArrayContains(Of Integer)(layers, t.Layer) Then
                    If result Is Nothing Then
                        ReDim result(0)
                    Else
                        ReDim Preserve result(result.GetUpperBound(0) + 1)
                    End If

                    result(result.GetUpperBound(0)) = t
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
            result = Nothing
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Finds the attribute point lying on a vertex. Only layers strictly between piece_boundary and
    ''' V_notch_I_notch count, so notch and boundary points are ignored. When several such points
    ''' coincide, the one with the lowest layer number wins. Nothing means the vertex has no
    ''' attribute point, and Save then treats it as a curve point.
    ''' </summary>
    Private Function GetPointAtPolylineVertexPosition(ByVal p As clsPoint, ByVal owner As String) As clsPoint
        Dim result As clsPoint

        result = Nothing
        Try

            For Each pv As clsPoint In m_points
                If PointsAreCoincident(pv.X, pv.Y, p.X, p.Y) _
                And pv.Layer > DXF_Layers.piece_boundary _
                And pv.Layer < DXF_Layers.V_notch_I_notch Then
                    If result Is Nothing OrElse _
                       result.Layer > pv.Layer Then
                        result = pv
                    End If
                End If
            Next

        Catch ex As Exception
            result = Nothing
        End Try

        Return result
    End Function
    'MIRRORLINE serve a spostare in cima al polilinea la linea di taglio nel caso in cui quest'ultima sia contenuta in essa
    Private Function GetPolylineVertexes(ByVal polyline As clsPolyline, Optional ByVal mirrorLine As clsLine = Nothing) As clsPoint()
        Dim result() As clsPoint

        result = Nothing

        If Not polyline Is Nothing Then
            Try
                ' Growing the array one slot at a time keeps the vertex order. A polyline with no
                ' vertices leaves result as Nothing, and that is what gets returned.
                For Each v As clsPoint In polyline
                    If result Is Nothing Then
                        ReDim result(0)
                    Else
                        ReDim Preserve result(result.GetUpperBound(0) + 1)
                    End If

                    result(result.GetUpperBound(0)) = v
                Next

                If Not result Is Nothing Then
                    If mirrorLine Is Nothing Then 'caso in cui i nodi sono ordinati automaticamente, con l'ultimo che ripete il primo: il block non deve avere ridondanza di punti dovuta alla chiusura del polilinea, per cui devo togliere l'ultimo punto
                        If PointsAreCoincident(result(0).X, result(0).Y, result(result.GetUpperBound(0)).X, result(result.GetUpperBound(0)).Y) And _
                           polyline.Flag = 1 Then 'se il primo e l'ultimo punto sono uguali e il polilinea è chiuso tolgo l'ultimo
                            ReDim Preserve result(result.GetUpperBound(0) - 1)
                        End If
                    Else 'mirror line feature: caso in cui alcuni block hanno una linea di specchio che divide il block in due parti
                        If (PointsAreCoincident(mirrorLine.X, mirrorLine.Y, result(0).X, result(0).Y) And PointsAreCoincident(mirrorLine.X2, mirrorLine.Y2, result(1).X, result(1).Y)) Or _
                           (PointsAreCoincident(mirrorLine.X, mirrorLine.Y, result(1).X, result(1).Y) And PointsAreCoincident(mirrorLine.X2, mirrorLine.Y2, result(0).X, result(0).Y)) Then
                            Dim r() As clsPoint

                            'la linea è all'inizio del block
                            'REMEMBER: devo togliere il primo punto perchè il block non deve creare punti ridondanti
                            ReDim r(result.GetUpperBound(0) - 1)
                            ' Copies GetUpperBound elements starting at index 1, which is every
                            ' vertex except the first.
                            Array.ConstrainedCopy(result, 1, r, 0, result.GetUpperBound(0))
                            result = r
                        ElseIf PointsAreCoincident(mirrorLine.X, mirrorLine.Y, result(result.GetUpperBound(0) - 1).X, result(result.GetUpperBound(0) - 1).Y) And PointsAreCoincident(mirrorLine.X2, mirrorLine.Y2, result(0).X, result(0).Y) Or _
                           PointsAreCoincident(mirrorLine.X, mirrorLine.Y, result(0).X, result(0).Y) And PointsAreCoincident(mirrorLine.X2, mirrorLine.Y2, result(result.GetUpperBound(0) - 1).X, result(result.GetUpperBound(0) - 1).Y) Then
                            'togliendo l'ultimo punto mi trovo il block in ordine e con una gestione più similare con gli altri block che non hanno la mirrorline
                            'REMEMBER:l'ultimo punto è uguale al primo, per cui sarà anche questo da togliere
                            ReDim Preserve result(result.GetUpperBound(0) - 1)
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Errors end here and yield Nothing, for example indexing result(1) on a
                ' one-vertex polyline when a mirror line is given.
                result = Nothing
            End Try


        End If

        Return result
    End Function


    ''' <summary>
    ''' For piece boundary, internal lines, internal cutouts and sew lines, the matching quality
    ''' validation curve layer is searched first, and the plain layer only if that yields nothing.
    ''' Other layers are searched directly. Returns a 1-based Collection, which may be empty.
    ''' </summary>
    Private Function GetLayerPolylines(ByVal layer As Integer) As Collection
        Dim result As New Collection
        Dim l As Integer

        l = layer
        Select Case layer
            Case DXF_Layers.piece_boundary
                l = DXF_Layers.piece_boundary_quality_validation_curves
            Case DXF_Layers.internal_lines
                l = DXF_Layers.internal_lines_quality_validation_curves
            Case DXF_Layers.internal_cutouts
                l = DXF_Layers.internal_cutouts_quality_validation_curves
            Case DXF_Layers.sew_lines
                l = DXF_Layers.sew_lines_quality_validation_curves
        End Select

        For Each p As clsPolyline In m_polylines
            If p.Layer = l Then
                result.Add(p)
            End If
        Next

        If result.Count = 0 Then
            For Each p As clsPolyline In m_polylines
                If p.Layer = layer Then
                    result.Add(p)
                End If
            Next
        End If


        GetLayerPolylines = result
    End Function


    ''' <summary>
    ''' Returns the points on the given notch layers that coincide with some vertex of
    ''' polylinePoints, keeping the order from GetLayerPoints. Only one point is kept per position:
    ''' a later notch point at the same spot as an earlier one is skipped. Returns Nothing when
    ''' there are no matches or on error.
    ''' </summary>
    Private Function GetPolylineNotchPoints(ByVal layers() As Integer, ByVal polylinePoints() As clsPoint, ByVal owner As String) As clsPoint()
        Dim points() As clsPoint
        Dim result() As clsPoint

        points = GetLayerPoints(layers)
        result = Nothing
        Try
            If Not points Is Nothing Then
                For Each n As clsPoint In points
                    For Each v As clsPoint In polylinePoints
                        If PointsAreCoincident(n.X, n.Y, v.X, v.Y) Then
                            If result Is Nothing Then
                                ReDim result(0)
                                result(0) = n
                            Else
                                Dim found As Boolean

                                found = False
                                ' Duplicates are detected by position, not by reference, using the
                                ' same tolerance as the vertex match.
                                For i As Integer = result.GetLowerBound(0) To result.GetUpperBound(0)
                                    If PointsAreCoincident(result(i).X, result(i).Y, n.X, n.Y) Then
                                        found = True
                                        Exit For
                                    End If
                                Next

                                If Not found Then
                                    'punto non trovato
                                    ReDim Preserve result(result.GetUpperBound(0) + 1)
                                    result(result.GetUpperBound(0)) = n
                                End If
                            End If
                        End If
                    Next
                Next
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
            result = Nothing
        Finally
            ' The Finally assigns the function result, so the error path also returns Nothing
            ' through here.
            GetPolylineNotchPoints = result
            result = Nothing
            points = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes the block as a .pzo compound file named after _id in folder. It writes a root Version
    ''' stream, then DATA streams in a fixed order: grading line, grain line, text line, sizes,
    ''' attributes, boundary nodes and notches, related shapes, markers, the two rule tables, one
    ''' I-numbered substorage per inner polyline, and text blocks. Any failed write throws and is
    ''' reported in a single message box.
    ''' </summary>
    Friend Sub Save(ByVal folder As String, ByRef ruleTable As clsRUL_imp, Optional ByVal _id As String = Nothing)
        Dim endPath As String
        Dim errMess As String

        ' Adds a directory separator only when folder lacks one. Folder "out" and _id "P1" give
        ' "out", then the separator, then "P1.pzo".
        endPath = IIf(Not folder.Chars(folder.Length - 1) = Path.DirectorySeparatorChar, folder & Path.DirectorySeparatorChar, folder) & _id.ToString & ".pzo"

        errMess = GetLocalizedResourceString("msg0022") & endPath & ControlChars.CrLf


        Dim nodes() As clsPoint         'array contenente i punti attributi dei vari nodi
        Dim r() As Byte
        Dim i As Integer

        nodes = Nothing
        ' An existing file is replaced only after the user confirms; answering No leaves it
        ' untouched and writes nothing.
        If File.Exists(endPath) Then
            If MsgBox(String.Format(GetLocalizedResourceString("msg0019") & "{0}" & GetLocalizedResourceString("msg0020"), endPath) & vbCrLf & GetLocalizedResourceString("msg0021"), MsgBoxStyle.Question + MsgBoxStyle.YesNo, My.Application.Info.AssemblyName) = MsgBoxResult.No Then Exit Sub

            File.Delete(endPath)
        End If

        Try
            ' STGM_CREATE overwrites any storage of that name, and the file is opened exclusive
            ' and read/write for the streams below.
            If Not MyStgCreateDocFile(endPath, STGMFlags.STGM_CREATE Or STGMFlags.STGM_SHARE_EXCLUSIVE Or STGMFlags.STGM_READWRITE) Then Throw New clsCustomExceptions("(CreateDocFile)")

            Dim version As PZO_Version
            version.major = 1
            version.minor = 1

            ' GetBufferPointerFromStructure turns each structure into the byte array that
            ' PutStreamBuffer stores.
            r = GetBufferPointerFromStructure(version)
            If Not PutStreamBuffer(endPath, String.Empty, String.Empty, "Version", r) Then Throw New clsCustomExceptions("(PutStreamBuffer)")

            r = Nothing

            Dim line As clsLine

            Dim gradingLine As PZO_GradingLine

            ' The grading line is the first unlabelled grade reference line, the same one
            ' Normalize used as the origin, so after Load it starts at (0, 0). Without one, a
            ' horizontal line is built from the points' bounding box.
            line = GetLayerFirstLine(DXF_Layers.grade_reference_lines)

            If line Is Nothing Then line = CreateArbitraryXReferenceLine()

            gradingLine.p1.x = line.X
            gradingLine.p1.y = line.Y
            gradingLine.p2.x = line.X2
            gradingLine.p2.y = line.Y2
            r = GetBufferPointerFromStructure(gradingLine)
            If Not PutStreamBuffer(endPath, "DATA", String.Empty, "grading line", r) Then Throw New clsCustomExceptions("(PutStreamBuffer)")

            r = Nothing

            'linee del grana
            Dim grainLine As PZO_Line

            line = GetLayerFirstLine(DXF_Layers.grain_line)

            If line Is Nothing Then line = CreateArbitraryXReferenceLine()

            grainLine.p1.x = line.X
            grainLine.p1.y = line.Y
            grainLine.p2.x = line.X2
            grainLine.p2.y = line.Y2
            r = GetBufferPointerFromStructure(grainLine)
            If Not PutStreamBuffer(endPath, "DATA", String.Empty, "grain line", r) Then Throw New clsCustomExceptions("(PutStreamBuffer)")
            ' The "text line" stream receives the same bytes as the grain line.
            If Not PutStreamBuffer(endPath, "DATA", String.Empty, "text line", r) Then Throw New clsCustomExceptions("(PutStreamBuffer)")

            r = Nothing

            Dim sizes As PZO_Sizes

            sizes.indice_base = m_baseSizeIndex

            Dim sa() As String
            sa = Split(m_sizeList, ";", -1, CompareMethod.Text)
            sizes.taglie.nomi_taglie = sa
            ' numero_taglie is the count of split entries: "S;M;L" gives 3 names.
            sizes.taglie.numero_taglie = sa.GetUpperBound(0) + 1

            r = GetBufferPointerFromStructure(sizes)
            If Not PutStreamBuffer(endPath, "DATA", String.Empty, "sizes", r) Then Throw New clsCustomExceptions("(PutStreamBuffer)")
            r = Nothing
            sa = Nothing

            Dim att As PZO_Attributes
            ' line now holds the mirror line, or Nothing. It must keep that value until the notch
            ' lookup below, because both GetPolylineVertexes calls for the boundary pass it as
            ' mirrorLine.
            line = GetLayerFirstLine(DXF_Layers.mirror_line)
            ' Flags are 10 when the block has a mirror line and 9 when it does not.
            att.flags = IIf(line Is Nothing, 9, 10)
            r = GetBufferPointerFromStructure(att)
            If Not PutStreamBuffer(endPath, "DATA", String.Empty, "attributes", r) Then Throw New clsCustomExceptions("(PutStreamBuffer)")
            r = Nothing


            'Ora gestisco tutto ciò che è contenuto dentro le unità di contenimento
            Dim pl As clsPolyline
            ' Item 1 is the first boundary polyline. A block without one raises an exception here,
            ' which the handler reports.
            pl = GetLayerPolylines(DXF_Layers.piece_boundary)(1)

            'acquisizione dei nodi contenuti nel piece boundary
            Dim nodesInfo As PZO_Nodes

            nodes = GetPolylineVertexes(pl, line)
            If Not nodes Is Nothing Then
                Dim iUpperBound As Integer

                iUpperBound = nodes.GetUpperBound(0) + 1

                nodesInfo.numero_nodi = iUpperBound
                ReDim nodesInfo.attributi_nodi(iUpperBound - 1)

                ' Fewer than two nodes only raises a warning; writing carries on.
                If nodesInfo.numero_nodi < 2 Then MsgBox(GetLocalizedResourceString("msg0031") & nodesInfo.numero_nodi.ToString & GetLocalizedResourceString("msg0031"), MsgBoxStyle.Critical, My.Application.Info.AssemblyName)

                For i = 0 To iUpperBound - 1
                    Dim p As clsPoint
                    Dim agLine As clsLine
                    Dim rot As Single

                    nodesInfo.attributi_nodi(i).bitmask_taglie = Me.m_bitmask_taglie

                    ' A vertex with an attribute point takes that point's layer and position.
                    ' Otherwise a curve point is built at the vertex, so tipo is 2 for curve
                    ' points and 1 for any other attribute point.
                    p = GetPointAtPolylineVertexPosition(nodes(i), pl.Guid)
                    If p Is Nothing Then
                        p = New clsPoint
                        p.Layer = DXF_Layers.curve_points
                        p.X = nodes(i).X
                        p.Y = nodes(i).Y
                    End If

                    'insertion point
                    With nodesInfo.attributi_nodi(i)
                        .tipo = IIf(p.Layer = DXF_Layers.curve_points, 2, 1)
                        .p.x = p.X
                        .p.y = p.Y
                        'ancora e rotazione
                        .regola = GetRuleNumberAtPoint(p)
                        .allineam = 0
                        'alternate grade reference lines
                        agLine = GetAlternateGradeReferenceLine(GetAlternateGradeReferenceLineNumberAtPoint(p))

                        ' Rotation is the angle of the alternate grade reference line named in the
                        ' point's "#n,m" text, or 0 when there is none.
                        rot = 0
                        If Not agLine Is Nothing Then rot = agLine.GetAngle

                        nodesInfo.attributi_nodi(i).rotaz = rot
                    End With
                    agLine = Nothing

                Next i
                r = GetBufferPointerFromStructure(nodesInfo)
            Else
                ' An empty section is stored as four zero bytes instead of a serialized structure.
                ReDim r(3)
                r(0) = Nothing
                r(1) = Nothing
                r(2) = Nothing
                r(3) = Nothing
            End If
            If Not PutStreamBuffer(endPath, "DATA", String.Empty, "nodes", r) Then Throw New clsCustomExceptions("(PutStreamBuffer)")
            r = Nothing
            nodes = Nothing

            ' These five notch layers are searched on the boundary here and on each inner polyline
            ' later.
            Dim notchesLayers(4) As Integer
            notchesLayers(0) = DXF_Layers.V_notch_I_notch
            notchesLayers(1) = DXF_Layers.T_notch
            notchesLayers(2) = DXF_Layers.castle_notch
            notchesLayers(3) = DXF_Layers.check_notch
            notchesLayers(4) = DXF_Layers.U_notch
            Dim pzoNotches As PZO_Notches
            Dim prevPoint As PointF
            Dim iBefore As Integer
            Dim iAfter As Integer
            Dim notchIndex As Integer
            Dim angBoundary As Single
            Dim bOrientedLeft As Boolean

            ' The vertex list is rebuilt with the same mirror line, so notch positions are matched
            ' against the same nodes already stored in nodesInfo.
            nodes = GetPolylineNotchPoints(notchesLayers, GetPolylineVertexes(pl, line), pl.Guid) 'Restituisce i punti sulle tacche
            If Not nodes Is Nothing Then
                pzoNotches.numero_tacche = nodes.GetUpperBound(0) + 1
                ReDim pzoNotches.attributi_tacche(nodes.GetUpperBound(0))
                For i = 0 To nodes.GetUpperBound(0)
                    pzoNotches.attributi_tacche(i).bitmask_taglie = Me.m_bitmask_taglie
                    ' Layer is the block's own property, so after this loop it holds the last
                    ' notch's layer instead of the value read in Load.
                    Layer = nodes(i).Layer
                    Select Case Layer
                        Case DXF_Layers.V_notch_I_notch
                            If nodes(i).Width > 0 Then
                                pzoNotches.attributi_tacche(i).tipo = 2 'V notch
                            Else
                                pzoNotches.attributi_tacche(i).tipo = 0 'I notch
                            End If
                        Case DXF_Layers.T_notch
                            pzoNotches.attributi_tacche(i).tipo = 1 'T notch
                        Case DXF_Layers.castle_notch
                            pzoNotches.attributi_tacche(i).tipo = 3 'castle notch
                        Case DXF_Layers.check_notch
                            pzoNotches.attributi_tacche(i).tipo = 2 'check notch
                        Case DXF_Layers.U_notch
                            pzoNotches.attributi_tacche(i).tipo = 3 'U notch

                    End Select

                    ' Neighbours wrap around the closed outline. With 5 nodes, a notch at 0 uses
                    ' nodes 4 and 1, and one at 4 uses nodes 3 and 0.
                    notchIndex = GetNodeIndexFromItsPosition(nodesInfo, nodes(i))
                    If notchIndex = 0 Then
                        'notch è all'inizio della polilinea
                        iAfter = notchIndex + 1
                        iBefore = nodesInfo.numero_nodi - 1
                    ElseIf notchIndex = nodesInfo.numero_nodi - 1 Then
                        'notch è alla fine della polilinea
                        iAfter = 0
                        iBefore = notchIndex - 1
                    Else
                        iAfter = notchIndex + 1
                        iBefore = notchIndex - 1
                    End If

                    prevPoint.X = nodesInfo.attributi_nodi(iBefore).p.x
                    prevPoint.Y = nodesInfo.attributi_nodi(iBefore).p.y
                    Dim notchPoint As PointF
                    notchPoint.X = nodesInfo.attributi_nodi(notchIndex).p.x
                    notchPoint.Y = nodesInfo.attributi_nodi(notchIndex).p.y
                    Dim nextPoint As PointF
                    nextPoint.X = nodesInfo.attributi_nodi(iAfter).p.x
                    nextPoint.Y = nodesInfo.attributi_nodi(iAfter).p.y

                    ' The orientation is computed from the whole node list and passed to
                    ' GetAngleBisector together with the previous, notch and next points. The
                    ' resulting angle is the reference the notch angle below is measured from.
                    bOrientedLeft = PolygonIsOrientedClockwise(nodesInfo)

                    angBoundary = GetAngleBisector(prevPoint, notchPoint, nextPoint, bOrientedLeft)

                    With pzoNotches.attributi_tacche(i)
                        .ancora = notchIndex
                        .H = nodes(i).Z
                        .B = nodes(i).Width
                        .distanza = 0
                        .regola = 0
                        ' A DXF angle above SINGLE_NOT_ASSIGNED is written as 0. Otherwise the
                        ' angle in degrees is converted to radians and taken relative to the
                        ' boundary bisector, e.g. 90 degrees gives 1.5708 minus angBoundary.
                        .angolo = IIf(nodes(i).Angle > SINGLE_NOT_ASSIGNED, 0, nodes(i).Angle * DEG2RAD - angBoundary) 'In DXF gradi
                    End With


                Next
                r = GetBufferPointerFromStructure(pzoNotches)
            Else
                ReDim r(3)
                r(0) = Nothing
                r(1) = Nothing
                r(2) = Nothing
                r(3) = Nothing
            End If
            If Not PutStreamBuffer(endPath, "DATA", String.Empty, "notches", r) Then Throw New clsCustomExceptions("(PutStreamBuffer)")
            r = Nothing
            nodes = Nothing


            'memorizzo numero di related shapes
            ReDim r(3)
            Dim rs As Integer

            rs = 0
            ' Related shapes are polylines with a layer strictly between piece_boundary and
            ' annotation_text, including the polylines made from single lines in Load. The count
            ' is stored as a 4-byte integer.
            For i = 1 To m_polylines.Count
                Dim ply As clsPolyline

                ply = m_polylines(i)
                If ply.Layer > DXF_Layers.piece_boundary And _
                    ply.Layer < DXF_Layers.annotation_text Then rs += 1
                ply = Nothing
            Next

            r = BitConverter.GetBytes(rs)
            If Not PutStreamBuffer(endPath, "DATA", String.Empty, "related shapes", r) Then Throw New clsCustomExceptions("(PutStreamBuffer)")
            r = Nothing

            Dim marker As PZO_Markers

            Dim markersLayers(0) As Integer
            markersLayers(0) = DXF_Layers.drill_holes

            ' Markers are the drill hole points, in load order.
            nodes = GetLayerPoints(markersLayers)
            If Not nodes Is Nothing Then
                marker.numero_punti = nodes.GetUpperBound(0) + 1
                ReDim marker.attributi_punti(nodes.GetUpperBound(0))
                For i = 0 To nodes.GetUpperBound(0)
                    marker.attributi_punti(i).bitmask_taglie = Me.m_bitmask_taglie

                    ' attributes starts at 8. Bit 0 then holds tipo (1 when Z is positive), and
                    ' bit 1 is set unless an "NM" text sits on the point. Z 3 without "NM" gives 8
                    ' Or 1 Or 2 = 11; Z 0 with "NM" gives 8.
                    marker.attributi_punti(i).attributes = 8

                    If nodes(i).Z > 0 Then
                        marker.attributi_punti(i).tipo = 1
                    Else
                        marker.attributi_punti(i).tipo = 0
                    End If
                    marker.attributi_punti(i).attributes = marker.attributi_punti(i).attributes Or marker.attributi_punti(i).tipo

                    ' The point's Z doubles as the marker dimension.
                    marker.attributi_punti(i).dimension = nodes(i).Z


                    If IsMirrored(nodes(i)) Then _
                        marker.attributi_punti(i).attributes = marker.attributi_punti(i).attributes Or 2


                    'ancora e rotazione
                    With marker.attributi_punti(i)
                        .p.x = nodes(i).X
                        .p.y = nodes(i).Y
                        .regola = GetRuleNumberAtPoint(nodes(i))
                        .allineam = 0
                    End With

                    Dim al As clsLine
                    al = GetAlternateGradeReferenceLine(GetAlternateGradeReferenceLineNumberAtPoint(nodes(i)))

                    Dim rot As Single
                    rot = 0
                    If Not al Is Nothing Then rot = al.GetAngle

                    marker.attributi_punti(i).rotaz = rot

                    al = Nothing
                Next i
                r = GetBufferPointerFromStructure(marker)
            Else
                ReDim r(3)
                r(0) = Nothing
                r(1) = Nothing
                r(2) = Nothing
                r(3) = Nothing
            End If

            If Not PutStreamBuffer(endPath, "DATA", String.Empty, "markers", r) Then Throw New clsCustomExceptions("(PutStreamBuffer)")
            r = Nothing
            nodes = Nothing

            'tabella lineare delle regole
            version.major = 1
            version.minor = 0

            r = GetBufferPointerFromStructure(version)
            ReDim Preserve r(r.GetUpperBound(0) + 2)
            r(4) = 0
            r(5) = 0

            Dim rulesTable() As Byte

            rulesTable = GetBufferPointerFromStructure(sizes.taglie)
            ' The array grows by the size table's length; with a 20-byte table the upper bound
            ' goes from 5 to 25.
            ReDim Preserve r(r.GetUpperBound(0) + rulesTable.GetUpperBound(0) + 1)
            Array.ConstrainedCopy(rulesTable, 0, r, 6, rulesTable.GetUpperBound(0) + 1)

            ReDim Preserve r(r.GetUpperBound(0) + 4) '(4=dimensione di comment size)

            ReDim rulesTable(3) 'CommentSize
            rulesTable(0) = 0
            rulesTable(1) = 0
            rulesTable(2) = 0
            rulesTable(3) = 0

            ' Copying at the final upper bound minus 3 fills the last four bytes just added.
            Array.ConstrainedCopy(rulesTable, 0, r, r.GetUpperBound(0) - 3, rulesTable.GetUpperBound(0) + 1)

            If Not PutStreamBuffer(endPath, "DATA", String.Empty, "linear rule table", r) Then Throw New clsCustomExceptions("(PutStreamBuffer)")

            r = Nothing

            'tabella dei nomi simbolici delle regole di sviluppo
            version.major = 1
            version.minor = 0

            r = GetBufferPointerFromStructure(version)
            ReDim Preserve r(r.GetUpperBound(0) + 2)
            r(4) = 0
            r(5) = 0
            rulesTable = GetBufferPointerFromStructure(sizes.taglie)
            ReDim Preserve r(r.GetUpperBound(0) + rulesTable.GetUpperBound(0) + 1)
            Array.ConstrainedCopy(rulesTable, 0, r, 6, rulesTable.GetUpperBound(0) + 1)

            Dim linearRules As List(Of Integer)
            linearRules = GetRuleNumbersList()
            If ruleTable Is Nothing Then
                ReDim rulesTable(3)
                rulesTable(0) = 0
                rulesTable(1) = 0
                rulesTable(2) = 0
                rulesTable(3) = 0
            Else
                rulesTable = ruleTable.GetBuffer(linearRules, False)
            End If

            ReDim Preserve r(r.GetUpperBound(0) + rulesTable.GetUpperBound(0) + 1)

            ' The rule buffer is copied into the tail of r, right after the size table.
            Array.ConstrainedCopy(rulesTable, 0, r, r.GetUpperBound(0) - rulesTable.GetUpperBound(0), rulesTable.GetUpperBound(0) + 1)

            If Not PutStreamBuffer(endPath, "DATA", String.Empty, "rule table", r) Then Throw New clsCustomExceptions("(PutStreamBuffer)")

            r = Nothing

            'linee interne, ritagli interni e linee di cucitura
            Dim polylines As Collection
            Dim notchPointsIndex As Integer

            polylines = New Collection
            notchPointsIndex = -1
            ' Processes the layers from internal_lines up to internal_cutouts, plus sew_lines;
            ' layers strictly between internal_cutouts and sew_lines are skipped.
            For j As Integer = DXF_Layers.internal_lines To DXF_Layers.sew_lines
                If j > DXF_Layers.internal_cutouts And j < DXF_Layers.sew_lines Then
                Else
                    polylines = GetLayerPolylines(j)
                    For Each pl In polylines
                        ' The counter is shared across layers, so substorage names keep counting
                        ' from one layer to the next.
                        notchPointsIndex += 1

                        Dim plIntCutoutNameItem As String

                        plIntCutoutNameItem = "I" & notchPointsIndex.ToString ' Questi ultimi verranno identificati con I0...In
                        If Not MyStgCreateSubStorage(endPath, plIntCutoutNameItem, STGMFlags.STGM_CREATE Or STGMFlags.STGM_SHARE_EXCLUSIVE Or STGMFlags.STGM_READWRITE) Then Throw New clsCustomExceptions("(CreateSubStorage)")

                        Select Case j
                            Case DXF_Layers.internal_lines
                                ' Base flags are 4 for internal lines, 8 for internal cutouts and
                                ' 0 otherwise. pl.Flag is then added, so a cutout whose Flag is 1
                                ' gets 9.
                                att.flags = 4
                            Case DXF_Layers.internal_cutouts
                                att.flags = 8
                            Case DXF_Layers.stripe_reference_lines, DXF_Layers.plaid_reference_lines
                                att.flags = 0
                            Case Else
                                att.flags = 0
                        End Select

                        att.flags += pl.Flag

                        r = GetBufferPointerFromStructure(att)
                        If Not PutStreamBuffer(endPath, "DATA", plIntCutoutNameItem, "attributes", r) Then Throw New clsCustomExceptions("(PutStreamBuffer)")
                        r = Nothing


                        ' Inner polylines are read without a mirror line, so only the closing
                        ' duplicate of a closed polyline is dropped.
                        nodes = GetPolylineVertexes(pl)
                        If Not nodes Is Nothing Then
                            Dim iUpperBound As Integer
                            iUpperBound = nodes.GetUpperBound(0) + 1
                            nodesInfo.numero_nodi = iUpperBound
                            ReDim nodesInfo.attributi_nodi(iUpperBound - 1)
                            For i = 0 To iUpperBound - 1
                                Dim p As clsPoint

                                nodesInfo.attributi_nodi(i).bitmask_taglie = Me.m_bitmask_taglie

                                p = GetPointAtPolylineVertexPosition(nodes(i), pl.Guid)
                                If p Is Nothing Then
                                    p = New clsPoint
                                    p.Layer = DXF_Layers.curve_points
                                    p.X = nodes(i).X
                                    p.Y = nodes(i).Y
                                End If
                                'insertion point
                                With nodesInfo.attributi_nodi(i)

                                    .tipo = IIf(p.Layer = DXF_Layers.curve_points, 2, 1)
                                    .p.x = p.X
                                    .p.y = p.Y
                                    'ancora e rotazione
                                    .regola = GetRuleNumberAtPoint(p)
                                    .allineam = 0
                                    'alternate grade reference lines
                                    line = GetAlternateGradeReferenceLine(GetAlternateGradeReferenceLineNumberAtPoint(p))

                                    Dim rot As Single
                                    rot = 0
                                    ' line is reused here for the alternate grade reference line;
                                    ' the mirror line it held earlier is not needed past the
                                    ' boundary section.
                                    If Not line Is Nothing Then rot = line.GetAngle

                                    nodesInfo.attributi_nodi(i).rotaz = rot
                                End With
                                line = Nothing
                            Next
                            r = GetBufferPointerFromStructure(nodesInfo)
                        Else
                            ReDim r(3)
                            r(0) = Nothing
                            r(1) = Nothing
                            r(2) = Nothing
                            r(3) = Nothing
                        End If
                        If Not PutStreamBuffer(endPath, "DATA", plIntCutoutNameItem, "nodes", r) Then Throw New clsCustomExceptions("(PutStreamBuffer)")
                        r = Nothing
                        nodes = Nothing

                        ' Notches on inner polylines use the same layers, codes and angle rule as
                        ' on the boundary, with anchors indexed into this polyline's nodesInfo.
                        nodes = GetPolylineNotchPoints(notchesLayers, GetPolylineVertexes(pl), pl.Guid)


                        If Not nodes Is Nothing Then
                            pzoNotches.numero_tacche = nodes.GetUpperBound(0) + 1
                            ReDim pzoNotches.attributi_tacche(nodes.GetUpperBound(0))
                            For i = 0 To nodes.GetUpperBound(0)
                                pzoNotches.attributi_tacche(i).bitmask_taglie = Me.m_bitmask_taglie
                                Layer = nodes(i).Layer
                                Select Case Layer
                                    Case DXF_Layers.V_notch_I_notch
                                        If nodes(i).Width > 0 Then
                                            pzoNotches.attributi_tacche(i).tipo = 2 'V notch
                                        Else
                                            pzoNotches.attributi_tacche(i).tipo = 0 'I notch
                                        End If
                                    Case DXF_Layers.T_notch
                                        pzoNotches.attributi_tacche(i).tipo = 1 'T notch
                                    Case DXF_Layers.castle_notch
                                        pzoNotches.attributi_tacche(i).tipo = 3 'castle notch
                                    Case DXF_Layers.check_notch
                                        pzoNotches.attributi_tacche(i).tipo = 2 'check notch
                                    Case DXF_Layers.U_notch
                                        pzoNotches.attributi_tacche(i).tipo = 3 'U notch
                                End Select

                                notchIndex = GetNodeIndexFromItsPosition(nodesInfo, nodes(i))
                                'qui devo vedere se forma un angolo concavo o convesso
                                If notchIndex = 0 Then
                                    'notch è all'inizio della polilinea
                                    iAfter = notchIndex + 1
                                    iBefore = nodesInfo.numero_nodi - 1
                                ElseIf notchIndex = nodesInfo.numero_nodi - 1 Then
                                    'notch è alla fine della polilinea
                                    iAfter = 0
                                    iBefore = notchIndex - 1
                                Else
                                    iAfter = notchIndex + 1
                                    iBefore = notchIndex - 1
                                End If

                                prevPoint.X = nodesInfo.attributi_nodi(iBefore).p.x
                                prevPoint.Y = nodesInfo.attributi_nodi(iBefore).p.y
                                Dim notchPoint As PointF
                                notchPoint.X = nodesInfo.attributi_nodi(notchIndex).p.x
                                notchPoint.Y = nodesInfo.attributi_nodi(notchIndex).p.y
                                Dim nextPoint As PointF
                                nextPoint.X = nodesInfo.attributi_nodi(iAfter).p.x
                                nextPoint.Y = nodesInfo.attributi_nodi(iAfter).p.y

                                bOrientedLeft = PolygonIsOrientedClockwise(nodesInfo)

                                angBoundary = GetAngleBisector(prevPoint, notchPoint, nextPoint, bOrientedLeft)

                                With pzoNotches.attributi_tacche(i)
                                    .ancora = notchIndex
                                    .H = nodes(i).Z
                                    .B = nodes(i).Width
                                    .distanza = 0
                                    .regola = 0
                                    .angolo = IIf(nodes(i).Angle > SINGLE_NOT_ASSIGNED, 0, nodes(i).Angle * DEG2RAD - angBoundary)
                                End With
                            Next
                            r = GetBufferPointerFromStructure(pzoNotches)
                        Else
                            ReDim r(3)
                            r(0) = Nothing
                            r(1) = Nothing
                            r(2) = Nothing
                            r(3) = Nothing
                        End If
                        If Not PutStreamBuffer(endPath, "DATA", plIntCutoutNameItem, "notches", r) Then Throw New clsCustomExceptions("(PutStreamBuffer)")
                        r = Nothing
                        nodes = Nothing
                    Next
                End If
            Next j

            'Qui gestisco le etichette
            Dim textBlocks As PZO_TextBlocks
            Dim textBlocksLayers(1) As Integer
            Dim textBlocksItems As clsText()

            textBlocksLayers(0) = DXF_Layers.annotation_text
            textBlocksLayers(1) = DXF_Layers.annotation_text_
            ' Labels are the texts on the two annotation text layers, in load order.
            textBlocksItems = GetLayersTextBlocks(textBlocksLayers)
            If Not textBlocksItems Is Nothing Then
                textBlocks.numero = textBlocksItems.GetUpperBound(0) + 1
                ReDim textBlocks.attributi_etichette(textBlocksItems.GetUpperBound(0))
                ' Each label keeps its position and height and gets a width of height times
                ' FONT_W_H_RATIO. Its angle is converted from degrees by dividing by RAD2DEG, and
                ' backslashes in its text become line feeds, so "FRONT\M" is written as two lines.
                For i = 0 To textBlocksItems.GetUpperBound(0)
                    With textBlocks.attributi_etichette(i)
                        'bitmask
                        .bitmask_taglie = Me.m_bitmask_taglie
                        .flags = 0
                        'insertion
                        .p.x = textBlocksItems(i).X
                        .p.y = textBlocksItems(i).Y
                        'regola
                        .regola = 0
                        'rotaz
                        .rotaz = 0
                        'angolo
                        .angolo = textBlocksItems(i).Angle / RAD2DEG 'IN RADIANTI
                        'allineamento, altezza_testo e larghezza
                        .allineamenti = 0
                        .altezza_testo = textBlocksItems(i).Height
                        .larghezza = .altezza_testo * FONT_W_H_RATIO
                        'testo
                        .testo = textBlocksItems(i).Text.ToString.Replace("\"c, ControlChars.Lf)
                    End With
                Next
                r = GetBufferPointerFromStructure(textBlocks)
            Else
                ReDim r(3)
                r(0) = Nothing
                r(1) = Nothing
                r(2) = Nothing
                r(3) = Nothing
            End If

            If Not PutStreamBuffer(endPath, "DATA", String.Empty, "text blocks", r) Then Throw New clsCustomExceptions("(PutStreamBuffer)")
            textBlocksItems = Nothing

            pl = Nothing

        Catch ex As Exception
            ' The message joins the path line built earlier, two localized texts, the exception
            ' message and its source.
            Dim MessageStrings(4) As String

            MessageStrings(0) = errMess
            MessageStrings(1) = GetLocalizedResourceString("msg0033")
            MessageStrings(2) = ex.Message
            MessageStrings(3) = GetLocalizedResourceString("msg0006")
            MessageStrings(4) = ex.Source
            MsgBox(String.Concat(MessageStrings), MsgBoxStyle.Exclamation, My.Application.Info.AssemblyName)

            ' Leaving here skips the remaining streams; the file on disk keeps those already
            ' written.
            Exit Sub
        Finally
            r = Nothing
            nodes = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Returns the index of the first node within PointsAreCoincident's tolerance of point, or -1
    ''' when there is none.
    ''' </summary>
    Private Function GetNodeIndexFromItsPosition(ByVal nodes As PZO_Nodes, ByVal point As clsPoint) As Integer
        For i As Integer = 0 To nodes.numero_nodi - 1
            If PointsAreCoincident(nodes.attributi_nodi(i).p.x, nodes.attributi_nodi(i).p.y, point.X, point.Y) Then
                GetNodeIndexFromItsPosition = i

                Exit Function
            End If
        Next

        'nessuna corrispondenza trovata
        GetNodeIndexFromItsPosition = -1
    End Function

    ''' <summary>
    ''' Returns True unless a text reading "NM", in any case, lies exactly on the point. Exact
    ''' equality is used here, not PointsAreCoincident. Any exception also gives True.
    ''' </summary>
    Private Function IsMirrored(ByVal point As clsPoint) As Boolean
        Try
            For Each t As clsText In m_texts
                If t.X = point.X And _
                   t.Y = point.Y AndAlso _
                   t.Text.toupper = "NM" Then

                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Finds the text on p that belongs to it, either directly (owner equals p's Guid) or through
    ''' the same shape (ownerOfowner equals p's owner). Reads the number between "#" and the first
    ''' comma, or the end of the text. Positive numbers are kept; zero or negative n becomes -n +
    ''' MAX_POSITIVE_RULE_NUMBER. "#5,2" gives 5 and "#-3" gives 3 + MAX_POSITIVE_RULE_NUMBER.
    ''' Returns 0 when no text matches.
    ''' </summary>
    Private Function GetRuleNumberAtPoint(ByVal p As clsPoint) As Integer
        Try
            GetRuleNumberAtPoint = 0
            For Each t As clsText In m_texts
                If PointsAreCoincident(t.X, t.Y, p.X, p.Y) AndAlso _
                   (String.Compare(t.owner, p.Guid, True) = 0 Or String.Compare(t.ownerOfowner, p.owner, True) = 0) Then
                    Dim sa As String
                    Dim i As Integer

                    sa = t.Text
                    i = sa.IndexOf("#", StringComparison.CurrentCultureIgnoreCase)
                    If i <> -1 Then
                        Dim j As Integer

                        j = sa.IndexOf(",", StringComparison.CurrentCultureIgnoreCase)
                        If j = -1 Then
                            j = sa.Length
                        End If

                        ' The trimmed substring converts to Integer on assignment. A non-numeric
                        ' value throws, the catch shows it, and the result stays 0.
                        GetRuleNumberAtPoint = sa.Substring(i + 1, j - i - 1).Trim
                        If GetRuleNumberAtPoint > 0 Then
                        Else
                            GetRuleNumberAtPoint = GetRuleNumberAtPoint * -1 + MAX_POSITIVE_RULE_NUMBER
                        End If


                        ' Only the first matching text is read.
                        Exit For 'Ho trovato l'unico testo associato alla memorizzazione del punto. Esci e leggilo


                    End If
                Else

                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Reads the number after the first comma of the "#n,m" text owned by p, so "#5,2" gives 2.
    ''' Only texts whose owner is p's Guid count. Without such a text, or with no comma, the result
    ''' stays Integer.MaxValue, and the Finally returns the value even after an error.
    ''' </summary>
    Private Function GetAlternateGradeReferenceLineNumberAtPoint(ByVal p As clsPoint) As Integer
        Dim lineNumber As Integer

        lineNumber = Integer.MaxValue
        Try
            For Each t As clsText In m_texts
                If PointsAreCoincident(t.X, t.Y, p.X, p.Y) And _
                   String.Compare(t.owner, p.Guid, True) = 0 Then
                    Dim sa As String
                    Dim i As Integer

                    sa = t.Text
                    i = sa.IndexOf("#", StringComparison.CurrentCultureIgnoreCase)
                    If i <> -1 Then
                        Dim j As Integer

                        j = sa.IndexOf(",", StringComparison.CurrentCultureIgnoreCase)
                        If j <> -1 Then
                            ' The substring after the comma converts to Integer on assignment; a
                            ' non-numeric value throws into the catch.
                            lineNumber = sa.Substring(j + 1).Trim

                            Exit For 'Ho trovato l'unico testo associato alla memorizzazione del punto. Esci e leggilo
                        End If
                    End If

                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            GetAlternateGradeReferenceLineNumberAtPoint = lineNumber
        End Try
    End Function
    ''' <summary>
    ''' Wraps single lines on the internal, cutout, sew, plaid and stripe reference layers as
    ''' polylines and appends them to m_polylines. Save's inner-polyline loop and related-shape
    ''' count therefore include them. The lines themselves stay in m_lines.
    ''' </summary>
    Private Sub TransformInternalLineIntoPolyline()
        Dim p As clsPolyline

        For Each l As clsLine In m_lines
            If l.Layer = DXF_Layers.internal_lines Or _
               l.Layer = DXF_Layers.internal_cutouts Or _
               l.Layer = DXF_Layers.sew_lines Or _
               l.Layer = DXF_Layers.plaid_reference_lines Or _
               l.Layer = DXF_Layers.stripe_reference_lines Then

                p = New clsPolyline
                If p.CreateFromLineEntity(l) Then
                    ' The new polyline keeps the line's owner.
                    p.owner = l.owner

                    m_polylines.Add(p)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds a horizontal line across the bounding box of all points, running from one third to
    ''' two thirds of the width at half the height. A box from (0, 0) to (90, 40) gives (30, 20) to
    ''' (60, 20). On error the line is still returned with whatever coordinates it had.
    ''' </summary>
    Private Function CreateArbitraryXReferenceLine() As clsLine
        Dim l As New clsLine
        Dim bb As New clsBoundingBox

        Try

            l.X = 0
            l.X2 = 0
            l.Y = 0
            l.Y2 = 0
            For Each p As clsPoint In m_points
                bb.EvaluatePoint(p.X, p.Y)
            Next

            Dim l1, l2 As PointF

            l1 = bb.BottomLeft
            l2 = bb.TopRight
            l.X = l1.X + (l2.X - l1.X) / 3
            l.X2 = l1.X + (l2.X - l1.X) / 3 * 2
            l.Y = l1.Y + (l2.Y - l1.Y) / 2
            l.Y2 = l.Y

        Catch ex As Exception
            MsgBox(ex.Message)
        Finally

            bb = Nothing
            CreateArbitraryXReferenceLine = l
        End Try

    End Function

    ''' <summary>
    ''' Collects each distinct rule number from every text containing "#", in order of first
    ''' appearance, with the same parsing as GetRuleNumberAtPoint; "#2" and "#2,4" add 2 once.
    ''' Unlike that method, it reads all texts, not only those on a point. An error stops the scan,
    ''' but the numbers found so far are still returned.
    ''' </summary>
    Private Function GetRuleNumbersList() As List(Of Integer)
        Dim r As New List(Of Integer)
        Dim i As Integer
        Dim ra As String
        Dim ruleNumber As Integer
        Try
            For Each t As clsText In m_texts
                Dim sa As String

                sa = t.Text
                i = sa.IndexOf("#", StringComparison.CurrentCultureIgnoreCase)
                If i <> -1 Then
                    Dim j As Integer

                    j = sa.IndexOf(",", StringComparison.CurrentCultureIgnoreCase)
                    If j = -1 Then
                        j = sa.Length
                    End If

                    ra = sa.Substring(i + 1, j - i - 1).Trim
                    ruleNumber = ra
                    ' Zero and negative numbers map the same way: "#0" gives
                    ' MAX_POSITIVE_RULE_NUMBER and "#-3" gives 3 + MAX_POSITIVE_RULE_NUMBER.
                    If ruleNumber <= 0 Then ruleNumber = ruleNumber * -1 + MAX_POSITIVE_RULE_NUMBER

                    If r.Contains(ruleNumber) = False Then r.Add(ruleNumber)
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            GetRuleNumbersList = r
        End Try
    End Function


End Class
