' Holds the attributes, notches and nodes of one inner shape in three fields, each exposed through
' an untyped (Object) property whose setter converts the value to the field's type at run time.
Option Strict Off
Option Explicit On


Public Class clsInnerShape

    Private m_Attributes As PZO_Attributes
    Private m_Notches As PZO_Notches
    Private m_Nodes As PZO_Nodes

    Friend Property Attributes
        Get
            Return m_Attributes
        End Get
        Set(ByVal value)
            m_Attributes = value
        End Set
    End Property

    Friend Property Nodes
        Get
            Return m_Nodes
        End Get
        Set(ByVal value)
            m_Nodes = value
        End Set
    End Property

    Friend Property Notches
        Get
            Return m_Notches
        End Get
        Set(ByVal value)
            m_Notches = value
        End Set
    End Property
End Class
