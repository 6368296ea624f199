''' <summary>
''' Parses the first part of a rule-table buffer: an Int16 major and minor version, a name and a
''' comment string, a size list handed to clsSizes, then a counted list of rules, each with an Int32
''' number, a comment and an Int32 type. The read position ends in BufferPointer, where derived
''' classes continue reading past the rules. RuleCount, SizeCount and the rule-number lookup expose
''' the parsed data to them.
''' </summary>
Public Class clsRuleTableBase
    Private m_RuleTable As PZO_RuleTable
    Private m_Sizes As clsSizes
    Private m_bufferOffset As Integer
    Public Property BufferPointer
        Get
            Return m_bufferOffset
        End Get
        Set(value)
            m_bufferOffset = value
        End Set
    End Property
    Protected Friend Function RuleCount() As Integer
        RuleCount = m_RuleTable.regole.numero_regole
    End Function
    Protected Friend Function SizeCount() As Integer
        SizeCount = m_Sizes.SizeCount
    End Function
    ''' <summary>
    ''' Linear search by stored rule number; with duplicate numbers the first index wins, and -1
    ''' means no match.
    ''' </summary>
    Protected Friend Function GetRuleIndexFromRuleNumber(ruleNumber As Integer) As Integer
        Dim i As Integer
        For i = 0 To m_RuleTable.regole.numero_regole - 1
            If m_RuleTable.regole.attributi_regole(i).numero = ruleNumber Then
                Return i
            End If
        Next
        Return -1
    End Function
    Friend Sub New(buff As Byte())
        MyBase.New()
        m_RuleTable = BuildRuleTableStructureFromBuffer(buff)
    End Sub
    Private Function BuildRuleTableStructureFromBuffer(buff As Byte()) As PZO_RuleTable
        Dim l As Integer
        Dim ruleTable As New PZO_RuleTable
        Dim rules As New PZO_Rules
        Dim str_err As String = GetLocalizedResourceString("msg0044") & vbNewLine
        Try
            l = 0
            ' Major
            ruleTable.versione.major = BitConverter.ToInt16(buff, l)
            l = l + 2
            ' Minor
            ruleTable.versione.minor = BitConverter.ToInt16(buff, l)
            l = l + 2
            ' Name
            ruleTable.nome = BuildStringFromBuffer(buff, l)
            ' Comment
            ruleTable.commento = BuildStringFromBuffer(buff, l)
            ' Sizes
            Dim BuffTran As Byte() = New Byte(buff.GetLength(0) - l - 1) {}
            System.Buffer.BlockCopy(buff, l, BuffTran, 0, buff.GetLength(0) - l)
            m_Sizes = New clsSizes(BuffTran, False)
            BuffTran = Nothing
            l += m_Sizes.BufferPointer
            ' Numero regole
            Dim n As Integer = BitConverter.ToInt32(buff, l)
            l += 4
            ' Each rule needs at least 8 bytes for its two Int32 fields, so with 40 bytes left at
            ' most 5 rules are accepted; a negative count is rejected too. A count of 0 gives an
            ' empty rule array.
            If n < 0 OrElse n > (buff.Length - l) \ 8 Then
                Throw New System.IO.InvalidDataException()
            End If
            rules.numero_regole = n
            ' rule definitions
            ReDim rules.attributi_regole(rules.numero_regole - 1)
            For i As Integer = 0 To rules.numero_regole - 1
                ' Rule number
                rules.attributi_regole(i).numero = BitConverter.ToInt32(buff, l)
                l += 4
                ' Rule comment
                rules.attributi_regole(i).commento = BuildStringFromBuffer(buff, l)
                ' Rule type
                rules.attributi_regole(i).tipo = BitConverter.ToInt32(buff, l)
                l += 4
            Next
            ' Marks the first byte after the last rule, where the grade-rule vectors begin.
            BufferPointer = l
            ' Save structure
            ruleTable.regole = rules
            ' Done
        Catch ex As Exception
            MsgBox(str_err & ex.Message & GetLocalizedResourceString("msg0006") & ex.Source, vbCritical, My.Application.Info.AssemblyName)
        Finally
            BuildRuleTableStructureFromBuffer = ruleTable
        End Try
    End Function
End Class
