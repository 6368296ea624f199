' Accumulates the smallest axis-aligned rectangle that encloses points passed one at a time to
' EvaluatePoint.
Option Explicit On

Public Class clsBoundingBox
    Dim m_bottomLeft As PointF
    Dim m_topRight As PointF

    Sub New()
        ' The corners start inverted, so the first point sets all four coordinates; before any
        ' point is evaluated, bottom-left exceeds top-right.
        m_bottomLeft.X = Single.MaxValue
        m_bottomLeft.Y = Single.MaxValue
        m_topRight.X = Single.MinValue
        m_topRight.Y = Single.MinValue
    End Sub

    Friend Property BottomLeft
        Get
            Return m_bottomLeft
        End Get
        Set(ByVal Value)
            m_bottomLeft = Value
        End Set
    End Property

    Property TopRight
        Get
            Return m_topRight
        End Get
        Set(ByVal Value)
            m_topRight = Value
        End Set
    End Property

    Friend Sub EvaluatePoint(ByVal x As Single,
                               ByVal y As Single)
        ' Each axis updates independently: points (2,5) then (4,1) give bottom-left (2,1) and
        ' top-right (4,5).
        If x < m_bottomLeft.X Then
            m_bottomLeft.X = x
        End If
        If x > m_topRight.X Then
            m_topRight.X = x
        End If

        If y < m_bottomLeft.Y Then
            m_bottomLeft.Y = y
        End If
        If y > m_topRight.Y Then
            m_topRight.Y = y
        End If
    End Sub
End Class
