' Decodes a grid of 4-byte floats from a byte buffer, after the part handled by the base class,
' into a two-dimensional array with one row per rule and one column per size.
Option Strict Off
Option Explicit On


Public Class clsLinearRuleTable : Inherits clsRuleTableBase


    Private Structure PZO_MisureSviluppo
        Public sequenza(,) As Single
    End Structure

    Private misure_sviluppo As PZO_MisureSviluppo


    Public Sub New(ByVal buff() As Byte)
        MyBase.New(buff)
        misure_sviluppo = BuildGradeRuleVectorStructureFromBuffer(buff)
    End Sub


    Private Function BuildGradeRuleVectorStructureFromBuffer(ByVal buff() As Byte) As PZO_MisureSviluppo

        Dim sviluppo As PZO_MisureSviluppo
        Dim returnMsg As String
        Dim buff_pos As Integer
        Dim i, j, num_regole, num_taglie As Integer

        sviluppo = New PZO_MisureSviluppo
        returnMsg = GetLocalizedResourceString("msg0035") & vbNewLine

        Try
            buff_pos = BufferPointer
            num_regole = RuleCount()
            num_taglie = SizeCount()
            ' Values are read row by row from BufferPointer: with 3 rules and 2 sizes, 6 floats
            ' fill (0,0), (0,1), (1,0) and so on, covering 24 bytes.
            ReDim sviluppo.sequenza(num_regole - 1, num_taglie - 1)
            For j = 0 To num_regole - 1
                For i = 0 To num_taglie - 1
                    sviluppo.sequenza(j, i) = BitConverter.ToSingle(buff, buff_pos)
                    buff_pos += 4 'sizeof(float)
                Next i
            Next j
        Catch ex As Exception
            MsgBox(returnMsg & ex.Message & GetLocalizedResourceString("msg0006") & ex.Source, MsgBoxStyle.Critical, My.Application.Info.AssemblyName)
        Finally
            ' This runs in Finally, so after an error, such as a buffer shorter than rules × sizes
            ' × 4 bytes, the partly filled structure is still returned once the message box
            ' closes.
            BuildGradeRuleVectorStructureFromBuffer = sviluppo
        End Try

    End Function
End Class
