Imports System.IO

Public Class clsRUL_exp

    Private Const MAX_LINE_LENGTH As Integer = 80
    Private Const SEP_CHAR As String = " "
    Private Const TYPE As String = "DELTA"

    Private m_streamWriter As StreamWriter = Nothing
    Private m_ruleTableHeader As modGlobalDeclarations.RuleTableHeader
    Private m_ruleIndex As Integer = 0


    ''' <summary>
    ''' Setting the header opens the destination file and writes the header lines, so it must be set
    ''' before any InsertRule call. If the user declines the overwrite or the open fails, the writer
    ''' stays Nothing.
    ''' </summary>
    Friend Property RuleTableHeader As Object
        Get
            Return Me.m_ruleTableHeader
        End Get
        Set(value As Object)
            Me.m_ruleTableHeader = value
            Me.m_streamWriter = OpenDestinationFileName(Me.m_ruleTableHeader.GradeRuleTable)
            If Me.m_streamWriter IsNot Nothing Then Call WriteHeader()
        End Set
    End Property

    ''' <summary>
    ''' Writes the closing END and closes the file. Errors are ignored, including the case where no
    ''' file was opened.
    ''' </summary>
    Friend Sub Eof()
        Try
            Me.m_streamWriter.WriteLine("END")
            Me.m_streamWriter.Close()
        Catch ex As Exception

        End Try
    End Sub

    Private Function OpenDestinationFileName(ByVal fileName As String) As StreamWriter
        Dim objWriter As StreamWriter = Nothing
        Try
            If File.Exists(fileName) Then
                If MsgBox(GetLocalizedResourceString("msg0019") & _
                                     fileName & _
                                     GetLocalizedResourceString("msg0020") & _
                                     vbCrLf & _
                                     GetLocalizedResourceString("msg0021"), MsgBoxStyle.YesNo, My.Application.Info.AssemblyName) = MsgBoxResult.No Then
                    Return Nothing
                Else
                    ' The old file is deleted because File.OpenWrite does not truncate, so a
                    ' shorter output would otherwise leave the old trailing bytes in place.
                    File.Delete(fileName)
                End If
            End If
            objWriter = New StreamWriter(File.OpenWrite(fileName))
        Catch Ex As Exception
            MsgBox(GetLocalizedResourceString("msg0023") & _
                                 fileName & vbCrLf & Ex.Message & GetLocalizedResourceString("msg0006") & Ex.Source, MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, My.Application.Info.AssemblyName)
        Finally
            OpenDestinationFileName = objWriter
        End Try

    End Function
    Private Sub WriteHeader()
        WriteLine("ASTM/D13Proposal 1 Version: " & Me.m_ruleTableHeader.StandardVersion)
        WriteLine("AUTHOR: " & Me.m_ruleTableHeader.Author)
        WriteLine("CREATION DATE: " & Me.m_ruleTableHeader.CreationDate)
        WriteLine("CREATION TIME: " & Me.m_ruleTableHeader.CreationTime)
        WriteLine("UNITS: " & Me.m_ruleTableHeader.Units)
        WriteLine("GRADE RULE TABLE: " & IO.Path.GetFileNameWithoutExtension(Me.m_ruleTableHeader.GradeRuleTable))
        WriteLine("NUMBER OF SIZES: " & Me.m_ruleTableHeader.NumberOfSizes.ToString)
        WriteLine("SIZE LIST: " & Join(Me.m_ruleTableHeader.SizeList, " "))
        WriteLine("SAMPLE SIZE: " & Me.m_ruleTableHeader.SampleSize)
    End Sub

    ''' <summary>
    ''' Splits lines longer than 80 characters at a space. Each piece written is at most 80
    ''' characters, and when there is no space in reach the cut falls at 80.
    ''' </summary>
    Private Sub WriteLine(ByVal line As String)
        Do While line.Length > MAX_LINE_LENGTH
            Dim offset As Integer = Math.Min(MAX_LINE_LENGTH + 1, line.Length - 1)
            ' offset counts from 1: the piece is the offset - 1 characters before the space, which
            ' starts the next piece. A space in front of the line is no place to split.
            Do
                If line(offset - 1) = SEP_CHAR Then
                    Exit Do
                End If
                offset -= 1
            Loop Until offset < 2
            If offset < 2 Then offset = MAX_LINE_LENGTH + 1
            Dim l As String = Left(line, offset - 1)
            Me.m_streamWriter.WriteLine(l)
            line = Right(line, line.Length - (offset - 1))
        Loop
        Me.m_streamWriter.WriteLine(line)
    End Sub

    ''' <summary>
    ''' Writes one RULE record and returns its 1-based number. On any failure it returns -1; by then
    ''' the RULE line may already be written, and the counter is not advanced.
    ''' </summary>
    Friend Function InsertRule(ByVal vectors() As Drawing.PointF, ByVal baseIndex As Integer) As Integer
        Dim res As Integer = -1
        Dim revectors() As Drawing.PointF
        Dim p, P0 As Drawing.PointF
        Dim l As String = String.Empty
        Dim n As String = String.Empty
        Dim basePtIndex As Integer
        Dim fromJ As Integer
        Dim toJ As Integer
        Dim rec() As Drawing.PointF
        Try
            n = "RULE: " & TYPE
            l = (Me.m_ruleIndex + 1).ToString
            n &= " " & l
            WriteLine(n)

            'Indice della taglia "sample" (dove in mppalità il pezzo interseca l'asse X)
            basePtIndex = StringArrayIndexOf(Me.m_ruleTableHeader.SizeList _
                                           , Me.m_ruleTableHeader.SampleSize _
                                           , True _
                                           , 0)
            ' determino il range dei vettori presienti nel record di tracciato
            fromJ = baseIndex - basePtIndex
            ' vectors is a global record in which baseIndex points at the sample size. The slice
            ' takes NumberOfSizes entries starting basePtIndex entries before it. For example,
            ' baseIndex 7, sample at position 2 and 5 sizes copy entries 5 to 9.
            toJ = Me.m_ruleTableHeader.NumberOfSizes - 1 + fromJ
            ' redimensiono l'array
            ReDim rec(toJ - fromJ)
            ' copio il sottoinsieme dal record globale al record del singolo tracciato
            Array.ConstrainedCopy(vectors, fromJ, rec, 0, toJ - fromJ + 1)
            ' dimensiono ed assegno i valori ai vettori rivoltati rispetto al baseSize
            ReDim revectors(basePtIndex - 1)
            n = String.Empty
            ' rec(j) is the step from size j to size j+1, so the last entry of rec is never read
            ' (the loop reaches the last size only when it is the sample) and exactly
            ' NumberOfSizes values are written: negated cumulative steps below the sample, zero at
            ' the sample, and running sums above it. For example, sizes S M L XL
            ' with sample M and steps (0.5,0.2), (0.5,0.3), (0.6,0.3) give (-0.50,-0.20) (0,0)
            ' (0.50,0.30) (1.10,0.60).
            For j As Integer = 0 To Me.m_ruleTableHeader.NumberOfSizes - 1

                If j < basePtIndex Then
                    ' setto i valori
                    revectors(j).X = rec(j).X * -1
                    revectors(j).Y = rec(j).Y * -1
                Else
                    If j = basePtIndex Then
                        ' scrivo i valori del vettore di traslazione del Sample size (0,0)
                        For i As Integer = 0 To revectors.GetUpperBound(0)
                            p.X = 0 : p.Y = 0
                            For x As Integer = revectors.GetUpperBound(0) To i Step -1
                                p.X += revectors(x).X
                                p.Y += revectors(x).Y
                            Next
                            n &= CustomFormat(p)
                        Next
                        ' Uses the same field widths as CustomFormat, 10 and 9 characters.
                        n &= "      0.00,     0.00"
                        P0.X = 0 : P0.Y = 0
                    End If
                    If j = Me.m_ruleTableHeader.NumberOfSizes - 1 Then Exit For
                    p.X = rec(j).X + P0.X
                    P0.X = p.X
                    p.Y = rec(j).Y + P0.Y
                    P0.Y = p.Y
                    n &= CustomFormat(p)
                End If
            Next
            ' All values go on one logical line, and WriteLine wraps it.
            WriteLine(n)
            ' Aggiorno il contatore delle regole
            Me.m_ruleIndex += 1
            'restituisco 
            res = Me.m_ruleIndex
        Catch ex As Exception
            ' non gestito
        Finally
            InsertRule = res
        End Try
    End Function

    ''' <summary>
    ''' Writes X right-aligned in 10 characters, a comma, then Y right-aligned in 9. A value too
    ''' long for its field is written as 0.00.
    ''' </summary>
    Private Function CustomFormat(ByVal p As Drawing.PointF) As String
        Dim res As String = String.Empty
        Dim n As Integer
        Dim s As String
        s = FmtSngValue(p.X, 2)
        ' A comma decimal separator becomes a point so it cannot be confused with the comma
        ' between X and Y.
        s = s.Replace(",", ".")
        n = 10 - Len(s)
        If n < 0 Then
            s = "0.00"
        End If
        res &= s.PadLeft(10) & ","
        s = FmtSngValue(p.Y, 2)
        s = s.Replace(",", ".")
        n = 9 - Len(s)
        If n < 0 Then
            s = "0.00"
        End If
        res &= s.PadLeft(9)
        Return res
    End Function

End Class
