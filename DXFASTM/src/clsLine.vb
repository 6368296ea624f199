' Represents a segment loaded from code/value pairs, with its start in the inherited X and Y and
' its end in X2 and Y2; GetAngle passes both ends to GetVectorAngle.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Drawing

Public Class clsLine
    Inherits clsObjBase

    Private m_x2 As Single
    Private m_y2 As Single

    Friend Property X2
        Get
            X2 = m_x2
        End Get
        Set(ByVal Value)
            m_x2 = Value
        End Set
    End Property

    Friend Property Y2
        Get
            Y2 = m_y2
        End Get
        Set(ByVal Value)
            m_y2 = Value
        End Set
    End Property

    ''' <summary>
    ''' Copies the Single coordinates into two PointF values, start first, so GetVectorAngle
    ''' receives them in start-to-end order.
    ''' </summary>
    Friend Function GetAngle() As Single
        Dim p1 As New PointF()
        Dim p2 As New PointF()

        p1.X = X
        p1.Y = Y
        p2.X = X2
        p2.Y = Y2
        GetAngle = GetVectorAngle(p1, p2)
    End Function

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
                    ' '.' is replaced with g_NumberDecimalSeparator before the implicit,
                    ' culture-dependent String-to-Single conversion; with ',' as the separator,
                    ' 12.5 becomes 12,5. A value that still fails to parse throws, and Load
                    ' returns False.
                    X = value.Replace(".", g_NumberDecimalSeparator)
                ElseIf command = "20" Then
                    Y = value.Replace(".", g_NumberDecimalSeparator)
                ElseIf command = "11" Then
                    X2 = value.Replace(".", g_NumberDecimalSeparator)
                ElseIf command = "21" Then
                    Y2 = value.Replace(".", g_NumberDecimalSeparator)
                End If
            Loop Until command.Equals("0")

            mf.Position -= 2

            Load = True
        Catch ex As Exception
            Load = False
        End Try

    End Function

End Class
