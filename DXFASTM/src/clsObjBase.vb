' Base class for loaded drawing objects, keeping layer, flag, coordinates, identifiers and a GUID
' string that every instance gets when it is constructed. Its properties are untyped, so the
' strings that the Load methods assign are converted to the Integer or Single fields at run time.
Option Strict Off
Option Explicit On


Public Class clsObjBase

    Private m_flag As Integer
    ''' <summary>
    ''' Layer is stored as an Integer, so assigning a non-numeric layer value throws.
    ''' </summary>
    Private m_layer As Integer
    Private m_x As Single
    Private m_y As Single
    Private m_z As Single
    Private m_id As String
    Private m_owner As String
    Private m_ownerOfowner As String
    Private m_guid As String


    ''' <summary>
    ''' Protected, so only subclasses such as clsEntity can read or set it.
    ''' </summary>
    Protected Property ID
        Get
            ID = m_id
        End Get
        Set(ByVal value)
            m_id = value
        End Set
    End Property
    Friend Property Flag
        Get
            Flag = m_flag
        End Get
        Set(ByVal Value)
            m_flag = Value
        End Set
    End Property

    Friend Property Guid
        Get
            Guid = m_guid
        End Get
        Set(ByVal Value)
            m_guid = Value
        End Set
    End Property

    Friend Property owner
        Get
            owner = m_owner
        End Get
        Set(ByVal value)

            m_owner = value
        End Set
    End Property

    Friend Property ownerOfowner
        Get
            ownerOfowner = m_ownerOfowner
        End Get
        Set(ByVal value)
            m_ownerOfowner = value
        End Set
    End Property

    Friend Property Layer
        Get
            Layer = m_layer
        End Get
        Set(ByVal Value)
            m_layer = Value
        End Set
    End Property

    Friend Property X
        Get
            X = m_x
        End Get
        Set(ByVal Value)
            m_x = Value
        End Set
    End Property

    Friend Property Y
        Get
            Y = m_y
        End Get
        Set(ByVal Value)
            m_y = Value
        End Set
    End Property

    Friend Property Z
        Get
            Z = m_z
        End Get
        Set(ByVal Value)
            m_z = Value
        End Set
    End Property

    Public Sub New()
        ' clsPolyline.CreateFromLineEntity later overwrites this value with the source line's
        ' Guid.
        Guid = system.Guid.NewGuid.tostring 'nuovo guid in automatico alla creazione della sottoclasse
    End Sub
End Class
