' Loads one piece from a sectioned binary file. Each named section is fetched as a byte buffer
' through GetStreamBuffer and decoded in one of three ways: marshalled straight into a structure,
' handed to a class constructor, or parsed by hand as a count-prefixed array of nodes, notches,
' markers or text blocks. ReadFile chooses the path and calls LoadDataFromFile, which fills the
' fields in a fixed order, then the inner shapes, and last derives the alternate grade reference
' lines. The Get methods and point lookups only read that state, so they give meaningful results
' only after a load. Failures are shown to the user in message boxes rather than thrown.
Imports System.IO

Public Class clsPZO

    ' ASTM D6673-10 Standard File
    Private m_Version As PZO_Version
    ''' <summary>
    ''' Each of these fields is filled from its own named section by LoadDataFromFile; when a
    ''' section's buffer comes back Nothing the field is left as it was, so a missing section leaves
    ''' its value from before the load.
    ''' </summary>
    Private m_GradingLine As PZO_GradingLine
    Private m_GrainLine As PZO_Line
    Private m_TextLine As PZO_Line
    Private m_Attributes As PZO_Attributes
    Private m_RelatedShapes As PZO_RelatedShapes
    Private m_Notches As PZO_Notches
    Private m_Nodes As PZO_Nodes
    Private m_Markers As PZO_Markers
    Private m_Sizes As clsSizes
    Private m_RuleTable As clsRuleTable
    Private m_LinearRuleTable As clsLinearRuleTable
    Private m_TextBlocks As PZO_TextBlocks

    ' Runtime Info
    Private m_AlternateGradeReferenceLine() As PZO_Line
    ''' <summary>
    ''' Taken from bit value 2 of the attribute flags during the load; GetMirrorLine returns a real
    ''' line only when this is True.
    ''' </summary>
    Private m_Symmetric As Boolean

    ''' <summary>
    ''' Element l holds the shape read from the sections prefixed "I" &amp; l, and that same index
    ''' is the n2 value of reference lines built from inner nodes and the type argument of
    ''' GetNotchAtPoint.
    ''' </summary>
    Private m_innerShapes() As clsInnerShape

    ''' <summary>
    ''' routine per catturare il nome del file originale 
    ''' (utilizzato per le modifiche via EXE)
    ''' </summary>
    ''' <remarks></remarks>
    Private m_originalFileName As String = String.Empty
    ''' <summary>
    ''' Clone copies the file found at this path; ReadFile never reads it.
    ''' </summary>
    Friend Property OriginalFileName
        Get
            Return m_originalFileName
        End Get
        Set(ByVal value)
            m_originalFileName = value
        End Set
    End Property


    Private m_fileName As String = String.Empty
    ''' <summary>
    ''' ReadFile uses this path when it is called without an argument, and Clone repoints it to the
    ''' temporary copy.
    ''' </summary>
    Friend Property FileName
        Get
            Return m_fileName
        End Get
        Set(ByVal value)
            m_fileName = value
        End Set
    End Property


    Private m_pieceName As String = String.Empty
    ''' <summary>
    ''' Within this class the piece name is used only to prefix every error message, so a blank name
    ''' still lets loading work.
    ''' </summary>
    Friend Property PieceName
        Get
            Return m_pieceName
        End Get
        Set(ByVal value)
            m_pieceName = value
        End Set
    End Property


    Private m_quantity As String = String.Empty
    ''' <summary>
    ''' Quantity and the string properties that follow are plain storage; nothing in this class
    ''' reads or writes them, so their meaning is set by callers.
    ''' </summary>
    Friend Property Quantity
        Get
            Return m_quantity
        End Get
        Set(ByVal value)
            m_quantity = value
        End Set
    End Property


    Private m_rotation As String = String.Empty
    Friend Property Rotation
        Get
            Return m_rotation
        End Get
        Set(ByVal value)
            m_rotation = value
        End Set
    End Property


    Private m_flip As String = String.Empty
    Friend Property Flip
        Get
            Return m_flip
        End Get
        Set(ByVal value)
            m_flip = value
        End Set
    End Property


    Private m_tilt As String = String.Empty
    Friend Property Tilt
        Get
            Return m_tilt
        End Get
        Set(ByVal value)
            m_tilt = value
        End Set
    End Property


    Private m_fold As String = String.Empty
    Friend Property Fold
        Get
            Return m_fold
        End Get
        Set(ByVal value)
            m_fold = value
        End Set
    End Property


    Private m_annotationText As String = String.Empty
    Friend Property AnnotationText
        Get
            Return m_annotationText
        End Get
        Set(ByVal value)
            m_annotationText = value
        End Set
    End Property


    Private m_category As String = String.Empty
    Friend Property Category
        Get
            Return m_category
        End Get
        Set(ByVal value)
            m_category = value
        End Set
    End Property


    ''' <summary>
    ''' Nothing is loaded here; a caller must set FileName or pass a path to ReadFile before any Get
    ''' method returns data.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Gives back the array held by this instance, not a copy of it; it is Nothing before a load
    ''' and when the piece has no related shapes.
    ''' </summary>
    Friend Function GetInnerShapes() As clsInnerShape()
        GetInnerShapes = m_innerShapes
    End Function


    ''' <summary>
    ''' Copies the file at OriginalFileName into the system temporary folder under the same file
    ''' name, overwriting an earlier copy, and points FileName at that copy so the next ReadFile
    ''' without an argument reads it. The original file is left untouched, nothing is reloaded here,
    ''' and any File.Copy exception reaches the caller because there is no Try block.
    ''' </summary>
    Friend Sub Clone()
        ' per modificare un'altro file a partire da questo
        ' memorizzato in una dir temporanea

        Dim localTempDir As String
        Dim fileNameNoPath As String

        ' store current file information in a temp folder

        localTempDir = System.IO.Path.GetTempPath
        ' GetFileName drops the directory, so a source of C:\work\P1.pzo gives P1.pzo, and the
        ' temporary path already ends in a separator, so plain concatenation gives a full path.
        fileNameNoPath = System.IO.Path.GetFileName(m_originalFileName)

        ' copy file from original folder to temp folder
        System.IO.File.Copy(m_originalFileName, (localTempDir & fileNameNoPath), True)

        ' reset current file information to work with new file
        FileName = localTempDir & fileNameNoPath

    End Sub

    ''' <summary>
    ''' A non-empty argument takes precedence over FileName; an empty argument falls back to
    ''' FileName. The argument is never stored in FileName. A missing file or an empty name shows a
    ''' warning and returns False; otherwise the result is whatever LoadDataFromFile returns.
    ''' </summary>
    Friend Function ReadFile(Optional ByVal fileName As String = "") As Boolean

        ' Every message this method shows starts with this prefix, which puts the piece name on
        ' its own first line.
        Dim baseMsg As String = GetLocalizedResourceString("msg0036") & m_pieceName & vbNewLine

        Try
            Dim bSuccess As Boolean

            If fileName.Equals(String.Empty) = False Then

                If File.Exists(fileName) Then

                    bSuccess = LoadDataFromFile(fileName)

                Else
                    MsgBox(baseMsg & GetLocalizedResourceString("msg0019") & fileName & GetLocalizedResourceString("msg0004"), MsgBoxStyle.Exclamation, My.Application.Info.AssemblyName)
                    bSuccess = False
                End If

            Else

                ' Only reached when no path was passed in; the nested checks separate "no name at
                ' all", which shows msg0037, from "name given but file absent", which shows
                ' msg0019.
                If m_fileName.Equals(String.Empty) = False Then
                    If File.Exists(m_fileName) Then

                        bSuccess = LoadDataFromFile(m_fileName)

                    Else
                        MsgBox(baseMsg & GetLocalizedResourceString("msg0019") & m_fileName & GetLocalizedResourceString("msg0004"), MsgBoxStyle.Exclamation, My.Application.Info.AssemblyName)
                        bSuccess = False
                    End If
                Else
                    MsgBox(baseMsg & GetLocalizedResourceString("msg0037"), MsgBoxStyle.Exclamation, My.Application.Info.AssemblyName)
                    bSuccess = False
                End If

            End If

            Return bSuccess

        Catch ex As Exception
            ' Catches failures that happen outside LoadDataFromFile, which has its own handler,
            ' and reports the exception source together with the message.
            MsgBox(baseMsg & ex.Message & GetLocalizedResourceString("msg0006") & ex.Source, MsgBoxStyle.Critical, My.Application.Info.AssemblyName)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Order matters here: attributes must be read before m_Symmetric is derived, related shapes
    ''' before the inner-shape loop, and nodes, markers and inner shapes before the reference lines
    ''' are built. The last GetStreamBuffer argument is True for every section except the linear
    ''' rule table and the text blocks.
    ''' </summary>
    Private Function LoadDataFromFile(ByVal fileName As String) As Boolean

        Dim baseMsg As String = GetLocalizedResourceString("msg0036") & m_pieceName & vbNewLine

        Dim buffer() As Byte

        Dim inner As clsInnerShape

        Try

            ' Only the version section is requested with an empty first argument; every later
            ' section is looked up under "DATA".
            buffer = GetStreamBuffer(fileName, "", "", "VERSION", True)   ' Solo per sapere il numero della versione
            If Not IsNothing(buffer) Then
                m_Version = BuildStructureFromBufferPointer(buffer, m_Version.GetType)
            End If

            buffer = GetStreamBuffer(fileName, "DATA", "", "grading line", True)
            If Not IsNothing(buffer) Then
                m_GradingLine = BuildStructureFromBufferPointer(buffer, m_GradingLine.GetType)
            End If

            buffer = GetStreamBuffer(fileName, "DATA", "", "grain line", True)
            If Not IsNothing(buffer) Then
                m_GrainLine = BuildStructureFromBufferPointer(buffer, m_GrainLine.GetType)
            End If

            buffer = GetStreamBuffer(fileName, "DATA", "", "text line", True)
            If Not IsNothing(buffer) Then
                m_TextLine = BuildStructureFromBufferPointer(buffer, m_TextLine.GetType)
            End If

            ' clsSizes also holds BaseIndex, which GetRuleVectors hands back to callers, so rule
            ' lookups need this section to have been read.
            buffer = GetStreamBuffer(fileName, "DATA", "", "sizes", True)
            If Not IsNothing(buffer) Then
                m_Sizes = New clsSizes(buffer, True)
            End If

            buffer = GetStreamBuffer(fileName, "DATA", "", "attributes", True)
            If Not IsNothing(buffer) Then
                m_Attributes = BuildStructureFromBufferPointer(buffer, m_Attributes.GetType)
            End If

            ' Runs even when the attributes section was missing, in which case it tests whatever
            ' m_Attributes already holds. For example, flags = 6 gives 6 And 2 = 2, so True; flags
            ' = 5 gives 0, so False.
            m_Symmetric = m_Attributes.flags And 2

            buffer = GetStreamBuffer(fileName, "DATA", "", "nodes", True)
            If Not IsNothing(buffer) Then
                m_Nodes = BuildNodesStructureFromBuffer(buffer)
            End If

            buffer = GetStreamBuffer(fileName, "DATA", "", "notches", True)
            If Not IsNothing(buffer) Then
                m_Notches = BuildNotchesStructureFromBuffer(buffer)
            End If

            buffer = GetStreamBuffer(fileName, "DATA", "", "related shapes", True)
            If Not IsNothing(buffer) Then
                m_RelatedShapes = BuildStructureFromBufferPointer(buffer, m_RelatedShapes.GetType)
            End If

            buffer = GetStreamBuffer(fileName, "DATA", "", "markers", True)
            If Not IsNothing(buffer) Then
                m_Markers = BuildMarkersStructureFromBuffer(buffer)
            End If

            buffer = GetStreamBuffer(fileName, "DATA", "", "rule table", True)
            If Not IsNothing(buffer) Then
                m_RuleTable = New clsRuleTable(buffer)
            End If

            buffer = GetStreamBuffer(fileName, "DATA", "", "linear rule table", False)
            If Not IsNothing(buffer) Then
                m_LinearRuleTable = New clsLinearRuleTable(buffer)
            End If

            buffer = GetStreamBuffer(fileName, "DATA", "", "text blocks", False)
            If Not IsNothing(buffer) Then
                m_TextBlocks = BuildTextBlocksStructureFromBuffer(buffer)
            End If

            ' carica le inner shapes se presenti
            If m_RelatedShapes.numero_sagome > 0 Then

                ' One slot per related shape. With numero_sagome = 2 the loop fills indexes 0 and
                ' 1 from the section groups "I0" and "I1".
                ReDim m_innerShapes(m_RelatedShapes.numero_sagome - 1)

                For l As Integer = 0 To m_RelatedShapes.numero_sagome - 1

                    ' A fresh instance on each pass, so when an inner shape lacks one of its three
                    ' sections only that shape keeps the defaults for it.
                    inner = New clsInnerShape

                    ' Caricamento attributi inner
                    buffer = GetStreamBuffer(fileName, "DATA", "I" & l.ToString, "attributes", True)
                    If Not IsNothing(buffer) Then
                        inner.Attributes = BuildStructureFromBufferPointer(buffer, inner.Attributes.GetType)
                    End If

                    ' Caricamento nodi inner
                    buffer = GetStreamBuffer(fileName, "DATA", "I" & l.ToString, "nodes", True)
                    If Not IsNothing(buffer) Then
                        inner.Nodes = BuildNodesStructureFromBuffer(buffer)
                    End If

                    ' Caricamento tacche inner
                    buffer = GetStreamBuffer(fileName, "DATA", "I" & l.ToString, "notches", True)
                    If Not IsNothing(buffer) Then
                        inner.Notches = BuildNotchesStructureFromBuffer(buffer)
                    End If

                    m_innerShapes(l) = inner
                    inner = Nothing

                Next

            End If

            ' Reset m_AlternateGradeReferenceLine for current m_pieceName
            '   This will be a collection of points and would be appropriate for any piece
            '   that needs anything more than two points.

            m_AlternateGradeReferenceLine = BuildAlternateGradeReferenceLineStructure()

            ' Reached even when some sections were absent or a section parser showed an error,
            ' because those parsers catch their own exceptions and return what they managed to
            ' read.
            Return True

        Catch ex As Exception
            MsgBox(baseMsg & ex.Message & GetLocalizedResourceString("msg0006") & ex.Source, MsgBoxStyle.Critical, My.Application.Info.AssemblyName)
            Return False
        Finally
            buffer = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Layout: a 4-byte count, then that many fixed records of Len(Notch) bytes each, so record i
    ''' starts at 4 + i * Len(Notch). Inside a record the fields sit at 0 bitmask, 4 type byte, 5
    ''' anchor, 9 H, 13 B, 17 angle, 21 distance, 25 rule.
    ''' </summary>
    Private Function BuildNotchesStructureFromBuffer(ByVal buff() As Byte) As PZO_Notches
        Dim Notch As PZO_AttributiTacca
        Dim Notches As PZO_Notches

        Dim offset As Integer
        Dim baseMsg As String
        Dim tmpByte() As Byte

        Notches = New PZO_Notches
        Notch = New PZO_AttributiTacca
        baseMsg = GetLocalizedResourceString("msg0038") & m_pieceName & vbNewLine 'Errore nella lettura delle tacche della sagoma: 

        Try
            ' N.B.: Rimuovere questa linea per il testing del solo runtime!!!
            Notches.numero_tacche = BitConverter.ToInt32(buff, 0)
            ' A count of 0 gives ReDim(-1), an empty array, and the loop below is skipped.
            ReDim Notches.attributi_tacche(Notches.numero_tacche - 1)

            ReDim tmpByte(Len(Notch) - 1)
            offset = 4

            For i As Int32 = 0 To Notches.numero_tacche - 1

                ' Each record is copied into the reusable tmpByte so the field offsets below can
                ' stay relative to the start of the record.
                Buffer.BlockCopy(buff, offset, tmpByte, 0, tmpByte.GetLength(0))
                offset = offset + tmpByte.GetLength(0)
                Notch.bitmask_taglie = BitConverter.ToInt32(tmpByte, 0)
                Notch.tipo = tmpByte(4)

                Notch.ancora = BitConverter.ToInt32(tmpByte, 5)
                Notch.H = BitConverter.ToSingle(tmpByte, 9)
                Notch.B = BitConverter.ToSingle(tmpByte, 13)
                Notch.angolo = BitConverter.ToSingle(tmpByte, 17)
                Notch.distanza = BitConverter.ToSingle(tmpByte, 21)
                Notch.regola = BitConverter.ToInt32(tmpByte, 25)
                Notches.attributi_tacche(i) = Notch

            Next

        Catch ex As Exception
            MsgBox(baseMsg & ex.Message & GetLocalizedResourceString("msg0006") & ex.Source, MsgBoxStyle.Critical, My.Application.Info.AssemblyName)
        Finally
            ' Set in Finally, so the result is returned even after an exception: records read
            ' before the failure keep their values and the rest stay at their defaults.
            BuildNotchesStructureFromBuffer = Notches
            tmpByte = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Same count-prefixed layout as the notches. Record fields sit at 0 bitmask, 4 type byte, 5 x,
    ''' 9 y, 13 rule, 17 rotation, 21 alignment byte.
    ''' </summary>
    Private Function BuildNodesStructureFromBuffer(ByVal buff() As Byte) As PZO_Nodes
        Dim baseMsg As String
        Dim Nodes As PZO_Nodes
        Dim Node As PZO_AttributiNodo
        Dim offset As Integer
        Dim tmpByte() As Byte

        Nodes = New PZO_Nodes
        Node = New PZO_AttributiNodo

        baseMsg = GetLocalizedResourceString("msg0039") & m_pieceName & vbNewLine 'Errore nella lettura dei nodi della sagoma: 

        Try
            ' N.B.: Rimuovere questa linea per il testing del solo runtime!!!
            Nodes.numero_nodi = BitConverter.ToInt32(buff, 0)
            ReDim Nodes.attributi_nodi(Nodes.numero_nodi - 1)

            ReDim tmpByte(Len(Node) - 1)
            offset = 4
            ' Record i is copied from offset 4 + i * Len(Node), and offset moves on by exactly one
            ' record per pass.
            For i As Integer = 0 To Nodes.numero_nodi - 1

                Buffer.BlockCopy(buff, offset, tmpByte, 0, tmpByte.GetLength(0))
                offset = offset + tmpByte.GetLength(0)
                Node.bitmask_taglie = BitConverter.ToInt32(tmpByte, 0)
                Node.tipo = tmpByte(4)
                Node.p.x = BitConverter.ToSingle(tmpByte, 5)
                Node.p.y = BitConverter.ToSingle(tmpByte, 9)
                Node.regola = BitConverter.ToInt32(tmpByte, 13)
                Node.rotaz = BitConverter.ToSingle(tmpByte, 17)
                Node.allineam = tmpByte(21)
                Nodes.attributi_nodi(i) = Node

            Next

        Catch ex As Exception
            MsgBox(baseMsg & ex.Message & GetLocalizedResourceString("msg0006") & ex.Source, MsgBoxStyle.Critical, My.Application.Info.AssemblyName)

        Finally
            ' Returned from Finally, so a buffer that is too short yields the nodes read before
            ' the failure instead of no result.
            BuildNodesStructureFromBuffer = Nodes
            tmpByte = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Same count-prefixed layout. Marker fields sit at 0 bitmask, 4 type byte, 5 attributes
    ''' (Int16), 7 dimension (Int16), 9 x, 13 y, 17 rule, 21 rotation, 25 alignment byte.
    ''' </summary>
    Private Function BuildMarkersStructureFromBuffer(ByVal buff() As Byte) As PZO_Markers

        Dim baseMsg As String
        Dim Markers As PZO_Markers
        Dim Marker As PZO_AttributiPunto
        Dim offset As Integer
        Dim tmpByte() As Byte

        Markers = New PZO_Markers
        Marker = New PZO_AttributiPunto

        baseMsg = GetLocalizedResourceString("msg0040") & m_pieceName & vbNewLine    'Errore nella lettura dei punti della sagoma: 

        Try
            ' N.B.: Rimuovere questa linea per il testing del solo runtime!!!
            Markers.numero_punti = BitConverter.ToInt32(buff, 0)
            ReDim Markers.attributi_punti(Markers.numero_punti - 1)

            ReDim tmpByte(Len(Marker) - 1)
            offset = 4
            For i As Int32 = 0 To Markers.numero_punti - 1

                Buffer.BlockCopy(buff, offset, tmpByte, 0, tmpByte.GetLength(0))
                offset = offset + tmpByte.GetLength(0)
                Marker.bitmask_taglie = BitConverter.ToInt32(tmpByte, 0)
                Marker.tipo = tmpByte(4)
                Marker.attributes = BitConverter.ToInt16(tmpByte, 5)
                Marker.dimension = BitConverter.ToInt16(tmpByte, 7)
                Marker.p.x = BitConverter.ToSingle(tmpByte, 9)
                Marker.p.y = BitConverter.ToSingle(tmpByte, 13)
                Marker.regola = BitConverter.ToInt32(tmpByte, 17)
                Marker.rotaz = BitConverter.ToSingle(tmpByte, 21)
                Marker.allineam = tmpByte(25)
                Markers.attributi_punti(i) = Marker

            Next

        Catch ex As Exception
            MsgBox(baseMsg & ex.Message & GetLocalizedResourceString("msg0006") & ex.Source, MsgBoxStyle.Critical, My.Application.Info.AssemblyName)

        Finally
            ' As with the other parsers, whatever was built so far is returned even when an
            ' exception was reported.
            BuildMarkersStructureFromBuffer = Markers
            tmpByte = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Unlike the other parsers, this one reads directly from buff with a running offset because
    ''' each block's length depends on its text.
    ''' </summary>
    Private Function BuildTextBlocksStructureFromBuffer(ByVal buff() As Byte) As PZO_TextBlocks

        Dim baseMsg As String, TextBlocks As PZO_TextBlocks, TextAttributes As PZO_AttributiEtichetta
        Dim offset As Int32

        TextBlocks = New PZO_TextBlocks
        TextAttributes = New PZO_AttributiEtichetta

        baseMsg = GetLocalizedResourceString("msg0041") & m_pieceName & vbNewLine

        Try
            ' The count occupies bytes 0 to 3, so the first block starts at 4 and its text at 4 +
            ' 32 = 36.
            offset = 0
            TextBlocks.numero = BitConverter.ToInt32(buff, offset)
            ReDim TextBlocks.attributi_etichette(TextBlocks.numero - 1)
            offset = offset + 4

            ' Text blocks have no fixed size. 32 bytes of fixed fields (4+2+4+4+4+4+4+2+2+2) come
            ' before the text, and the next block is read from wherever offset stands after the
            ' text.
            For i As Int32 = 0 To TextBlocks.numero - 1

                TextAttributes.bitmask_taglie = BitConverter.ToInt32(buff, offset)
                offset = offset + 4
                TextAttributes.flags = BitConverter.ToInt16(buff, offset)
                offset = offset + 2
                TextAttributes.p.x = BitConverter.ToSingle(buff, offset)
                offset = offset + 4
                TextAttributes.p.y = BitConverter.ToSingle(buff, offset)
                offset = offset + 4
                TextAttributes.regola = BitConverter.ToInt32(buff, offset)
                offset = offset + 4
                TextAttributes.rotaz = BitConverter.ToSingle(buff, offset)
                offset = offset + 4
                TextAttributes.angolo = BitConverter.ToSingle(buff, offset)
                offset = offset + 4
                TextAttributes.allineamenti = BitConverter.ToInt16(buff, offset)
                offset = offset + 2
                TextAttributes.altezza_testo = BitConverter.ToInt16(buff, offset)
                offset = offset + 2
                TextAttributes.larghezza = BitConverter.ToInt16(buff, offset)
                offset = offset + 2
                ' The next block starts wherever BuildStringFromBuffer leaves offset, so that call
                ' has to move offset past the text it reads.
                TextAttributes.testo = BuildStringFromBuffer(buff, offset)
                TextBlocks.attributi_etichette(i) = TextAttributes

            Next

        Catch ex As Exception
            MsgBox(baseMsg & ex.Message & GetLocalizedResourceString("msg0006") & ex.Source, MsgBoxStyle.Critical, My.Application.Info.AssemblyName)

        Finally
            BuildTextBlocksStructureFromBuffer = TextBlocks
        End Try

    End Function
    ''' <summary>
    ''' Lines come out in this order: main nodes, then markers, then inner-shape nodes. n1 is the
    ''' index within the source, and n2 tells the source: -1 for main nodes, -2 for markers, or the
    ''' inner-shape index. Nothing is returned when no entry qualifies.
    ''' </summary>
    Private Function BuildAlternateGradeReferenceLineStructure() As PZO_Line()

        ' chiamata da ReadFile() dopo che è stato letto tutto il file

        ' Questa funzione non modifica lo state vector ma ritorna l'array di linee
        ' costruito a partire da inner, punti e nodi.
        ' Nel caso in cui ci fossero più linee (punti nodi ed inner), questa procedura
        ' costruisce l'intero array di linee.
        '
        Dim baseMsg As String, curridx As Int32, lines() As PZO_Line
        Dim i As Int32, n As Int32

        Dim N_Cur As PZO_Nodes, Inner As clsInnerShape

        baseMsg = GetLocalizedResourceString("msg0042") & m_pieceName & vbNewLine

        Try
            ' nodi 
            For n = 0 To m_Nodes.numero_nodi - 1
                ' An entry qualifies only when both its rule and its rotation are nonzero, so an
                ' entry with rotation exactly 0 never produces a line even if it has a rule.
                If m_Nodes.attributi_nodi(n).regola <> 0 And m_Nodes.attributi_nodi(n).rotaz <> 0 Then

                    If lines Is Nothing Then
                        curridx = 0
                        ReDim lines(curridx)
                    Else
                        ' The array grows by one slot per qualifying entry, so each line's index
                        ' equals its creation order.
                        curridx = lines.GetUpperBound(0) + 1
                        ReDim Preserve lines(curridx)
                    End If

                    With lines(curridx)
                        .n1 = n
                        .n2 = -1
                        .p1.x = m_Nodes.attributi_nodi(n).p.x
                        .p1.y = m_Nodes.attributi_nodi(n).p.y
                        ' p2 lies 10 units from p1 along rotaz, taken in radians by Math.Cos and
                        ' Math.Sin. For a node at (100, 50) with rotaz = 1.5708, p2 is about (100,
                        ' 60).
                        .p2.x = .p1.x + (10 * CSng(Math.Cos(m_Nodes.attributi_nodi(n).rotaz)))
                        .p2.y = .p1.y + (10 * CSng(Math.Sin(m_Nodes.attributi_nodi(n).rotaz)))
                    End With

                End If
            Next

            ' punti
            For i = 0 To m_Markers.numero_punti - 1
                If m_Markers.attributi_punti(i).regola <> 0 And m_Markers.attributi_punti(i).rotaz <> 0 Then

                    If lines Is Nothing Then
                        curridx = 0
                        ReDim lines(curridx)
                    Else
                        curridx = lines.GetUpperBound(0) + 1
                        ReDim Preserve lines(curridx)
                    End If

                    With lines(curridx)
                        .n1 = i
                        ' -2 marks a marker, so GetGradeReferenceLineAtPoint can tell marker 3
                        ' apart from main node 3, which has n2 = -1.
                        .n2 = -2
                        .p1.x = m_Markers.attributi_punti(i).p.x
                        .p1.y = m_Markers.attributi_punti(i).p.y
                        .p2.x = .p1.x + (10 * CSng(Math.Cos(m_Markers.attributi_punti(i).rotaz)))
                        .p2.y = .p1.y + (10 * CSng(Math.Sin(m_Markers.attributi_punti(i).rotaz)))
                    End With

                End If
            Next

            ' considera le inners
            For i = 0 To m_RelatedShapes.numero_sagome - 1
                ' Reads the inner shapes filled earlier in LoadDataFromFile, which is why this
                ' method runs only after that loop.
                Inner = m_innerShapes(i)
                N_Cur = Inner.Nodes
                For n = 0 To N_Cur.numero_nodi - 1

                    ' se la tacca non è presente in funzione di una regola non la considera
                    '
                    If N_Cur.attributi_nodi(n).regola <> 0 And N_Cur.attributi_nodi(n).rotaz <> 0 Then

                        If lines Is Nothing Then
                            curridx = 0
                            ReDim lines(curridx)
                        Else
                            curridx = lines.GetUpperBound(0) + 1
                            ReDim Preserve lines(curridx)
                        End If

                        With lines(curridx)
                            .n1 = n
                            ' The inner-shape index goes into n2, so lines from node 0 of inner
                            ' shapes 0 and 1 stay distinct as (0, 0) and (0, 1).
                            .n2 = i
                            .p1.x = N_Cur.attributi_nodi(n).p.x
                            .p1.y = N_Cur.attributi_nodi(n).p.y
                            .p2.x = .p1.x + (10 * CSng(Math.Cos(N_Cur.attributi_nodi(n).rotaz)))
                            .p2.y = .p1.y + (10 * CSng(Math.Sin(N_Cur.attributi_nodi(n).rotaz)))
                        End With

                    End If

                Next
            Next

        Catch ex As Exception
            MsgBox(baseMsg & ex.Message & GetLocalizedResourceString("msg0006") & ex.Source, MsgBoxStyle.Critical, My.Application.Info.AssemblyName)

        Finally
            ' Returned from Finally, so lines built before an exception are still returned.
            BuildAlternateGradeReferenceLineStructure = lines
            lines = Nothing
        End Try
    End Function
    ''' <summary>
    ''' A linear search returns the index of the first line whose n1 equals pointNumber and whose n2
    ''' equals type, using the n2 codes set when the lines were built. For example, if node 3 and
    ''' marker 3 both qualified, (3, -1) gives 0 and (3, -2) gives 1. When no line matches, or the
    ''' array is Nothing and the bound call throws, the result is -1.
    ''' </summary>
    Friend Function GetGradeReferenceLineAtPoint(ByVal pointNumber As Int32, ByVal type As Int32) As Int32

        ' controlla se il punto punto è presente nell'array delle linee di riferimento

        Dim j As Int32

        Try
            For j = m_AlternateGradeReferenceLine.GetLowerBound(0) To m_AlternateGradeReferenceLine.GetUpperBound(0)
                If m_AlternateGradeReferenceLine(j).n1 = pointNumber And m_AlternateGradeReferenceLine(j).n2 = type Then
                    Return j
                End If
            Next

            Return -1

        Catch ex As Exception
            Return -1
        End Try

    End Function
    ''' <summary>
    ''' Searches the notches of the chosen shape for the first one whose anchor equals pointNumber.
    ''' A type outside the inner-shape array throws inside the Try and also ends in Nothing.
    ''' </summary>
    Friend Function GetNotchAtPoint(ByVal pointNumber As Int32, ByVal type As Int32) As PZO_AttributiTacca

        ' type:
        ' -1 normal shape
        ',0...n inner shape

        ' se c'è una tacca ritorna la struttura PZO_AttributiTacca ( struttura vuota altrimenti )
        Dim i As Integer
        Dim NCUR As PZO_Notches, INNER As clsInnerShape

        Try

            If type = -1 Then

                ' tacche principali
                For i = 0 To m_Notches.numero_tacche - 1
                    If m_Notches.attributi_tacche(i).ancora = pointNumber Then
                        Return m_Notches.attributi_tacche(i)
                    End If
                Next

            Else

                ' considera le tacche dell'inner
                INNER = m_innerShapes(type)
                NCUR = INNER.Notches

                For i = 0 To NCUR.numero_tacche - 1
                    If NCUR.attributi_tacche(i).ancora = pointNumber Then
                        Return NCUR.attributi_tacche(i)
                    End If
                Next
            End If

            Return Nothing

        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' For a symmetric piece the line runs from the first node to the last one, for example node 0
    ''' to node 4 when there are five nodes; otherwise a default line is returned.
    ''' </summary>
    Friend Function GetMirrorLine() As PZO_Line

        Dim M As PZO_Line

        M = New PZO_Line

        If m_Symmetric = True Then
            M.p1 = m_Nodes.attributi_nodi(0).p
            M.p2 = m_Nodes.attributi_nodi(m_Nodes.numero_nodi - 1).p
        End If

        Return M

    End Function
    Friend Function GetGradingLine() As PZO_GradingLine
        GetGradingLine = m_GradingLine
    End Function
    ''' <summary>
    ''' Nothing when no node, marker or inner-shape node has both a rule and a rotation.
    ''' </summary>
    Friend Function GetAlternateGradeReferenceLines() As PZO_Line()
        GetAlternateGradeReferenceLines = m_AlternateGradeReferenceLine
    End Function
    Friend Function GetGrainLine() As PZO_Line
        GetGrainLine = m_GrainLine
    End Function
    Friend Function GetTextLine() As PZO_Line
        GetTextLine = m_TextLine
    End Function
    Friend Function GetNodes() As PZO_Nodes
        GetNodes = m_Nodes
    End Function
    Friend Function GetMarkers() As PZO_Markers
        GetMarkers = m_Markers
    End Function
    Friend Function GetTextBlocks() As PZO_TextBlocks
        GetTextBlocks = m_TextBlocks
    End Function
    ''' <summary>
    ''' baseIndex is an output filled from the sizes section; the vectors come from the rule table,
    ''' so both sections must have been loaded.
    ''' </summary>
    Friend Function GetRuleVectors(ByVal ruleNumber As Integer, ByRef baseIndex As Integer) As PointF()
        baseIndex = m_Sizes.BaseIndex
        GetRuleVectors = m_RuleTable.GetRuleVectors(ruleNumber)
    End Function
End Class
