' Holds a whole text stream as an array of lines and hands them out through a cursor, one line or
' one code/value pair at a time. The cursor starts at -1, so callers must set Position before
' reading.
Option Strict Off
Option Explicit On


Imports System.IO

Public Class clsMemoryFile

    Private m_file() As String = Nothing
    Private m_position As Integer = -1

    Friend Property Position
        Get
            Position = m_position
        End Get
        Set(ByVal Value)
            m_position = Value
        End Set
    End Property

    Friend Function ReadFile(ByRef sr As StreamReader, ByVal EOFMark As String) As Boolean

        ' Split tries the separators in array order, so CRLF matches before a lone CR and yields
        ' no extra empty line. StringSplitOptions.None keeps real empty lines, so code/value pairs
        ' stay aligned.
        Dim sep() As String = {vbNewLine, vbCr, vbLf}
        Dim buff As String
        Dim ex As Exception

        buff = String.Empty

        Try
            buff = sr.ReadToEnd()
            m_file = buff.Split(sep, StringSplitOptions.None)
            ReadFile = True
        Catch ex
            MsgBox(GetLocalizedResourceString("msg0034"), MsgBoxStyle.Critical, My.Application.Info.AssemblyName)
            ReadFile = False
        End Try


    End Function

    Friend Sub GetLineCouple(ByRef command As String, ByRef value As String)
        command = String.Empty
        value = String.Empty
        ' Both lines are trimmed and the cursor moves two lines; reading past the last line throws
        ' IndexOutOfRangeException.
        command = m_file(m_position).Trim
        m_position += 1
        value = m_file(m_position).Trim
        m_position += 1
    End Sub

    Friend Sub GetLine(ByRef line As String)
        line = String.Empty
        line = m_file(m_position)
        m_position += 1
    End Sub
End Class
