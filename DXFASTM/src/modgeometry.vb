' Plane geometry helpers for point lists: vector directions as angles in radians from 0 to 2π,
' signed angles at a vertex from dot and cross products, the bisector direction at a polygon
' corner, and polygon orientation from a signed area. GetAngleBisector builds on GetAngle and
' GetVectorAngle, and GetAngle builds on ATan2, so every angle follows the rule that
' counterclockwise is positive when Y points up.
Imports System.Drawing

Module modGeometry
    Private Const TOLERANCE As Double = 0.001
    Public Function GetVectorAngle(p1 As PointF, p2 As PointF) As Single
        Dim m, a, check_diff As Single
        With p1
            ' The slope angle from Atan lies in -π/2..π/2; values within TOLERANCE of 0 or ±π/2
            ' are snapped, and a vertical vector starts at π/2.
            If .X <> p2.X Then
                m = (p2.Y - .Y) / (p2.X - .X)
                a = Math.Atan(m)
                If Math.Abs(a) < TOLERANCE Then
                    a = 0.0
                End If
                check_diff = Math.PI / 2.0# - Math.Abs(a)
                If check_diff < TOLERANCE Then
                    If a > 0 Then
                        a = Math.PI / 2.0#
                    Else
                        a = -Math.PI / 2.0#
                    End If
                End If
            Else
                a = Math.PI / 2.0#
            End If
            Dim dr As Integer = GetVectorDirection(p1, p2)
            ' Atan cannot tell opposite directions apart, so leftward vectors, and downward
            ' vertical ones, get π added: (0,0) to (-1,-1) gives π/4, then 5π/4. Negative results
            ' are then moved into 0..2π.
            If dr = -1 Then
                a += Math.PI
            End If
            If a < 0 Then
                a += 2.0# * Math.PI
            End If
        End With
        GetVectorAngle = a
    End Function
    Private Function GetVectorDirection(p1 As PointF, p2 As PointF) As Integer
        'with p1, 1 -> p2 is to the right (or above when vertical), -1 to the left (or below)
        With p1
            GetVectorDirection = -1
            If .X = p2.X Then
                ' Equal points fall into this vertical case and get -1, so their angle comes out
                ' as 3π/2.
                GetVectorDirection = If(p2.Y > .Y, 1, -1)
            Else
                GetVectorDirection = If(p2.X > .X, 1, -1)
            End If
        End With
    End Function
    Public Function GetAngleBisector(p1 As PointF, p2 As PointF, p3 As PointF, isClockwise As Boolean) As Single
        Dim A As Single = GetAngle(p1, p2, p3)
        Dim a2 As Single = GetVectorAngle(p2, p1)
        ' A from GetAngle lies in -π..π; a negative value is taken as the reflex turn, so -π/2
        ' gives a half angle of 3π/4. For p1 (1,0), p2 (0,0), p3 (0,1) the result is 0 + π/4, or
        ' 5π/4 when not clockwise.
        If A < 0 Then
            A = (2.0# * Math.PI + A) / 2.0#
        Else
            A /= 2.0#
        End If
        Dim r As Single = a2 + A
        If Not isClockwise Then
            r += Math.PI
        End If
        If r > 2.0# * Math.PI Then
            r -= 2.0# * Math.PI
        End If
        If r < 0 Then
            r = 2.0# * Math.PI + r
        End If
        Return r
    End Function
    Private Function SignedPolygonArea(nodes As PZO_Nodes) As Double
        Dim p_Area As Double
        Dim i As Integer
        For i = 0 To nodes.numero_nodi - 2
            ' Trapezoid rule: each edge adds its X run times its mean Y.
            Dim xP As Double = (nodes.attributi_nodi(i + 1).p.x - nodes.attributi_nodi(i).p.x) * (nodes.attributi_nodi(i + 1).p.y + nodes.attributi_nodi(i).p.y) / 2.0F
            p_Area += xP
        Next
        ' After the loop, i equals numero_nodi - 1, so this closing term joins the last node back
        ' to node 0.
        Dim xP1 As Double = (nodes.attributi_nodi(0).p.x - nodes.attributi_nodi(i).p.x) * (nodes.attributi_nodi(0).p.y + nodes.attributi_nodi(i).p.y) / 2.0F
        p_Area += xP1
        SignedPolygonArea = p_Area
    End Function
    Public Function PolygonIsOrientedClockwise(nodes As PZO_Nodes) As Boolean
        ' A positive area means clockwise when Y points up: the square (0,0),(0,1),(1,1),(1,0)
        ' sums to 1.
        PolygonIsOrientedClockwise = SignedPolygonArea(nodes) > 0
    End Function
    Public Function ATan2(opp As Single, adj As Single) As Single
        Const EPS = 0.001
        Dim a As Single

        ' Gives an angle in -π..π like Math.Atan2, but any adj smaller than EPS in size counts as
        ' zero and yields ±π/2; opp 1 and adj -1 give 3π/4.
        If Math.Abs(adj) < EPS Then
            a = Math.PI / 2.0#
        Else
            a = Math.Abs(Math.Atan(opp / adj))
        End If
        If adj < 0 Then a = Math.PI - a
        If opp < 0 Then a = -a

        ATan2 = a
    End Function
    Public Function CrossProductLength(pA As PointF, pB As PointF, pC As PointF) As Single
        ' Uses A, B, C=PointF objects
        ' Get the vectors' coordinates.
        Dim BAx As Single = pA.X - pB.X
        Dim BAy As Single = pA.Y - pB.Y
        Dim BCx As Single = pC.X - pB.X
        Dim BCy As Single = pC.Y - pB.Y
        ' Calculate the Z coordinate of the cross product a % b.
        CrossProductLength = (BAx * BCy - BAy * BCx)
    End Function
    Private Function DotProduct(pA As PointF, pB As PointF, pC As PointF) As Single
        ' Get the vectors' coordinates.
        Dim BAx As Single = pA.X - pB.X
        Dim BAy As Single = pA.Y - pB.Y
        Dim BCx As Single = pC.X - pB.X
        Dim BCy As Single = pC.Y - pB.Y
        ' Calculate the dot product of the two vectors.
        DotProduct = (BAx * BCx + BAy * BCy)
    End Function
    ''' <summary>
    ''' Signed angle from BA to BC at vertex pB: pA (1,0), pB (0,0) and pC (0,1) give cross 1 and
    ''' dot 0, so the result is π/2.
    ''' </summary>
    Public Function GetAngle(pA As PointF, pB As PointF, pC As PointF) As Single
        Dim cross, dot As Single
        dot = DotProduct(pA, pB, pC)
        cross = CrossProductLength(pA, pB, pC)
        GetAngle = ATan2(cross, dot)
    End Function
End Module
