' A text entity loaded from code/value pairs: position from codes 10 and 20, height from 40, angle
' from 50 and the string from 1.
Option Compare Text
Option Strict Off
Option Explicit On


Public Class clsText
    Inherits clsObjBase

    ''' <summary>
    ''' Height stays 1.0 when no code 40 pair is present.
    ''' </summary>
    Private m_height As Single = 1.0
    Private m_angle As Single
    Private m_text As String

    Friend Property Height
        Get
            Height = m_height
        End Get
        Set(ByVal Value)
            m_height = Value
        End Set
    End Property

    Friend Property Angle
        Get
            Angle = m_angle
        End Get
        Set(ByVal Value)
            m_angle = Value
        End Set
    End Property

    Friend Property Text
        Get
            Text = m_text
        End Get
        Set(ByVal Value)
            m_text = Value
        End Set
    End Property

    Friend Function Load(ByRef mf As clsMemoryFile) As Boolean

        Dim command As String
        Dim value As String

        command = "0"
        value = "0"

        Try
            Do
                mf.GetLineCouple(command, value)
                If command = "8" Then
                    Layer = value
                ElseIf command = "10" Then
                    X = value.Replace(".", g_NumberDecimalSeparator)
                ElseIf command = "20" Then
                    Y = value.Replace(".", g_NumberDecimalSeparator)
                ElseIf command = "40" Then
                    Height = value.Replace(".", g_NumberDecimalSeparator)
                ElseIf command = "50" Then
                    Angle = value.Replace(".", g_NumberDecimalSeparator)
                ElseIf command = "1" Then
                    ' GetLineCouple trims the value, so leading and trailing spaces in the text
                    ' are lost.
                    Text = value
                End If
            Loop Until command.Equals("0")

            ' Steps back over the "0" pair that opens the next entity, so the caller reads that
            ' pair next.
            mf.Position -= 2

            Load = True
        Catch ex As Exception
            Load = False
        End Try

    End Function

End Class
