' Reads the grade-rule vector block that follows the rule table in a binary buffer and hands out,
' for each rule number, one X/Y offset per size. The base constructor parses the header, sizes and
' rules first and leaves BufferPointer at the byte where this block starts, so it must finish
' before the vectors are read.
Imports System.Drawing

Public Class clsRuleTable
    Inherits clsRuleTableBase

    Private vettori_sviluppo As PZO_VettoriSviluppo
    Public Sub New(buff() As Byte)
        MyBase.New(buff)
        vettori_sviluppo = BuildGradeRuleVectorStructureFromBuffer(buff)
    End Sub
    Private Function BuildGradeRuleVectorStructureFromBuffer(buff As Byte()) As PZO_VettoriSviluppo
        Dim pb_vs As PZO_VettoriSviluppo
        Dim str_err As String = GetLocalizedResourceString("msg0043") & vbNewLine
        ' Init Grade Rule Vector buffer
        pb_vs = New PZO_VettoriSviluppo
        Try
            ' Scan buffer
            Dim i0 As Integer = BufferPointer
            Dim nRules As Integer = RuleCount()
            Dim nSizes As Integer = SizeCount()
            ' Each rule stores one X and one Y Single per size, 8 bytes a pair, rule by rule; with
            ' 3 rules and 4 sizes, 96 bytes must remain after i0. Long arithmetic keeps the
            ' product from overflowing.
            If nRules < 0 OrElse nSizes < 0 OrElse CLng(nRules) * CLng(nSizes) * 8L > CLng(buff.Length) - CLng(i0) Then
                Throw New System.IO.InvalidDataException()
            End If
            ReDim pb_vs.sequenza(nRules - 1, nSizes - 1)
            For i As Integer = 0 To nRules - 1
                For j As Integer = 0 To nSizes - 1
                    pb_vs.sequenza(i, j).X = BitConverter.ToSingle(buff, i0) : i0 += 4
                    pb_vs.sequenza(i, j).Y = BitConverter.ToSingle(buff, i0) : i0 += 4
                Next j
            Next i
            ' Done
        Catch ex As Exception
            MsgBox(str_err & ex.Message & GetLocalizedResourceString("msg0006") & ex.Source, vbCritical, My.Application.Info.AssemblyName)
        Finally
            BuildGradeRuleVectorStructureFromBuffer = pb_vs
        End Try
    End Function
    Friend Function GetRuleVectors(ruleNumber As Integer) As PointF()
        ' Returns a new array filled from the rule's row, so callers can change it without
        ' touching the table; returns Nothing when no rule has that number.
        Dim ri As Integer = GetRuleIndexFromRuleNumber(ruleNumber)
        If ri >= 0 Then
            Dim v(SizeCount() - 1) As PointF
            For i As Integer = 0 To SizeCount() - 1
                v(i) = vettori_sviluppo.sequenza(ri, i)
            Next i
            Return v
        End If
        Return Nothing
    End Function
End Class
