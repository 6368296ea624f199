' Reads a grade rule table in the ASTM/D13 text layout and turns it into a binary stream of
' per-size growth steps. The constructor runs the import in a fixed order. ReadFile loads the
' lines into m_file, and FillHeaderStructure reads the keyed header values and records where the
' header ends. FillGrowthsStructure then numbers the rules found after that point and converts
' each one, through GetRule, into one row of m_vectors. GetBuffer serialises a caller-chosen
' subset of rules, finding each with GetRuleIndex, whose positions match the rows of m_vectors
' because both follow file order. Errors in each stage are shown in a message box rather than
' thrown, so the object can end up with its header or vectors only partly filled.
Imports System.Text.RegularExpressions
Imports System.IO

Public Class clsRUL_imp
    ''' <summary>
    ''' Used only to split the SIZE LIST value into size names.
    ''' </summary>
    Private m_separators() As String = {",", " ", vbTab, vbLf, vbCrLf}
    ''' <summary>
    ''' Holds the non-empty trimmed lines up to and including END, with each long RULE: line split
    ''' by ReadFile into a title line and a values line; it stays Nothing if no line was added.
    ''' </summary>
    Private m_file() As String = Nothing ' file contents
    Private m_header As RuleTableHeader ' class instance of the file's header structure
    Private m_rules As PZO_Rules
    Private m_ruleDeltaStartLine As Integer = 0
    ''' <summary>
    ''' Rule-by-size table of steps: rows follow the order of RULE lines in the file, columns follow
    ''' the size list.
    ''' </summary>
    Private m_vectors As PZO_VettoriSviluppo = Nothing
    ''' <summary>
    ''' Factor applied to every step in GetRule, set once by FillHeaderStructure from the UNITS
    ''' value.
    ''' </summary>
    Private m_unitsConv As Single = 1.0!
    Private m_prompt As Integer ' gestisce gli avvisi di errore nella lettura delle regole parametriche,
    ' visualizzando il prompt 0=attivo <>0 = nascosto

    ''' <summary>
    ''' Imports a .rul file
    ''' </summary>
    ''' <param name="fileName">String, absolute path to the file</param>
    ''' <remarks></remarks>
    Friend Sub New(ByVal fileName As String)
        ' opening the specified file
        Dim fs As StreamReader = Nothing
        ' If OpenSourceFileName returns Nothing, no structure is filled.
        fs = modMain.OpenSourceFileName(fileName)
        If fs IsNot Nothing Then
            ' Parsing runs only if the whole file was read. The header must come first because
            ' FillGrowthsStructure needs the size count, size list, sample size, unit factor and
            ' header end line.
            If ReadFile(fs) Then
                FillHeaderStructure()
                FillGrowthsStructure()
            End If
            'chiusura file
            fs.Close()
        End If
        fs = Nothing
    End Sub
    Friend Function GetSizeList() As String()
        Return m_header.SizeList
    End Function
    Friend Function GetBaseSize() As String
        Return m_header.SampleSize
    End Function
    ''' <summary>
    ''' Serialises the requested rules into a byte array, enlarging it with ReDim Preserve before
    ''' each write while FillStart tracks the next free offset. With fullStream a header comes
    ''' first; without it the array starts with the Int32 rule count. Each requested number that
    ''' GetRuleIndex finds gets a 9-byte record and then NumberOfSizes X/Y pairs of Singles. Unknown
    ''' numbers are skipped in every pass, and repeated numbers are written again. For example, 2
    ''' known rules and 3 sizes without the header give 4 + 2*9 + 2*3*8 = 70 bytes.
    ''' </summary>
    Friend Function GetBuffer(ByVal ruleNumbers As List(Of Integer), Optional ByVal fullStream As Boolean = True) As Byte()
        Dim retVal() As Byte = Nothing
        Dim FillStart As Integer
        Dim FillItems As Integer
        Dim TempBuffer() As Byte = Nothing
        FillStart = 0
        FillItems = 0
        If fullStream Then
            Dim mPZO_Version As PZO_Version
            Dim i As Integer

            mPZO_Version.major = 1
            mPZO_Version.minor = 0
            'accodamento parziale
            retVal = GetBufferPointerFromStructure(mPZO_Version)
            ' Writing continues at offset 4, so the version structure is expected to fill exactly
            ' the first four bytes.
            FillStart = 4

            ' Adds six bytes: the two single-byte fields and the Int32 size count.
            ReDim Preserve retVal(retVal.GetUpperBound(0) + 5 + 1)
            retVal(FillStart) = 0 ' valore di unità di misura
            FillStart += 1
            retVal(FillStart) = 0 ' tipo di tabella
            FillStart += 1
            ' BitConverter writes in the machine's byte order, as do all later Int32 and Single
            ' writes.
            TempBuffer = BitConverter.GetBytes(m_header.NumberOfSizes)
            Array.ConstrainedCopy(TempBuffer, 0, retVal, FillStart, TempBuffer.GetUpperBound(0) + 1)
            FillStart += 4
            ' SizeList needs at least NumberOfSizes entries, or the indexing throws.
            For i = 0 To m_header.NumberOfSizes - 1
                ' Text.Encoding.Default follows the machine's code page, so non-ASCII names may
                ' encode differently between machines.
                TempBuffer = Text.Encoding.Default.GetBytes(m_header.SizeList(i))
                ReDim Preserve retVal(retVal.GetUpperBound(0) + 1 + TempBuffer.Length)
                ' Each size name is written as a length byte followed by its text. A name longer
                ' than 255 bytes makes the Byte conversion throw.
                retVal(FillStart) = CType(TempBuffer.Length, Byte)
                FillStart += 1
                Array.ConstrainedCopy(TempBuffer, 0, retVal, FillStart, TempBuffer.GetUpperBound(0) + 1)
                FillStart += TempBuffer.GetUpperBound(0) + 1
            Next
            ' Room for the Int32 rule count, as the other branch makes.
            ReDim Preserve retVal(retVal.GetUpperBound(0) + 4)
        Else
            ' Without the header only the four bytes of the rule count are reserved, and FillStart
            ' stays 0.
            ReDim retVal(3)
        End If
        'end version ..
        ' inserimento numero di gradazioni 
        For Each ruleNumber As Integer In ruleNumbers
            ' The count written first must equal the number of records that follow, so it uses the
            ' same lookup as the two later loops.
            If GetRuleIndex(ruleNumber) <> -1 Then
                FillItems += 1
            End If
        Next
        TempBuffer = BitConverter.GetBytes(FillItems)
        Array.ConstrainedCopy(TempBuffer, 0, retVal, FillStart, TempBuffer.GetUpperBound(0) + 1)
        FillStart += 4
        ' inserimento numero e nome regola e attributi 
        For Each ruleNumber As Integer In ruleNumbers
            Dim indx As Integer = GetRuleIndex(ruleNumber)
            If indx <> -1 Then
                ' Nine bytes per record: the Int32 rule number, a status byte and four property
                ' bytes.
                ReDim Preserve retVal(retVal.GetUpperBound(0) + 4 + 4 + 1)

                ' The requested number is written as given; for a rule stored with a non-positive
                ' number in the file, this is the remapped value from FillGrowthsStructure.
                TempBuffer = BitConverter.GetBytes(ruleNumber)
                Array.ConstrainedCopy(TempBuffer, 0, retVal, FillStart, TempBuffer.GetUpperBound(0) + 1)
                FillStart += 4
                retVal(FillStart) = 0 ' stato gradazione
                FillStart += 1
                retVal(FillStart) = 1 ' prima proprietà della regola (attivo solo una volta)
                FillStart += 1
                retVal(FillStart) = 0 ' seconda proprietà (valore di spazialità usato in turbo per valutare la similarità delle regole)
                FillStart += 1
                retVal(FillStart) = 0 ' terza proprietà riservata
                FillStart += 1
                retVal(FillStart) = 0 ' quarta proprietà riservata
                FillStart += 1
            End If
        Next
        ' inserimento sviluppo
        ReDim Preserve retVal(retVal.GetUpperBound(0) + FillItems * m_header.NumberOfSizes * 8)
        For Each ruleNumber As Integer In ruleNumbers
            Dim indxRule As Integer = GetRuleIndex(ruleNumber)
            If indxRule <> -1 Then
                ' rilascia il vettore di sviluppo (ogni coppia di punti rappresenta un misura assoluta del profilo della testa di chiodo)
                ' restituisce PointF
                Dim x As Single
                Dim y As Single
                For indxTaglia As Integer = 0 To m_header.NumberOfSizes - 1
                    ' Each value is the step from size indxTaglia to the next, as built by GetRule
                    ' and already scaled by m_unitsConv.
                    x = m_vectors.sequenza(indxRule, indxTaglia).X
                    TempBuffer = BitConverter.GetBytes(x)
                    Array.ConstrainedCopy(TempBuffer, 0, retVal, FillStart, TempBuffer.GetUpperBound(0) + 1)
                    FillStart += 4
                    y = m_vectors.sequenza(indxRule, indxTaglia).Y
                    TempBuffer = BitConverter.GetBytes(y)
                    Array.ConstrainedCopy(TempBuffer, 0, retVal, FillStart, TempBuffer.GetUpperBound(0) + 1)
                    FillStart += 4
                Next
            End If
        Next
        Return retVal
    End Function
    ''' <summary>
    ''' Linear search. If a number repeats, the first match wins; -1 means the file has no rule with
    ''' that number.
    ''' </summary>
    Private Function GetRuleIndex(ByVal ruleNumber As Integer) As Integer
        Dim retVal As Integer = -1
        For i As Integer = 0 To m_rules.numero_regole - 1
            If m_rules.attributi_regole(i).numero = ruleNumber Then
                retVal = i
                Exit For
            End If
        Next
        Return retVal
    End Function
    ''' <summary>
    ''' Reads until a line equal to END (ignoring case) or the end of the stream, and keeps the END
    ''' line itself. On an empty stream ReadLine returns Nothing, so Trim throws and the method
    ''' shows the error and returns False.
    ''' </summary>
    Private Function ReadFile(ByVal sr As StreamReader) As Boolean
        Dim line As String = String.Empty
        Try
            Do
                line = sr.ReadLine().Trim()
                Dim rulePositionStart As Integer = line.IndexOf("RULE:", 0, StringComparison.CurrentCultureIgnoreCase)
                If rulePositionStart >= 0 Then
                    Dim words() As String = line.Split(New String() {" ", vbTab, vbLf, vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                    ' A RULE: line with more than three words is split in two: "RULE: DELTA 5 0,0
                    ' 1,1" becomes "RULE: DELTA 5" and "0,0 1,1". This lets GetRule start reading
                    ' values on the line after the title.
                    If words.GetUpperBound(0) > 2 Then
                        AddLine(words(0) & " " & words(1) & " " & words(2))
                        Dim buffer As String = String.Empty
                        For i As Integer = 3 To words.GetUpperBound(0)
                            buffer &= " " & words(i)
                        Next
                        AddLine(buffer.Trim)
                    Else
                        AddLine(line)
                    End If
                Else
                    AddLine(line)
                End If
            Loop Until String.Compare(line, "END", True) = 0 Or sr.EndOfStream
            Return True
        Catch ex As Exception
            MsgBox(GetLocalizedResourceString("msg0025"), MsgBoxStyle.Critical, My.Application.Info.AssemblyName)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Grows the array by one element per line. Empty strings are dropped, so blank file lines
    ''' never reach m_file.
    ''' </summary>
    Private Sub AddLine(ByVal line As String)
        If line <> String.Empty Then
            If m_file Is Nothing Then
                ReDim m_file(0)
            Else
                ReDim Preserve m_file(m_file.GetUpperBound(0) + 1)
            End If
            m_file(m_file.GetUpperBound(0)) = line ' add the line
        End If
    End Sub
    ''' <summary>
    ''' Each key is searched from the start of m_file, and its value is the text after the first
    ''' colon; a missing key leaves its field unset. The first exception, such as a non-numeric
    ''' NUMBER OF SIZES, skips the remaining keys and shows a message.
    ''' </summary>
    Private Sub FillHeaderStructure()
        Dim lineIndex As Integer = -1
        Try
            'STANDARD VERSION
            lineIndex = StringArrayIndexOf(m_file, "ASTM/D13", False, 0)
            If lineIndex >= 0 Then m_header.StandardVersion = GetValue(m_file(lineIndex))
            ' A missing key gives -1, which never exceeds the tracker, so only found keys move it.
            If lineIndex > m_ruleDeltaStartLine Then m_ruleDeltaStartLine = lineIndex
            'AUTHOR
            lineIndex = StringArrayIndexOf(m_file, "AUTHOR", False, 0)
            If lineIndex >= 0 Then m_header.Author = GetValue(m_file(lineIndex))
            If lineIndex > m_ruleDeltaStartLine Then m_ruleDeltaStartLine = lineIndex
            'CREATION DATE
            lineIndex = StringArrayIndexOf(m_file, "CREATION DATE", False, 0)
            If lineIndex >= 0 Then m_header.CreationDate = GetValue(m_file(lineIndex))
            If lineIndex > m_ruleDeltaStartLine Then m_ruleDeltaStartLine = lineIndex
            ' CREATION TIME
            lineIndex = StringArrayIndexOf(m_file, "CREATION TIME", False, 0)
            If lineIndex >= 0 Then m_header.CreationTime = GetValue(m_file(lineIndex))
            If lineIndex > m_ruleDeltaStartLine Then m_ruleDeltaStartLine = lineIndex
            'UNITS
            lineIndex = StringArrayIndexOf(m_file, "UNITS", False, 0)
            If lineIndex >= 0 Then m_header.Units = GetValue(m_file(lineIndex))
            ' ENGLISH units are scaled by 25.4 (inches to millimetres); any other unit, or none,
            ' keeps factor 1.
            If lineIndex >= 0 AndAlso m_header.Units.ToUpper = "ENGLISH" Then m_unitsConv = INCH2MM
            If lineIndex > m_ruleDeltaStartLine Then m_ruleDeltaStartLine = lineIndex
            'GRADE RULE TABLE
            lineIndex = StringArrayIndexOf(m_file, "GRADE RULE TABLE", False, 0)
            If lineIndex >= 0 Then m_header.GradeRuleTable = GetValue(m_file(lineIndex))
            If lineIndex > m_ruleDeltaStartLine Then m_ruleDeltaStartLine = lineIndex
            'SAMPLE SIZE
            lineIndex = StringArrayIndexOf(m_file, "SAMPLE SIZE", False, 0)
            If lineIndex >= 0 Then m_header.SampleSize = GetValue(m_file(lineIndex))
            If lineIndex > m_ruleDeltaStartLine Then m_ruleDeltaStartLine = lineIndex
            'NUMBER OF SIZES
            lineIndex = StringArrayIndexOf(m_file, "NUMBER OF SIZES", False, 0)
            If lineIndex >= 0 Then m_header.NumberOfSizes = CInt(GetValue(m_file(lineIndex)))
            If lineIndex > m_ruleDeltaStartLine Then m_ruleDeltaStartLine = lineIndex
            'SIZE LIST
            lineIndex = StringArrayIndexOf(m_file, "SIZE LIST", False, 0)
            ' Names may be separated by commas, spaces or tabs, and empty entries from runs of
            ' separators are removed.
            If lineIndex >= 0 Then m_header.SizeList = GetValue(m_file(lineIndex)).Split(m_separators, StringSplitOptions.RemoveEmptyEntries)
            If lineIndex > m_ruleDeltaStartLine Then m_ruleDeltaStartLine = lineIndex
        Catch ex As Exception
            MsgBox(GetLocalizedResourceString("msg0026"), MsgBoxStyle.Critical, My.Application.Info.AssemblyName)
        End Try
    End Sub
    ''' <summary>
    ''' Makes two passes over the RULE lines after the header. The first counts them and stores
    ''' their numbers; the second sizes m_vectors.sequenza from that count and fills one row per
    ''' rule from GetRule.
    ''' </summary>
    Private Sub FillGrowthsStructure()
        Dim ruleIndex As Integer = m_ruleDeltaStartLine
        Try
            ' conteggio regole
            Do
                ruleIndex = StringArrayIndexOf(m_file, "RULE", False, ruleIndex + 1)
                If ruleIndex >= 0 Then
                    m_rules.numero_regole += 1
                    ReDim Preserve m_rules.attributi_regole(m_rules.numero_regole - 1)
                    ' Removing DELTA and taking the text after the colon turns "RULE: DELTA 5"
                    ' into "5". CInt throws on non-numeric text, which ends the import at the
                    ' message below.
                    Dim buffer As String = GetValue(m_file(ruleIndex).Replace("DELTA", String.Empty).Trim)
                    Dim newRuleNumber As Integer = CInt(buffer)
                    ' Non-positive numbers are moved above MAX_POSITIVE_RULE_NUMBER by negating
                    ' them: -3 becomes MAX_POSITIVE_RULE_NUMBER + 3, and 0 becomes
                    ' MAX_POSITIVE_RULE_NUMBER itself.
                    If newRuleNumber <= 0 Then
                        newRuleNumber = newRuleNumber * -1 + MAX_POSITIVE_RULE_NUMBER
                        buffer = newRuleNumber.ToString
                    End If
                    m_rules.attributi_regole(m_rules.numero_regole - 1).numero = CInt(buffer)
                End If
            Loop Until ruleIndex = -1
            ' estrazione vettore regole
            ruleIndex = m_ruleDeltaStartLine
            ReDim m_vectors.sequenza(m_rules.numero_regole - 1, m_header.NumberOfSizes - 1)
            Dim regola As Integer = -1
            Dim elem As Integer = 0
            Dim punti() As PointF
            Do
                ruleIndex = StringArrayIndexOf(m_file, "RULE", False, ruleIndex + 1)
                If ruleIndex >= 0 Then
                    regola += 1
                    ' Values start on the line after the title. If GetRule returns Nothing or
                    ' fewer than NumberOfSizes points, the copy throws and the message below ends
                    ' the pass.
                    punti = GetRule(ruleIndex + 1)
                    For elem = 0 To m_header.NumberOfSizes - 1
                        m_vectors.sequenza(regola, elem) = punti(elem)
                    Next
                End If
            Loop Until ruleIndex = -1
        Catch ex As Exception
            MsgBox(GetLocalizedResourceString("msg0027"), MsgBoxStyle.Critical, My.Application.Info.AssemblyName)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the trimmed text after the first colon, or an empty string when the line is empty or
    ''' has no colon; "UNITS: ENGLISH" gives "ENGLISH".
    ''' </summary>
    Private Function GetValue(ByVal line As String) As String
        Dim indx As Integer
        Dim retVal As String = String.Empty
        indx = -1
        If line.Length > 0 Then
            indx = line.IndexOf(":"c, 0)
            If indx >= 0 And line.Length > indx Then
                retVal = line.Substring(indx + 1, line.Length - indx - 1).Trim
            End If
        End If
        Return retVal
    End Function
    ''' <summary>
    ''' Turns one rule's values into forward steps, scaled by m_unitsConv. Entry k holds the change
    ''' from size k to size k+1, the sample size's own value is taken as 0 whatever the file holds,
    ''' and the last entry is 0. Example: sizes S, M, L, sample M, values -0.5,-0.25 0,0 0.5,0.25.
    ''' The upward loop gives entry 1 = (0.5,0.25), the downward loop gives entry 0 = -(-0.5-0) =
    ''' (0.5,0.25), and entry 2 = (0,0).
    ''' </summary>
    Private Function GetRule(ByVal lineIndex As Integer) As PointF()
        Dim retVal As PointF()
        Dim buffer() As String
        Dim sep() As String = {" ", vbTab, vbLf, vbCrLf}
        Dim line As String
        Dim rule() As String
        retVal = Nothing
        buffer = Nothing
        line = String.Empty
        Try
            For i As Integer = lineIndex To m_file.GetUpperBound(0)
                ' Value lines are gathered, joined by spaces, until the next line that contains
                ' RULE or END anywhere, ignoring case.
                If m_file(i).IndexOf("RULE", StringComparison.CurrentCultureIgnoreCase) >= 0 Or m_file(i).IndexOf("END", StringComparison.CurrentCultureIgnoreCase) >= 0 Then Exit For
                If line.Length > 0 Then line &= " "
                line &= m_file(i)
            Next
            ' Collapsing spaces around commas keeps each x,y pair as one token, so "1.5 , 2"
            ' becomes "1.5,2".
            Dim rgxReplace As New Regex("\s*,\s*")
            line = rgxReplace.Replace(line, ",")
            buffer = line.Split(sep, StringSplitOptions.RemoveEmptyEntries)
            If buffer.GetUpperBound(0) <> m_header.SizeList.GetUpperBound(0) Then
                ' Twice as many tokens as sizes means x and y were written without commas, so
                ' pairs are rebuilt: tokens 0.5 0.2 0 0 become 0.5,0.2 and 0,0.
                If (buffer.GetUpperBound(0) + 1) / 2 = m_header.SizeList.GetUpperBound(0) + 1 Then
                    Dim tmp(m_header.SizeList.GetUpperBound(0)) As String
                    For i As Integer = tmp.GetLowerBound(0) To tmp.GetUpperBound(0)
                        tmp(i) = buffer(i * 2) & "," & buffer(i * 2 + 1)
                    Next
                    buffer = tmp
                Else
                    ' Any other count asks whether to continue, unless an earlier Yes already set
                    ' m_prompt. Missing sizes are padded with zero pairs either way, surplus
                    ' tokens are kept, and FillGrowthsStructure copies only NumberOfSizes results.
                    If m_prompt <> 0 OrElse MsgBox(GetLocalizedResourceString("msg0028") & vbCrLf &
                                  GetLocalizedResourceString("msg0029"),
                                  MsgBoxStyle.Critical Or MsgBoxStyle.Question Or MsgBoxStyle.YesNo,
                                  My.Application.Info.AssemblyName) = MsgBoxResult.Yes Then
                        m_prompt = -1
                    End If
                    For i As Integer = buffer.GetUpperBound(0) + 1 To m_header.SizeList.GetUpperBound(0)
                        ReDim Preserve buffer(i)
                        buffer(i) = "0.00,0.00"
                    Next
                End If
            End If
            ' If the sample size is not in the size list, nothing is computed and Nothing is
            ' returned.
            Dim indexBase As Integer = StringArrayIndexOf(m_header.SizeList, m_header.SampleSize, True, 0)
            If indexBase >= 0 Then
                ReDim retVal(buffer.GetUpperBound(0))
                Dim prevX As Single = 0
                Dim prevY As Single = 0
                For i As Integer = indexBase + 1 To buffer.GetUpperBound(0)
                    rule = buffer(i).Split(New Char() {","c})
                    ' The dot is replaced with g_NumberDecimalSeparator because CDbl and CSng
                    ' parse with the current culture.
                    retVal(i - 1).X = m_unitsConv * (CDbl(rule(0).Replace(".", g_NumberDecimalSeparator)) - prevX)
                    prevX = CSng(rule(0).Replace(".", g_NumberDecimalSeparator))
                    retVal(i - 1).Y = m_unitsConv * (CDbl(rule(1).Replace(".", g_NumberDecimalSeparator)) - prevY)
                    prevY = CSng(rule(1).Replace(".", g_NumberDecimalSeparator))
                Next
                ' The upward loop writes only up to the second-last entry, so the largest size
                ' gets a zero step.
                retVal(retVal.GetUpperBound(0)).X = 0
                retVal(retVal.GetUpperBound(0)).Y = 0
                prevX = 0
                prevY = 0
                ' Walking down from the sample, each difference is negated so that it is still the
                ' step towards the next higher size index.
                For i As Integer = indexBase - 1 To buffer.GetLowerBound(0) Step -1
                    rule = buffer(i).Split(New Char() {","c})
                    retVal(i).X = m_unitsConv * (CDbl(rule(0).Replace(".", g_NumberDecimalSeparator)) - prevX) * -1
                    prevX = CSng(rule(0).Replace(".", g_NumberDecimalSeparator))
                    retVal(i).Y = m_unitsConv * (CDbl(rule(1).Replace(".", g_NumberDecimalSeparator)) - prevY) * -1
                    prevY = CSng(rule(1).Replace(".", g_NumberDecimalSeparator))
                Next
            End If
        Catch ex As Exception
            MsgBox(GetLocalizedResourceString("msg0030") & vbCrLf &
                   ex.Message & GetLocalizedResourceString("msg0006") & ex.Source,
                   MsgBoxStyle.Exclamation, My.Application.Info.AssemblyName)
        Finally
            ' Assigning in Finally returns whatever retVal holds, so after an error the caller
            ' gets Nothing or a partly filled array.
            GetRule = retVal
        End Try
    End Function
End Class
