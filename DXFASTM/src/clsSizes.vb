''' <summary>
''' Parses a size list from the start of a byte buffer: an optional Int32 base-size index, an Int32
''' count, then that many name strings. The constructor stores the baseSize flag before parsing,
''' because that flag decides whether the first four bytes are read as the index. After parsing,
''' BufferPointer holds the offset just past the last name, so a caller can resume reading there.
''' </summary>
Public Class clsSizes
    Private m_Sizes As PZO_Sizes
    Private m_BaseSize As Boolean = True
    Private m_bufferOffset As Integer
    Friend Property BufferPointer
        Get
            Return m_bufferOffset
        End Get
        Set(value)
            m_bufferOffset = value
        End Set
    End Property
    Friend Property SizeCount
        Get
            Return m_Sizes.taglie.numero_taglie
        End Get
        Set(value)
            m_Sizes.taglie.numero_taglie = value
        End Set
    End Property
    Friend Property BaseIndex
        Get
            Return m_Sizes.indice_base
        End Get
        Set(value)
            m_Sizes.indice_base = value
        End Set
    End Property
    Private Function BuildSizesStructureFromBuffer(buff As Byte()) As PZO_Sizes
        Dim pzo As New PZO_Sizes
        Dim str_err As String = GetLocalizedResourceString("msg0045") & vbNewLine
        Dim l As Integer = 0
        Try
            If m_BaseSize Then
                pzo.indice_base = BitConverter.ToInt32(buff, l)
                l += 4
            End If
            Dim n As Integer = BitConverter.ToInt32(buff, l)
            ' Rejects negative counts and counts larger than the bytes left after the count field;
            ' for example, 10 bytes remaining from l allow at most 6 names.
            If n < 0 OrElse n > buff.Length - l - 4 Then
                Throw New System.IO.InvalidDataException()
            End If
            pzo.taglie.numero_taglie = n
            ReDim pzo.taglie.nomi_taglie(pzo.taglie.numero_taglie - 1)
            l += 4
            For i As Integer = 0 To pzo.taglie.numero_taglie - 1
                pzo.taglie.nomi_taglie(i) = BuildStringFromBuffer(buff, l)
            Next
            BufferPointer = l
        Catch ex As Exception
            MsgBox(str_err & ex.Message & GetLocalizedResourceString("msg0006") & ex.Source, vbCritical, My.Application.Info.AssemblyName)
        Finally
            BuildSizesStructureFromBuffer = pzo
        End Try
    End Function
    Public Sub New(buff As Byte(), Optional baseSize As Boolean = True)
        MyBase.New()
        m_BaseSize = baseSize
        m_Sizes = BuildSizesStructureFromBuffer(buff)
    End Sub
End Class
