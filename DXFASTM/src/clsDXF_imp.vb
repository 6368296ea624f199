' Loads a text file of code/value line pairs into memory and scans it once until a pair whose
' value is EOF. BLOCK records become blocks, and INSERT and TEXT records inside the ENTITIES
' section become entities and texts. Each record's own Load reads on from the shared memory file,
' so scanning resumes where that record ended. The two lookups then work only on what ReadFile
' collected.
Imports System.IO

Public Class clsDXF_imp

    Private m_mf As New clsMemoryFile
    Private m_blocks As New Collection
    Private m_texts As New Collection
    Private m_entities As New Collection
    Friend Function GetStyleSystemTextItem(ByVal item As String) As String

        For Each t As clsText In m_texts
            ' The match is a case-insensitive substring and the first matching text wins. The
            ' value is whatever follows the first colon anywhere in that text. For example, item
            ' "size" on "Size: M" gives "M". The result is empty when no text has both the item
            ' and a colon.
            Dim posItem As Integer = t.Text.IndexOf(item, 0, StringComparison.CurrentCultureIgnoreCase)
            If posItem <> -1 Then
                Dim posColon As Integer = t.Text.IndexOf(":", 0, StringComparison.CurrentCultureIgnoreCase)
                If posColon <> -1 Then
                    Return t.Text.Substring(posColon + 1).trim
                End If
            End If
        Next

        Return String.Empty
    End Function
    Friend Function ReadFile(ByVal sr As StreamReader) As Boolean
        Try
            'leggo il file e lo porto in m_mf
            If m_mf.ReadFile(sr, "EOF") Then
                ' Rewinds so that scanning starts from the first pair after the whole file was
                ' read in.
                m_mf.Position = 0
                ' leggo le sezioni (cerca le sezioni ENTITIES e poi i BLOCK)
                Dim code As String = "0"
                Dim value As String = "0"
                ' cerco le sezioni
                Do
                    m_mf.GetLineCouple(code, value)
                    If (String.Compare(code, "0", True) = 0 And String.Compare(value, "BLOCK", True) = 0) Then
                        Dim bl As New clsBlock
                        If bl.Load(m_mf) Then
                            m_blocks.Add(bl)
                        End If
                    ElseIf (String.Compare(code, "2", True) = 0 And String.Compare(value, "ENTITIES", True) = 0) Then
                        ' ReadEntities consumes pairs up to ENDSEC, so the outer scan resumes
                        ' after the entities section.
                        ReadEntities(m_mf)
                    End If
                Loop Until String.Compare(value, "EOF", True) = 0
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' Any exception while reading or parsing shows a message and reports failure.
            MsgBox(GetLocalizedResourceString("msg0034"), MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, My.Application.Info.AssemblyName)
            Return False
        End Try

    End Function
    Private Sub ReadEntities(ByRef mf As clsMemoryFile)

        Dim code As String = "0"
        Dim value As String = "0"
        ' lettura collezione di entità (inserimento blocchi) e testi
        Do
            mf.GetLineCouple(code, value)
            If (String.Compare(code, "0", True) = 0 And String.Compare(value, "INSERT", True) = 0) Then
                Dim e As New clsEntity
                If e.Load(mf) Then
                    m_entities.Add(e)
                End If
            ElseIf (String.Compare(code, "0", True) = 0 And String.Compare(value, "TEXT", True) = 0) Then
                Dim t As New clsText
                If t.Load(mf) Then
                    m_texts.Add(t)
                End If
            End If

        Loop Until String.Compare(value, "ENDSEC", True) = 0

    End Sub


    Friend Function GetBlockCollection(Optional ByVal filterType As String = "", Optional ByVal filterCriteria As String = "") As Collection

        Dim r As New Collection
        Try
            For Each bl As clsBlock In m_blocks
                ' An empty filterType keeps every block. Otherwise the block's item must equal the
                ' criteria, ignoring case.
                If filterType = String.Empty OrElse String.Compare(bl.GetPieceSystemTextItem(filterType), filterCriteria, True) = 0 Then
                    r.Add(bl)
                End If
            Next
        Catch ex As Exception

        Finally
            ' Set in Finally so that after an exception the blocks gathered so far are still
            ' returned.
            GetBlockCollection = r
        End Try

    End Function


End Class
