' Runs one batch job described by an XML command file named on the command line, either writing
' pattern pieces out as a DXF file or reading a DXF file back into per-piece output. LoadXmlData
' walks the XML recursively and fills module-level state: the piece collection, the size list, the
' grading flags, the DXF file name and the style header fields. It also sets globals such as
' g_Action, g_StartID and g_unitsConv. main then calls Export or Import depending on g_Action, and
' both use a progress bar on frmMain. The helpers at the end (formatting, point tolerance, array
' search, localized messages) are shared with the rest of the program.
Imports System.Xml
Imports System.IO
Imports System.Threading
Imports System.Globalization
Imports System.Reflection
Imports System.Resources

Module modMain

    ''' <summary>
    ''' Style header fields, filled from the command file. Export writes them into the DXF, and
    ''' Import uses its GradeRuleTable as a fallback path.
    ''' </summary>
    Private m_StyleSystemText As DXF_ASTM.modGlobalDeclarations.StyleSystemText
    ''' <summary>
    ''' Loaded only by Import, and stays Nothing when no rule table file is found. Each block's Save
    ''' then receives Nothing.
    ''' </summary>
    Private m_ruleTableFile As clsRUL_imp = Nothing
    ''' <summary>
    ''' Free text from the GRADINGS element. Export only checks whether it contains "DXF" or "RUL".
    ''' </summary>
    Private m_gradings As String = String.Empty
    ''' <summary>
    ''' Semicolon-separated size list with no trailing delimiter; LoadXmlData and JoinList both
    ''' strip it.
    ''' </summary>
    Private m_Sizes As String = String.Empty
    ''' <summary>
    ''' One clsPZO per PIECE element, in command-file order. It is a 1-based VB Collection, and
    ''' field setters always target the last item added.
    ''' </summary>
    Private m_colPZO As New Collection
    ''' <summary>
    ''' Taken from a FILENAME element that is not inside a Piece element. It is the DXF written by
    ''' Export or read by Import.
    ''' </summary>
    Private m_DXFFileName As String = String.Empty

    ''' <summary>
    ''' The main entry point for the application. Runs the task according to the parameters in the configuration file
    ''' </summary>
    <STAThread()> _
    Public Sub main()
        ' args(0) is the executable path, so the command file is args(1). Any further arguments
        ' are ignored.
        Dim args As String() = System.Environment.GetCommandLineArgs()

        Dim frmx As frmMain = Nothing

        ' With no argument, "/?" or "/help" in any case, only the usage message is shown.
        If args.Length <= 1 OrElse args(1) = "/?" OrElse String.Compare(args(1), "/help", True) = 0 Then
            MsgBox(GetLocalizedResourceString("msg0001"), MsgBoxStyle.Information, My.Application.Info.AssemblyName)
            Exit Sub
        End If

        If Not IO.File.Exists(args(1)) Then
            MsgBox(GetLocalizedResourceString("msg0002") & vbCrLf & GetLocalizedResourceString("msg0003") _
                   & args(1) & GetLocalizedResourceString("msg0004"), MsgBoxStyle.Information, My.Application.Info.AssemblyName)
            Exit Sub
        End If

        Try
            System.Windows.Forms.Application.EnableVisualStyles()

            ' Initialize global variables
            g_NumberDecimalSeparator = GetNumberDecimalSeparator()

            ' The form is shown before any work starts so its progress bar is visible. DoEvents
            ' then lets it paint, because the job runs on the UI thread.
            frmx = New frmMain
            frmx.Show()

            System.Windows.Forms.Application.DoEvents()

            ' LoadCommandFile sets g_Action and all module state. If it fails, nothing is exported
            ' or imported, but the form is still disposed in Finally.
            If LoadCommandFile(args(1)) Then
                If g_Action = DXF_Action.Export Then
                    Export(frmx.prgBar)
                ElseIf g_Action = DXF_Action.Import Then
                    Import(frmx.prgBar)
                End If
            End If

            ' Exit Sub inside Try still runs the Finally block, so the form is always hidden and
            ' disposed.
            Exit Sub
        Catch ex As Exception
            MsgBox(GetLocalizedResourceString("msg0005") & vbCrLf & ex.Message & GetLocalizedResourceString("msg0006") & ex.Source, MsgBoxStyle.Exclamation, My.Application.Info.AssemblyName)
        Finally
            args = Nothing

            frmx.Hide()
            frmx.Dispose()
        End Try
    End Sub

    Private Sub Export(ByRef prgBar As ProgressBar)
        ' Block number written for each piece/size block. It starts at 1 and is an Int16.
        Dim wPieceIndex As Int16
        Dim wSizeList() As String = Nothing
        Dim pStreamDXF As StreamWriter = Nothing
        Dim modelSpace As Boolean
        Dim paperSpace As Boolean
        Dim RUL As Boolean
        Dim clsDXF As clsDXF_exp
        Dim clsPZO As clsPZO
        Dim isBaseSize As Boolean
        Dim sizePos As Integer

        ' Returns Nothing when the user refuses to overwrite or the file cannot be opened. In that
        ' case the whole export is skipped.
        pStreamDXF = OpenDestinationFileName(m_DXFFileName)

        If Not pStreamDXF Is Nothing Then

            ' Many of the instructions could be placed in the initialization of the object. I mantain them below for
            ' a better understanding of the program logic.
            wSizeList = Split(m_Sizes, ";", , CompareMethod.Text)
            ' Substring tests, case-insensitive. For example "DXF;RUL" enables both; "DXF" alone
            ' writes every size as its own block without rule gradings.
            If m_gradings.IndexOf("DXF", StringComparison.CurrentCultureIgnoreCase) <> -1 Then
                modelSpace = True
            Else
                modelSpace = False
            End If
            If m_gradings.IndexOf("RUL", StringComparison.CurrentCultureIgnoreCase) <> -1 Then
                RUL = True
            Else
                RUL = False
            End If

            ' Initialize progress bar
            If modelSpace Then
                ' Steps are one after StartBlocks, one per written block and one at the end. For
                ' example, 3 sizes and 4 pieces with DXF grading give 3*4+2 = 14; without it only
                ' the base-size block of each piece is written, so 4+2 = 6.
                prgBar.Maximum = (wSizeList.GetUpperBound(0) + 1) * m_colPZO.Count + 2
            Else
                prgBar.Maximum = m_colPZO.Count + 2
            End If
            prgBar.Value = 0
            System.Windows.Forms.Application.DoEvents()

            ' Initialize the exporter
            clsDXF = New clsDXF_exp
            ' The writer stays open for the exporter's whole life and is closed here after Eof.
            clsDXF.Writer = pStreamDXF
            clsDXF.RuleGradings = RUL
            clsDXF.StyleSystemText = m_StyleSystemText

            ' Export starts here

            ' Write Header
            clsDXF.WriteHeader()

            ' Begin Blocks
            clsDXF.StartBlocks()

            ' Advance progress bar
            AdvanceProgressBar(prgBar)

            ' Assign unique PieceName
            SetUniquePieceName()

            ' Process pieces
            wPieceIndex = 1
            ' Runs pieces in outer order and sizes in inner order, so all size blocks of one piece
            ' are written consecutively.
            For Each clsPZO In m_colPZO
                For sizePos = wSizeList.GetLowerBound(0) To wSizeList.GetUpperBound(0)
                    ' The base size is the command file's SAMPLESIZE, compared case-insensitively.
                    ' Markers and annotation text are written only for that size.
                    isBaseSize = (String.Compare(wSizeList(sizePos), m_StyleSystemText.SampleSize, True) = 0)
                    ' Without DXF grading, non-base sizes are skipped entirely.
                    If Not isBaseSize And Not modelSpace Then Continue For
                    ' Avoid changing initial clsPZO when changing size
                    clsPZO.Clone()
                    ' When SetSize fails for a size, no block is written, the block number is not
                    ' advanced and the progress bar does not move.
                    If modChangeBaseSize.SetSize(clsPZO.FileName, wSizeList(sizePos)) Then
                        ' Import structured storage file
                        clsPZO.ReadFile(String.Empty)

                        ' Write Block header
                        clsDXF.StartBlock(wPieceIndex.ToString)

                        ' Write Piece data
                        clsDXF.WritePieceSystemText(clsPZO, wSizeList(sizePos), isBaseSize)

                        ' Write Grading data
                        clsDXF.WriteGradingLine(clsPZO, isBaseSize)

                        ' Write Grain data
                        clsDXF.WriteGrainLine(clsPZO, isBaseSize)

                        ' Write Piece Outer shape
                        clsDXF.WriteOuterShape(clsPZO, isBaseSize)

                        ' Write Piece Inner shapes
                        clsDXF.WriteInnerShapes(clsPZO, isBaseSize)

                        ' Write Markers
                        If isBaseSize Then clsDXF.WriteMarkers(clsPZO)

                        ' Write AnnotationText
                        If isBaseSize Then clsDXF.WriteAnnotationText(clsPZO)

                        ' Counts written blocks, not pieces. After the loops, wPieceIndex - 1 is
                        ' the number of blocks that InsertEntities references.
                        wPieceIndex = wPieceIndex + 1

                        ' End Block
                        clsDXF.EndBlock()

                        ' Advance progress bar
                        AdvanceProgressBar(prgBar)

                    End If

                Next
            Next

            ' End block definitions, write empty Entities section
            clsDXF.EndSection()

            ' Write symbols
            clsDXF.InsertEntities(wPieceIndex - 1)

            ' Write ID Section
            clsDXF.WriteStyleSystemText()

            ' Write EOF
            clsDXF.EndSection()

            ' Eof must follow the last EndSection; the stream is closed only after that so the
            ' writer is flushed.
            clsDXF.Eof()

            ' Advance progress bar
            AdvanceProgressBar(prgBar)

            ' Closing the StreamWriter flushes buffered output to disk.
            pStreamDXF.Close()

            clsDXF = Nothing
        End If

        wSizeList = Nothing

    End Sub

    ''' <summary>
    ''' Reads the DXF, resolves a grade rule table and base size, and checks them against each
    ''' other. It then saves each matching block as a separate piece under g_DestinationFolder.
    ''' </summary>
    Private Sub Import(ByRef prgBar As ProgressBar)
        Dim RuleTableFileName As String = String.Empty
        Dim baseSize As String = String.Empty
        Dim wStyleUnits As String = String.Empty
        Dim lngBaseSizeIndex As Integer
        Dim sngUnitsConv As Single
        Dim colBlock As Collection
        Dim clsBlock As clsBlock

        Dim clsDXF As clsDXF_imp
        Dim wSzList() As String
        Dim pDXFStream As StreamReader = Nothing

        ' OpenSourceFileName has already shown a message if this is Nothing.
        pDXFStream = OpenSourceFileName(m_DXFFileName)
        If pDXFStream Is Nothing Then Exit Sub

        ' Two steps: one after the DXF is parsed and one after a rule table is loaded. The maximum
        ' is reset later for block processing.
        prgBar.Maximum = 2
        prgBar.Value = 0
        System.Windows.Forms.Application.DoEvents()

        ' Initialize the importer
        clsDXF = New clsDXF_imp

        ' Read DXF file data into the different classes
        Try
            ' When ReadFile returns False nothing further is done. Finally still closes the
            ' reader.
            If clsDXF.ReadFile(pDXFStream) Then
                ' Advance progress bar
                AdvanceProgressBar(prgBar)

                ' Lookup order for the rule table: first the name stored in the DXF, as
                ' "<name>.rul" in the DXF's own folder, then the GRADERULETABLE path from the
                ' command file. For example, a DXF in folder D naming table R1 tries D\R1.rul
                ' first.
                Dim ruleTableName As String = clsDXF.GetStyleSystemTextItem("Grade Rule Table")
                If ruleTableName Is String.Empty Then
                    RuleTableFileName = m_StyleSystemText.GradeRuleTable
                    If RuleTableFileName IsNot String.Empty Then
                        If IO.File.Exists(RuleTableFileName) Then
                            m_ruleTableFile = New clsRUL_imp(RuleTableFileName)
                            ' Advance progress bar
                            AdvanceProgressBar(prgBar)
                        End If
                    End If
                Else
                    ' Compose rule table file name. It should be in the same folder as the DXF file
                    RuleTableFileName = IO.Path.GetDirectoryName(m_DXFFileName) & IO.Path.DirectorySeparatorChar & ruleTableName & ".rul"
                    If IO.File.Exists(RuleTableFileName) Then
                        m_ruleTableFile = New clsRUL_imp(RuleTableFileName)
                        ' Advance progress bar
                        AdvanceProgressBar(prgBar)
                    Else
                        ' In some cases, the grade rule table name can include full path.
                        RuleTableFileName = m_StyleSystemText.GradeRuleTable
                        If RuleTableFileName IsNot String.Empty Then
                            If IO.File.Exists(RuleTableFileName) Then
                                m_ruleTableFile = New clsRUL_imp(RuleTableFileName)
                                ' Advance progress bar
                                AdvanceProgressBar(prgBar)
                            End If
                        End If
                    End If
                End If

                ' Get baseSize from DXF
                baseSize = clsDXF.GetStyleSystemTextItem("Sample Size")

                ' If SampleSize is empty, dig into the file for blocks created by other applications (Open Pattern Management for example)
                If baseSize.Length = 0 Then
                    ' Empty key and value return every block. The first block carrying a Size item
                    ' is offered as the base size.
                    colBlock = clsDXF.GetBlockCollection("", "")
                    For Each clsBlock In colBlock
                        ' Get baseSize from block
                        Dim currentSize As String = String.Empty
                        currentSize = clsBlock.GetPieceSystemTextItem("Size")
                        ' We Have size, Ask to use it
                        If currentSize <> String.Empty Then
                            ' Yes adopts that size. No aborts the whole import through the
                            ' exception, which is caught below.
                            If MsgBox(GetLocalizedResourceString("msg0007") & vbCrLf & GetLocalizedResourceString("msg0008") & currentSize & ")?", MsgBoxStyle.YesNo Or MsgBoxStyle.Exclamation Or MsgBoxStyle.DefaultButton1 Or _
                                       MsgBoxStyle.Question, My.Application.Info.AssemblyName) = MsgBoxResult.Yes Then
                                baseSize = currentSize
                                Exit For
                            Else
                                Throw New clsCustomExceptions(GetLocalizedResourceString("msg0009"))
                            End If
                        End If
                    Next

                    colBlock = Nothing

                    ' Reached when no block had a Size item at all.
                    If baseSize.Length = 0 Then
                        Throw New clsCustomExceptions(GetLocalizedResourceString("msg0009"))
                    End If
                End If

                ' Get size list from Rule Table, never from .PZO, as .PZO includes the sizes selected for that particular production order
                If m_ruleTableFile Is Nothing Then
                    ' Use m_Sizes: Built during the configuration fase from user input
                    wSzList = Split(m_Sizes, ";", , CompareMethod.Text)
                Else
                    ' With a rule table, its size list replaces the command file's list.
                    wSzList = m_ruleTableFile.GetSizeList()

                    ' Add a consistency check for BaseSize. BaseSize stored in the .DXF must be equal to baseSize stored in the grade rule table 
                    Dim ruleTableBaseSize As String = m_ruleTableFile.GetBaseSize()
                    If ruleTableBaseSize.Length = 0 Then
                        Throw New clsCustomExceptions(GetLocalizedResourceString("msg0010"))
                    End If

                    ' CompareTo is non-zero whenever the two differ, including by case. That
                    ' converts to True, so any mismatch aborts.
                    If ruleTableBaseSize.CompareTo(baseSize) Then
                        Throw New clsCustomExceptions(GetLocalizedResourceString("msg0011"))
                    End If
                End If

                ' Make sure m_Sizes is up to date
                m_Sizes = JoinList(wSzList, ";")

                ' Get the baseSizeindex. 
                lngBaseSizeIndex = StringArrayIndexOf(wSzList, baseSize, True, 0)

                ' If we have not found the index, then the grading rule included on the .rul file is invalid 
                If lngBaseSizeIndex < 0 Or lngBaseSizeIndex > wSzList.GetUpperBound(0) Then
                    Throw New clsCustomExceptions(GetLocalizedResourceString("msg0012"))
                End If

                ' "Metric" gives a factor of 1 and "English" gives the reciprocal of the factor
                ' LoadXmlData uses for non-metric export. Any other value leaves g_unitsConv as it
                ' was.
                wStyleUnits = clsDXF.GetStyleSystemTextItem("Units")
                If wStyleUnits Is String.Empty Then
                    g_unitsConv = 1
                Else
                    If wStyleUnits.Trim().ToUpper() = "METRIC" Then
                        g_unitsConv = 1
                    ElseIf wStyleUnits.Trim().ToUpper() = "ENGLISH" Then
                        g_unitsConv = 1 / 0.03937008
                    End If
                End If

                Dim clsBlockCol As Collection
                ' Blocks whose Size item matches the base size; only these are saved.
                clsBlockCol = clsDXF.GetBlockCollection("Size", baseSize)

                ' If nothing matched but the file has blocks, the user may choose to save all
                ' blocks instead.
                If clsBlockCol.Count = 0 Then
                    ' OpenPatternManagement compatibility. Opens converted files
                    Dim allBlocksCol As Collection = clsDXF.GetBlockCollection("", "")
                    If allBlocksCol.Count > 0 Then
                        If MsgBox(GetLocalizedResourceString("msg0013") + vbCrLf + GetLocalizedResourceString("msg0014"), MsgBoxStyle.YesNo Or MsgBoxStyle.Exclamation Or MsgBoxStyle.DefaultButton1 Or _
                                       MsgBoxStyle.Question, My.Application.Info.AssemblyName) = MsgBoxResult.Yes Then
                            clsBlockCol = allBlocksCol
                        End If
                    End If

                End If

                ' Start Block processing 
                prgBar.Maximum = clsBlockCol.Count
                prgBar.Value = 0
                System.Windows.Forms.Application.DoEvents()

                For Each clsBlock In clsBlockCol
                    With clsBlock
                        ' Every block gets the same base index, size list and unit factor before
                        ' Save writes it.
                        .BaseSizeIndex = lngBaseSizeIndex
                        .SizeList = m_Sizes
                        .SetUnits(g_unitsConv)

                        ' IDs are consecutive, starting at the command file's STARTID. g_StartID
                        ' is left one past the last ID used.
                        .Save(g_DestinationFolder, m_ruleTableFile, g_StartID.ToString)

                        g_StartID += 1
                    End With

                    ' Advance progress bar
                    AdvanceProgressBar(prgBar)

                Next
                clsBlockCol = Nothing
            End If

            Exit Sub
        Catch ex As Exception
            MsgBox(GetLocalizedResourceString("msg0015") & vbCrLf & ex.Message & GetLocalizedResourceString("msg0006") & ex.Source, MsgBoxStyle.Exclamation, My.Application.Info.AssemblyName)
        Finally
            wSzList = Nothing
            ' Runs on success, on the early Exit Sub and after any caught exception.
            pDXFStream.Close()
            clsDXF = Nothing

        End Try
    End Sub

    ''' <summary>
    ''' Loads and parses the command file. For export it also stamps the style header with the size
    ''' list, creation date and time, author and standard version. Returns False after showing a
    ''' message on any failure.
    ''' </summary>
    Private Function LoadCommandFile(ByVal cmdFileName As String) As Boolean
        Dim xmlDoc As New XmlDocument()

        Try
            xmlDoc.Load(cmdFileName)
            ' XmlDocument is itself an XmlNode, so the recursive walk starts at the document root.
            If Not LoadXmlData(xmlDoc) Then Return False

            If g_Action = DXF_Action.Export Then
                m_StyleSystemText.SizeList = Split(m_Sizes, ";", , CompareMethod.Text)
                ' Day-month-year with two-digit day and month.
                m_StyleSystemText.CreationDate = Format(Date.Today, "dd-MM-yyyy")
                ' The hour is not padded but the minute is: nine o'clock and five minutes gives
                ' "9:05".
                m_StyleSystemText.CreationTime = System.DateTime.Now.Hour.ToString & ":" & Format(System.DateTime.Now.Minute, "00")
                ' Three fields joined by semicolons: company name, assembly name and major version
                ' number.
                m_StyleSystemText.Author = My.Application.Info.CompanyName & ";" & My.Application.Info.AssemblyName & ";" & My.Application.Info.Version.Major.ToString
                m_StyleSystemText.StandardVersion = "D 6673-04"
            End If

            Return True
        Catch ex As Exception
            MsgBox(GetLocalizedResourceString("msg0016") & cmdFileName & vbCrLf & ex.Message & GetLocalizedResourceString("msg0006") & ex.Source, MsgBoxStyle.Exclamation, My.Application.Info.AssemblyName)
            Return False
        Finally
            xmlDoc = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Pre-order recursive walk. Element nodes named PIECE create a new piece, and text nodes are
    ''' dispatched on their parent element's name. Piece fields therefore always go to the last
    ''' piece created, which relies on each field appearing inside its Piece element.
    ''' </summary>
    Private Function LoadXmlData(ByVal currentNode As XmlNode) As Boolean
        Dim name As String = String.Empty
        Dim clsPZO As clsPZO = Nothing

        Try
            Select Case currentNode.NodeType
                Case XmlNodeType.Element
                    ' Element names are upper-cased, so matching is case-insensitive here. The
                    ' Piece test under FILENAME is not.
                    name = currentNode.Name.ToUpper
                    Select Case name
                        ' Ignore certain nodes
                        Case "PIECES", "STYLESYSTEMTEXT"
                        Case "PIECE"
                            clsPZO = New clsPZO
                            ' Appended before any of its fields are read. The field text nodes
                            ' that follow fill this instance.
                            m_colPZO.Add(clsPZO)
                            clsPZO = Nothing
                    End Select
                Case XmlNodeType.Text
                    name = currentNode.ParentNode.Name.ToUpper
                    Select Case name
                        Case "ACTION"
                            ' Only "Import" (any case) selects import; any other text selects
                            ' export.
                            If String.Compare(currentNode.Value, "Import", True) = 0 Then
                                g_Action = DXF_Action.Import
                            Else
                                g_Action = DXF_Action.Export
                            End If
                        Case "FILENAME"
                            ' Case-sensitive check of the grandparent element. Only FILENAME
                            ' inside an element named exactly "Piece" is a piece file; any other
                            ' FILENAME sets the DXF path.
                            If String.Compare(currentNode.ParentNode.ParentNode.Name, "Piece") = 0 Then
                                clsPZO = m_colPZO(m_colPZO.Count)
                                clsPZO.OriginalFileName = currentNode.Value
                                If StgIsStorageFile(clsPZO.OriginalFileName) Then
                                    ' Probably saved by ScanWorX, cannot be read with this program
                                    MsgBox(String.Format(GetLocalizedResourceString("msg0017"), clsPZO.OriginalFileName), MsgBoxStyle.Exclamation, My.Application.Info.AssemblyName)
                                    ' Removes the piece just added, so it is never exported.
                                    m_colPZO.Remove(m_colPZO.Count)
                                End If
                                clsPZO = Nothing
                            Else
                                m_DXFFileName = currentNode.Value
                            End If
                        Case "STARTID"
                            ' CInt throws on non-numeric text; the Catch below then reports it.
                            g_StartID = CInt(currentNode.Value)

                        Case "DESTINATIONPATH"
                            g_DestinationFolder = currentNode.Value

                        Case "STYLENAME"
                            m_StyleSystemText.StyleName = currentNode.Value

                        Case "SAMPLESIZE"
                            m_StyleSystemText.SampleSize = currentNode.Value

                        Case "GRADERULETABLE"
                            m_StyleSystemText.GradeRuleTable = currentNode.Value

                        Case "UNITS"
                            ' Case-sensitive: only "Metric" gives 1; anything else gives the other
                            ' factor. The raw text is also kept for the style header.
                            If String.Compare(currentNode.Value, "Metric") = 0 Then
                                g_unitsConv = 1
                            Else
                                g_unitsConv = 0.03937008
                            End If
                            m_StyleSystemText.Units = currentNode.Value

                        Case "SIZES"
                            ' Strip from the Sizes string the last delimiter, as it will be otherwise considered a
                            ' part of the size itself
                            If currentNode.Value(currentNode.Value.Length - 1) = ";" Then
                                m_Sizes = currentNode.Value.Substring(0, currentNode.Value.Length - 1)
                            Else
                                m_Sizes = currentNode.Value
                            End If

                        Case "GRADINGS"
                            m_gradings = currentNode.Value

                        Case "PIECENAME"
                            clsPZO = m_colPZO(m_colPZO.Count)
                            clsPZO.PieceName = currentNode.Value
                            clsPZO = Nothing

                        Case "QUANTITY"
                            clsPZO = m_colPZO(m_colPZO.Count)
                            clsPZO.Quantity = currentNode.Value
                            clsPZO = Nothing

                        Case "ROTATION"
                            clsPZO = m_colPZO(m_colPZO.Count)
                            clsPZO.Rotation = currentNode.Value
                            clsPZO = Nothing

                        Case "FLIP"
                            clsPZO = m_colPZO(m_colPZO.Count)
                            clsPZO.Flip = currentNode.Value
                            clsPZO = Nothing

                        Case "TILT"
                            clsPZO = m_colPZO(m_colPZO.Count)
                            clsPZO.Tilt = currentNode.Value
                            clsPZO = Nothing

                        Case "FOLD"
                            clsPZO = m_colPZO(m_colPZO.Count)
                            clsPZO.Fold = currentNode.Value
                            clsPZO = Nothing

                        Case "ANNOTATIONTEXT"
                            clsPZO = m_colPZO(m_colPZO.Count)
                            clsPZO.AnnotationText = currentNode.Value
                            clsPZO = Nothing

                        Case "CATEGORY"
                            clsPZO = m_colPZO(m_colPZO.Count)
                            clsPZO.Category = currentNode.Value
                            clsPZO = Nothing

                    End Select
            End Select

            ' recursively process all children
            If Not currentNode Is Nothing And currentNode.HasChildNodes Then
                For Each childNode As XmlNode In currentNode.ChildNodes
                    LoadXmlData(childNode)
                Next
            End If
            Return True
        Catch ex As Exception
            ' Returns False, which LoadCommandFile checks only for the root call.
            MsgBox(GetLocalizedResourceString("msg0018") & vbCrLf & ex.Message & GetLocalizedResourceString("msg0006") & ex.Source, MsgBoxStyle.Exclamation, My.Application.Info.AssemblyName)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Asks before overwriting an existing file. Declining returns Nothing; accepting deletes the
    ''' old file first.
    ''' </summary>
    Private Function OpenDestinationFileName(ByVal fileName As String) As StreamWriter
        Dim fileStream As StreamWriter = Nothing

        Try
            If IO.File.Exists(fileName) Then
                If MsgBox(GetLocalizedResourceString("msg0019") & fileName & GetLocalizedResourceString("msg0020") & vbCrLf & GetLocalizedResourceString("msg0021"), MsgBoxStyle.YesNo, My.Application.Info.AssemblyName) = MsgBoxResult.No Then
                    Exit Function
                Else
                    File.Delete(fileName)
                End If
            End If
            fileStream = New StreamWriter(File.OpenWrite(fileName))

        Catch ex As Exception
            MsgBox(GetLocalizedResourceString("msg0023") & fileName & vbCrLf & ex.Message & GetLocalizedResourceString("msg0006") & ex.Source, MsgBoxStyle.Exclamation, My.Application.Info.AssemblyName)
            fileStream = Nothing
        Finally
            ' Assigning the result in Finally makes every path return fileStream, including the
            ' early Exit Function, where it is Nothing.
            OpenDestinationFileName = fileStream
        End Try

    End Function

    ''' <summary>
    ''' Returns Nothing after showing a message when the file is missing or cannot be opened.
    ''' </summary>
    Friend Function OpenSourceFileName(ByVal fileName As String) As StreamReader
        Dim fileStream As StreamReader = Nothing

        Try
            If Not IO.File.Exists(fileName) Then
                MsgBox(GetLocalizedResourceString("msg0019") & fileName & GetLocalizedResourceString("msg0004"), MsgBoxStyle.Exclamation)
                Exit Function
            End If
            fileStream = New StreamReader(fileName)

        Catch ex As Exception
            MsgBox(GetLocalizedResourceString("msg0024") & fileName & vbCrLf & ex.Message & GetLocalizedResourceString("msg0006") & ex.Source, MsgBoxStyle.Exclamation, My.Application.Info.AssemblyName)
            fileStream = Nothing
        Finally
            OpenSourceFileName = fileStream
        End Try

    End Function

    ''' <summary>
    ''' Any exception is swallowed. Setting Value above Maximum throws ArgumentOutOfRangeException,
    ''' so extra steps are simply ignored.
    ''' </summary>
    Private Sub AdvanceProgressBar(ByVal prgBar As ProgressBar)
        Try
            prgBar.Value += 1
            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Appends the delimiter after every item and then strips the last one. For example {"S","M"}
    ''' gives "S;M;" and then "S;M"; an empty array gives an empty string.
    ''' </summary>
    Private Function JoinList(ByVal list As String(), ByVal delimiter As String) As String
        Dim joined As String = String.Empty
        For i As Integer = 0 To list.GetUpperBound(0)
            joined &= list(i)
            joined &= delimiter
        Next

        ' Strip from the Sizes string the last delimiter, as it will be otherwise considered a part of the size itself
        If joined IsNot Nothing AndAlso joined.Length > 0 AndAlso joined(joined.Length - 1) = delimiter Then
            joined = joined.Substring(0, joined.Length - 1)
        End If

        Return joined
    End Function

    ''' <summary>
    ''' With wholeWord, elements are compared for case-insensitive equality; otherwise a
    ''' case-insensitive substring match is used. Returns the first index at or after startIndex, or
    ''' -1 when nothing matches or any element comparison throws.
    ''' </summary>
    Friend Function StringArrayIndexOf(ByVal array As Array, ByVal value As String, Optional ByVal wholeWord As Boolean = True, Optional ByVal startIndex As Integer = 0) As Integer

        Try
            For i As Integer = startIndex To array.GetUpperBound(0)
                If wholeWord Then
                    If String.Compare(array(i), value, True) = 0 Then
                        Return i
                    End If
                Else
                    If array(i).IndexOf(value, StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                        Return i
                    End If
                End If
            Next
            'Not found
            Return -1
        Catch
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' True when array holds value, as its element type compares for equality.
    ''' </summary>
    Friend Function ArrayContains(Of T)(ByVal array As T(), ByVal value As T) As Boolean
        Return System.Array.IndexOf(array, value) >= 0
    End Function

    ''' <summary>
    ''' Makes piece names unique ignoring case by suffixing later duplicates with 1, 2, and so on.
    ''' For example "A","A","A" becomes "A","A1","A2": the first pass renames both copies, and "A1"
    ''' and "A2" no longer match.
    ''' </summary>
    Private Sub SetUniquePieceName()
        Dim wSameNameCount As Integer
        Dim clsPZO2 As clsPZO
        For wPieceIndex As Integer = 1 To m_colPZO.Count
            Dim clsPZO1 As clsPZO = m_colPZO(wPieceIndex)
            wSameNameCount = 1

            For wPieceIndex2 As Integer = wPieceIndex + 1 To m_colPZO.Count
                clsPZO2 = m_colPZO(wPieceIndex2)
                If String.Compare(clsPZO1.PieceName, clsPZO2.PieceName, True) = 0 Then
                    clsPZO2.PieceName = clsPZO2.PieceName & (wSameNameCount).ToString
                    wSameNameCount += 1
                End If
            Next
        Next

    End Sub

    Friend Function FmtSngValue(ByVal value As Single, ByVal decimalPlaces As Int16) As String
        ' Fixed-point text with the given number of decimals, with commas turned into dots so the
        ' output never depends on culture. For example 1.5 with 2 decimals in a comma culture
        ' gives "1,50" and then "1.50".
        FmtSngValue = String.Format("{0:F" & decimalPlaces.ToString & "}", value).Replace(",", ".")

    End Function

    ''' <summary>
    ''' Each axis must differ by strictly less than GLOBAL_TOLERANCE, so the tolerance zone is a
    ''' square, not a circle.
    ''' </summary>
    Friend Function PointsAreCoincident(ByVal x1 As Single, ByVal y1 As Single, ByVal x2 As Single, ByVal y2 As Single) As Boolean
        ' Coincident with the fixed tolerance GLOBAL_TOLERANCE
        PointsAreCoincident = (x1 < (x2 + GLOBAL_TOLERANCE)) And (x1 > (x2 - GLOBAL_TOLERANCE)) And (y1 < (y2 + GLOBAL_TOLERANCE)) And _
        (y1 > (y2 - GLOBAL_TOLERANCE))
    End Function

    Friend Function GetNumberDecimalSeparator() As String
        ' Read from the current thread's culture at startup and stored in
        ' g_NumberDecimalSeparator.
        Dim location As System.Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Dim nfi As Globalization.NumberFormatInfo = location.NumberFormat
        Return nfi.NumberDecimalSeparator
    End Function

    ''' <summary>
    ''' Looks the id up in the DXF_ASTM.DXF_ASTMResource resources for culture g_ci, creating a new
    ''' ResourceManager on every call.
    ''' </summary>
    Friend Function GetLocalizedResourceString(ByVal _id As String) As String
        Dim resourceString As String = String.Empty

        Try
            Dim rm As New ResourceManager("DXF_ASTM.DXF_ASTMResource", System.Reflection.Assembly.GetExecutingAssembly())
            resourceString = rm.GetString(_id, g_ci)
        Catch ex As Exception

        Finally
            ' If construction or lookup throws, the empty string is returned. An unknown id makes
            ' GetString return Nothing instead.
            GetLocalizedResourceString = resourceString

        End Try

    End Function

End Module
