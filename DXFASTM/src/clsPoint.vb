' A single point or polyline vertex with coordinates, width and angle, loaded from code/value
' pairs; clsPolyline calls Load once for each VERTEX pair it finds.
Option Compare Text
Option Strict Off
Option Explicit On


Public Class clsPoint
    Inherits clsObjBase

    Private m_width As Single
    ''' <summary>
    ''' Stays MAX_POSITIVE_SINGLE unless a code 50 pair is read, so a point loaded without one keeps
    ''' that value.
    ''' </summary>
    Private m_angle As Single = MAX_POSITIVE_SINGLE

    Friend Property Width
        Get
            Width = m_width
        End Get
        Set(ByVal Value)
            m_width = Value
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
                ElseIf command = "30" Then
                    Z = value.Replace(".", g_NumberDecimalSeparator)
                ElseIf command = "39" Then
                    Width = value.Replace(".", g_NumberDecimalSeparator)
                ElseIf command = "50" Then
                    Angle = value.Replace(".", g_NumberDecimalSeparator)
                End If
            Loop Until command.Equals("0")

            ' Rewinding over the closing "0" pair lets clsPolyline.Load read the next VERTEX or
            ' SEQEND itself.
            mf.Position -= 2

            Load = True
        Catch ex As Exception
            ' On failure the cursor is not rewound, and the point keeps whatever fields were read
            ' before the error.
            Load = False
        End Try
    End Function
End Class
