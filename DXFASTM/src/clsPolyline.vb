' Loads a polyline and its clsPoint vertices from code/value pairs, or builds a two-vertex
' polyline from a clsLine, and can then shift or scale it in place. Vertices stay in a Collection
' in the order they were read, and GetEnumerator lets For Each walk them.
Option Compare Text
Option Strict Off
Option Explicit On


Imports System.Drawing

Public Class clsPolyline
    Inherits clsObjBase

    Private m_type As Integer
    Private m_vertexes As New Collection

    Friend Property Type
        Get
            Type = m_type
        End Get
        Set(ByVal Value)
            m_type = Value
        End Set
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator
        GetEnumerator = m_vertexes.GetEnumerator()
    End Function

    Friend Function Load(ByRef mf As clsMemoryFile) As Boolean

        Dim command As String
        Dim value As String

        command = "0"
        value = "0"

        Try
            ' The loop ends on any pair whose value is SEQEND, compared without regard to case
            ' under Option Compare Text. No rewind follows, so the SEQEND pair is consumed.
            Do
                mf.GetLineCouple(command, value)
                If command = "8" Then
                    Layer = value
                ElseIf command = "66" Then
                    Type = value
                ElseIf command = "70" Then
                    ' Only the lowest bit of the code 70 value is kept: 9 gives 1 and 8 gives 0.
                    Flag = (CLng(value) And 1)
                ElseIf command = ("0") And (value = "VERTEX") Then
                    Dim point As New clsPoint
                    ' point.Load rewinds over the next "0" pair, so the following iteration sees
                    ' the next VERTEX or SEQEND. A point that fails to load is dropped.
                    If point.Load(mf) Then m_vertexes.Add(point)
                End If
            Loop Until value = "SEQEND"

            Load = True
        Catch ex As Exception
            Load = False
        End Try

    End Function

    ''' <summary>
    ''' Appends the line's start and end as vertices without clearing earlier ones, and takes the
    ''' line's Layer and Guid; the polyline's own X and Y stay unchanged.
    ''' </summary>
    Friend Function CreateFromLineEntity(ByVal line As clsLine) As Boolean

        Try
            Layer = line.Layer
            Type = 1
            Flag = 0
            Dim point As New clsPoint

            point.X = line.X
            point.Y = line.Y
            m_vertexes.Add(point)

            point = New clsPoint

            point.X = line.X2
            point.Y = line.Y2
            m_vertexes.Add(point)

            point = Nothing
            Guid = line.Guid

            CreateFromLineEntity = True
        Catch ex As Exception
            CreateFromLineEntity = False
        End Try
    End Function

    ''' <summary>
    ''' Subtracts the offset from the polyline's X and Y and from every vertex, leaving Z alone: an
    ''' offset of (10,5) moves vertex (12,7) to (2,2).
    ''' </summary>
    Friend Sub Normalize(ByVal offset As PointF)
        X -= offset.X
        Y -= offset.Y
        Dim point As clsPoint
        For Each point In m_vertexes
            point.X -= offset.X
            point.Y -= offset.Y
        Next
    End Sub

    Friend Sub SetUnits(ByVal unitsConv As Single)
        'This function scales the measure of poyline depending on unit conversion factor
        X *= unitsConv
        Y *= unitsConv
        Z *= unitsConv

        Dim point As clsPoint
        ' Only coordinates are scaled: with a factor of 25.4, X = 2 becomes 50.8, while vertex
        ' Width and Angle are unchanged.
        For Each point In m_vertexes
            point.X *= unitsConv
            point.Y *= unitsConv
            point.Z *= unitsConv
        Next
    End Sub
End Class
