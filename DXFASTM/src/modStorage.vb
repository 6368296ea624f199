Option Explicit On

Imports System.Runtime.InteropServices
Imports DocFileTypeLib

''' <summary>
''' Structured storage access through ole32, plus packing of pattern records into the byte layouts
''' stored in the streams.
''' </summary>
Module modStorage

    'Docstorage management - API

    <DllImport("ole32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Function StgCreateDocfile(<MarshalAs(UnmanagedType.LPWStr)> ByVal pwcsName As String, ByVal grfMode As Integer, _
                                        ByVal reserved As Integer, <Out()> ByRef ppstgOpen As IStorage) As Integer
    End Function

    <DllImport("ole32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Function StgOpenStorage(<MarshalAs(UnmanagedType.LPWStr)> ByVal pwcsName As String, ByVal pstgPriority As Integer, _
                                        ByVal grfMode As Integer, ByVal snbExclude As Integer, ByVal reserved As Integer, <Out()> ByRef ppstgOpen As IStorage) As Integer
    End Function

    <DllImport("ole32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Function StgIsStorageFile(<MarshalAs(UnmanagedType.LPWStr)> ByVal pwcsName As String) As Integer
    End Function

    ''' <summary>
    ''' Returns Nothing when the open fails. The HRESULT is discarded, so callers must test the
    ''' result.
    ''' </summary>
    Private Function MyStgOpenStorage(ByRef filename As String, ByVal grfMode As Integer) As IStorage
        Dim ApStorage As DocFileTypeLib.IStorage = Nothing
        Dim nRes As Integer

        nRes = StgOpenStorage(filename, 0, grfMode, 0, 0, ApStorage)

        MyStgOpenStorage = ApStorage
    End Function


    ''' <summary>
    ''' Creates a new compound file with a top-level "DATA" storage. Success is judged by both
    ''' interfaces being non-Nothing. The HRESULT is not checked, and any exception gives False.
    ''' </summary>
    Public Function MyStgCreateDocFile(ByRef filename As String, ByVal grfMode As Integer) As Boolean
        Dim rootStorage As IStorage = Nothing
        Dim dataStorage As IStorage = Nothing
        Dim nRes As Integer
        Dim bstrName As IntPtr = Marshal.StringToBSTR("DATA")
        Dim isCreated As Boolean = False

        Try

            nRes = StgCreateDocfile(filename, grfMode, 0, rootStorage)

            If Not rootStorage Is Nothing Then
                rootStorage.CreateStorage(bstrName, grfMode, 0, 0, dataStorage)
                If Not dataStorage Is Nothing Then
                    isCreated = True
                End If
            End If

        Catch ex As Exception
        Finally
            Marshal.FreeBSTR(bstrName)
            If Not dataStorage Is Nothing Then
                Marshal.ReleaseComObject(dataStorage)
            End If
            If Not rootStorage Is Nothing Then
                Marshal.ReleaseComObject(rootStorage)
            End If
            MyStgCreateDocFile = isCreated

            ' Processes pending window messages before returning, so UI event handlers may run
            ' between storage calls.
            Application.DoEvents()
        End Try

    End Function

    ''' <summary>
    ''' Creates subStorageName inside the top-level "DATA" storage. The file must already hold DATA,
    ''' as MyStgCreateDocFile creates it. Any failure is swallowed and gives False.
    ''' </summary>
    Public Function MyStgCreateSubStorage(ByRef filename As String, ByVal subStorageName As String, ByVal grfMode As Integer) As Boolean
        Dim dataStorage As IStorage = Nothing
        Dim bstrSubStorageName As IntPtr
        Dim bstrDataName As IntPtr
        Dim rootStorage As IStorage = Nothing
        Dim subStorage As IStorage = Nothing
        Dim isCreated As Boolean = False

        bstrSubStorageName = Marshal.StringToBSTR(subStorageName)
        bstrDataName = Marshal.StringToBSTR("DATA")

        Try
            ' Child storages must be opened share-exclusive, so DATA is opened with the same mode.
            rootStorage = MyStgOpenStorage(filename, STGMFlags.STGM_READWRITE Or STGMFlags.STGM_SHARE_EXCLUSIVE)

            If Not rootStorage Is Nothing Then

                rootStorage.OpenStorage(bstrDataName, 0, STGMFlags.STGM_READWRITE Or STGMFlags.STGM_SHARE_EXCLUSIVE, 0, 0, dataStorage)

                If Not dataStorage Is Nothing Then

                    dataStorage.CreateStorage(bstrSubStorageName, grfMode, 0, 0, subStorage)
                    If Not subStorage Is Nothing Then
                        isCreated = True
                    End If
                End If

            End If

        Catch ex As Exception
        Finally
            Marshal.FreeBSTR(bstrSubStorageName)
            Marshal.FreeBSTR(bstrDataName)
            If Not rootStorage Is Nothing Then
                Marshal.ReleaseComObject(rootStorage)
            End If
            If Not dataStorage Is Nothing Then
                Marshal.ReleaseComObject(dataStorage)
            End If
            If Not subStorage Is Nothing Then
                Marshal.ReleaseComObject(subStorage)
            End If
            MyStgCreateSubStorage = isCreated

            Application.DoEvents()
        End Try

    End Function

    ' Metodi di gestione storage

    Public Function GetStreamBuffer(ByVal fileName As String, ByVal storageName As String, ByVal subStorageName As String, ByVal streamName As String, Optional ByVal ErrNotFound As Boolean = True) As Byte()
        ' Reads the whole stream fileName/storageName/subStorageName/streamName into a new array.
        ' An empty storage or sub-storage name means the level above is used directly. With
        ' ErrNotFound True any failure shows a message box.
        Dim myobjstorage As DocFileTypeLib.IStorage = Nothing
        Dim istrgDataAreaStorage As DocFileTypeLib.IStorage = Nothing
        Dim ComplexDataStorage As DocFileTypeLib.IStorage = Nothing
        Dim xStream As DocFileTypeLib.IStream = Nothing
        Dim pstatstg2 As IntPtr
        Dim statstg2 As DocFileTypeLib.STATSTG
        Dim buffer As Byte()
        Dim error_msg As String

        statstg2 = New DocFileTypeLib.STATSTG
        buffer = Nothing

        error_msg = GetLocalizedResourceString("msg0036") & fileName & vbCrLf

        Try
            ' The root is opened read-only with STGM_SHARE_DENY_WRITE. The nested storages and the
            ' stream are read share-exclusive, because structured storage requires share-exclusive
            ' access for child elements.
            myobjstorage = MyStgOpenStorage(fileName, STGMFlags.STGM_SHARE_DENY_WRITE)
            ' A failed open gives Nothing; it fails as the file not found (STG_E_FILENOTFOUND), so
            ' ErrNotFound False leaves it without a message, as below.
            If myobjstorage Is Nothing Then Throw New COMException(GetLocalizedResourceString("msg0024") & fileName, &H80030002)

            If storageName.Equals(String.Empty) Then
                istrgDataAreaStorage = myobjstorage
            Else
                myobjstorage.OpenStorage(Marshal.StringToBSTR(storageName), 0, STGMFlags.STGM_SHARE_EXCLUSIVE, 0, 0, istrgDataAreaStorage)
            End If

            If subStorageName.Equals(String.Empty) Then
                ComplexDataStorage = istrgDataAreaStorage
            Else
                istrgDataAreaStorage.OpenStorage(Marshal.StringToBSTR(subStorageName), 0, STGMFlags.STGM_SHARE_EXCLUSIVE, 0, 0, ComplexDataStorage)
            End If

            ComplexDataStorage.OpenStream(Marshal.StringToBSTR(streamName), 0, STGMFlags.STGM_SHARE_EXCLUSIVE, 0, xStream)

            pstatstg2 = Marshal.AllocHGlobal(Marshal.SizeOf(statstg2))
            ' With STATFLAG_NONAME, Stat leaves the name pointer unset, so only the HGlobal block
            ' itself has to be freed afterwards.
            xStream.Stat(pstatstg2, STATFlags.STATFLAG_NONAME)

            ' The STATSTG bytes are copied into managed memory and read back as a structure.
            ' buffer is then reused for the stream data.
            ReDim buffer(Marshal.SizeOf(statstg2) - 1)
            Marshal.Copy(pstatstg2, buffer, 0, Marshal.SizeOf(statstg2))

            statstg2 = BuildStructureFromBufferPointer(buffer, statstg2.GetType())

            Marshal.FreeHGlobal(pstatstg2)

            ' Only the low 32 bits of the stream size are used. A zero-length stream gives an
            ' empty array.
            ReDim buffer(statstg2.cbSize_LowPart - 1)

            ' Pinned, so the collector cannot move the array while the native read fills it.
            Dim hBuffer As GCHandle = GCHandle.Alloc(buffer, GCHandleType.Pinned)
            pstatstg2 = hBuffer.AddrOfPinnedObject()

            'read stream
            xStream.Read(pstatstg2, statstg2.cbSize_LowPart, 0)
            hBuffer.Free()

        Catch excom As System.Runtime.InteropServices.COMException When Not ErrNotFound
            ' With ErrNotFound False, every COMException ends here without a message, not only
            ' STG_E_FILENOTFOUND (&H80030002). The function then returns buffer as it stands at
            ' that point.
            If excom.ErrorCode <> &H80030002 Then
                'in ogni caso non è un errore grave, la funzione restituisce Nothing
            End If
        Catch ex As Exception
            MsgBox(error_msg & GetLocalizedResourceString("msg0046") & streamName & vbCrLf & ex.Message & GetLocalizedResourceString("msg0006") & ex.Source, MsgBoxStyle.Exclamation, My.Application.Info.AssemblyName)
        Finally

            GetStreamBuffer = buffer
            buffer = Nothing

            If Not xStream Is Nothing Then
                Marshal.ReleaseComObject(xStream)
            End If

            If Not ComplexDataStorage Is Nothing Then
                Marshal.ReleaseComObject(ComplexDataStorage)
            End If

            If Not istrgDataAreaStorage Is Nothing Then
                Marshal.ReleaseComObject(istrgDataAreaStorage)
            End If

            If Not myobjstorage Is Nothing Then
                Marshal.ReleaseComObject(myobjstorage)
            End If

            Application.DoEvents()
        End Try

    End Function

    ''' <summary>
    ''' Writes buffer as the entire content of the named stream, creating the stream if absent. The
    ''' result is True only when Write reports every byte written. A Nothing buffer or a missing
    ''' storage shows a message box and returns False.
    ''' </summary>
    Public Function PutStreamBuffer(ByVal fileName As String, ByVal storageName As String, ByVal subStorageName As String, ByVal streamName As String, ByVal buffer As Byte()) As Boolean

        Dim myobjstorage As DocFileTypeLib.IStorage = Nothing
        Dim istrgDataAreaStorage As DocFileTypeLib.IStorage = Nothing
        Dim ComplexDataStorage As DocFileTypeLib.IStorage = Nothing
        Dim xStream As DocFileTypeLib.IStream = Nothing
        Dim error_msg As String
        Dim pBuffer As IntPtr
        Dim ret As Boolean
        Dim nBytesWritten As Integer

        error_msg = GetLocalizedResourceString("msg0047") & fileName & vbCrLf

        Try
            ' A Nothing buffer fails before the storage is opened, so the stored stream stays.
            If buffer Is Nothing Then Throw New ArgumentNullException("buffer")

            myobjstorage = MyStgOpenStorage(fileName, STGMFlags.STGM_READWRITE Or STGMFlags.STGM_SHARE_EXCLUSIVE)

            If storageName.Equals(String.Empty) Then
                istrgDataAreaStorage = myobjstorage
            Else
                myobjstorage.OpenStorage(Marshal.StringToBSTR(storageName), 0, STGMFlags.STGM_READWRITE Or STGMFlags.STGM_SHARE_EXCLUSIVE, 0, 0, istrgDataAreaStorage)
            End If

            If subStorageName.Equals(String.Empty) Then
                ComplexDataStorage = istrgDataAreaStorage
            Else
                istrgDataAreaStorage.OpenStorage(Marshal.StringToBSTR(subStorageName), 0, STGMFlags.STGM_READWRITE Or STGMFlags.STGM_SHARE_EXCLUSIVE, 0, 0, ComplexDataStorage)
            End If

            ' With STGM_CREATE an existing stream of the same name is replaced by an empty one, so
            ' the write below never leaves old trailing bytes. The new stream is released and the
            ' same name is reopened for the write.
            ComplexDataStorage.CreateStream(Marshal.StringToBSTR(streamName), STGMFlags.STGM_CREATE Or STGMFlags.STGM_SHARE_EXCLUSIVE Or STGMFlags.STGM_READWRITE, 0, 0, xStream)
            If Not xStream Is Nothing Then
                Marshal.ReleaseComObject(xStream)
            End If
            ComplexDataStorage.OpenStream(Marshal.StringToBSTR(streamName), 0, STGMFlags.STGM_READWRITE Or STGMFlags.STGM_SHARE_EXCLUSIVE, 0, xStream)

            ' Pinned, so the collector cannot move the array while the native write reads it.
            Dim hBuffer As GCHandle = GCHandle.Alloc(buffer, GCHandleType.Pinned)
            pBuffer = hBuffer.AddrOfPinnedObject()

            'Write scene buffer to stream
            xStream.Write(pBuffer, buffer.GetUpperBound(0) + 1, nBytesWritten)
            hBuffer.Free()

            'Verify if the writing is completed successfully
            If buffer.GetUpperBound(0) + 1 = nBytesWritten Then
                ret = True
            Else
                ret = False
            End If
        Catch ex As Exception
            MsgBox(error_msg & GetLocalizedResourceString("msg0048") & streamName & vbCrLf & ex.Message & GetLocalizedResourceString("msg0006") & ex.Source, MsgBoxStyle.Exclamation, My.Application.Info.AssemblyName)
            ret = False
        Finally
            If Not xStream Is Nothing Then
                Marshal.ReleaseComObject(xStream)
            End If

            If Not ComplexDataStorage Is Nothing Then
                Marshal.ReleaseComObject(ComplexDataStorage)
            End If

            If Not istrgDataAreaStorage Is Nothing Then
                Marshal.ReleaseComObject(istrgDataAreaStorage)
            End If

            If Not myobjstorage Is Nothing Then
                Marshal.ReleaseComObject(myobjstorage)
            End If

        End Try

        PutStreamBuffer = ret
    End Function

    ''' <summary>
    ''' Copies the raw bytes into a new instance of StructType. Buffer must hold at least the
    ''' marshaled size of that type. The pin keeps the array from moving during the copy.
    ''' </summary>
    Public Function BuildStructureFromBufferPointer(ByVal Buffer() As Byte, ByVal StructType As System.Type) As Object
        Dim Handle As GCHandle = GCHandle.Alloc(Buffer, GCHandleType.Pinned)
        Dim Temp As Object = Marshal.PtrToStructure(Handle.AddrOfPinnedObject(), StructType)
        Handle.Free()

        Return Temp
    End Function

    ''' <summary>
    ''' Reads a string stored as one length byte (0 to 255) followed by that many bytes in the
    ''' system default ANSI code page. offset is advanced past both, so calls can be chained.
    ''' Example: bytes 03 41 42 43 at offset 10 give "ABC" and leave offset at 14. A read past the
    ''' end returns String.Empty.
    ''' </summary>
    Public Function BuildStringFromBuffer(ByRef buff As Byte(), ByRef offset As Integer) As String
        Dim size As Integer
        Dim retStr As String = String.Empty

        Try
            size = buff(offset)
            offset = offset + 1
            retStr = System.Text.Encoding.Default.GetString(buff, offset, size)
            offset = offset + size

        Catch ex As Exception

        Finally
            BuildStringFromBuffer = retStr
        End Try

    End Function

    ''' <summary>
    ''' Serialises a pattern record to bytes, choosing the layout by the type name of struct.
    ''' Members are reached late-bound. An unrecognised type name returns Nothing. Integers are
    ''' written by BitConverter in host byte order.
    ''' </summary>
    Public Function GetBufferPointerFromStructure(ByVal struct As Object) As Byte()
        Dim tmp() As Byte = Nothing
        Dim buff() As Byte = Nothing
        Dim dim_gruppo_taglie As Integer
        Dim offset As Integer
        Dim i As Integer
        Dim tmp_str As String
        Dim pointerBuf As IntPtr

        Select Case struct.GetType().Name.ToUpper

            ' For PZO_SIZES the layout starts with an Int32 base index. Both variants then hold an
            ' Int32 count and each size name as a length byte plus its bytes, which
            ' BuildStringFromBuffer reads back. Example: base 2 with names "S" and "M" gives 4 + 4
            ' + 2 + 2 = 12 bytes.
            Case "PZO_SIZES", "PZO_SIZES_"

                offset = 0

                If struct.GetType().Name.ToUpper = "PZO_SIZES" Then

                    'alloco il buffer 

                    ReDim buff(7)

                    'calcolo e assegno la dimensione occupata dai taglieri
                    dim_gruppo_taglie = struct.taglie.numero_taglie

                    'assegno l'indice base del gruppo taglie
                    i = struct.indice_base

                    'converto l'intero in un array di byte
                    tmp = BitConverter.GetBytes(i)
                    System.Array.ConstrainedCopy(tmp, 0, buff, offset, tmp.GetUpperBound(0) + 1)
                    offset = offset + 4

                Else

                    'alloco il buffer 

                    ReDim buff(3)

                    'calcolo e assegno la dimensione occupata dai taglieri
                    dim_gruppo_taglie = struct.numero_taglie

                End If

                'converto l'intero in un array di byte
                tmp = BitConverter.GetBytes(dim_gruppo_taglie)
                System.Array.ConstrainedCopy(tmp, 0, buff, offset, tmp.GetUpperBound(0) + 1)
                offset = offset + 4

                'ciclo di aggiunta dei vari taglieri da buffer
                For i = 0 To dim_gruppo_taglie - 1
                    If struct.GetType().Name.ToUpper = "PZO_SIZES" Then
                        tmp_str = struct.taglie.nomi_taglie(i)
                    Else
                        tmp_str = struct.nomi_taglie(i)
                    End If


                    tmp = System.Text.Encoding.Default.GetBytes(tmp_str)

                    'incremento la dimensione del buffer
                    ReDim Preserve buff(buff.GetUpperBound(0) + tmp.Length + 1)

                    'aggiungo la lunghezza della stringa corrente
                    buff(offset) = CByte(tmp.Length)
                    offset = offset + 1

                    System.Array.ConstrainedCopy(tmp, 0, buff, offset, tmp.GetUpperBound(0) + 1)
                    offset = offset + tmp.GetUpperBound(0) + 1

                Next

            Case "PZO_MARKERS"

                offset = 0

                ' Each marker takes 26 bytes, which must equal the sum of the widths BitConverter
                ' gives for its fields. If a field type changes, this size must change with it.
                ' Example: 3 markers give 4 + 78 = 82 bytes.
                ReDim buff(4 + 26 * struct.numero_punti - 1)

                'converto l'intero in un array di byte
                tmp = BitConverter.GetBytes(struct.numero_punti)
                System.Array.ConstrainedCopy(tmp, 0, buff, offset, tmp.GetUpperBound(0) + 1)
                ' The fixed step of 4 assumes the count field is a 32-bit integer; the same holds
                ' in the other counted records.
                offset = offset + 4

                For i = 0 To struct.numero_punti - 1

                    'converto l'intero in un array di byte
                    tmp = BitConverter.GetBytes(struct.attributi_punti(i).bitmask_taglie)
                    System.Array.ConstrainedCopy(tmp, 0, buff, offset, tmp.GetUpperBound(0) + 1)
                    offset = offset + tmp.GetUpperBound(0) + 1

                    buff(offset) = CByte(struct.attributi_punti(i).tipo)
                    offset = offset + 1

                    'converto l'intero in un array di byte
                    tmp = BitConverter.GetBytes(struct.attributi_punti(i).attributes)
                    System.Array.ConstrainedCopy(tmp, 0, buff, offset, tmp.GetUpperBound(0) + 1)
                    offset = offset + tmp.GetUpperBound(0) + 1

                    'converto l'intero in un array di byte
                    tmp = BitConverter.GetBytes(struct.attributi_punti(i).dimension)
                    System.Array.ConstrainedCopy(tmp, 0, buff, offset, tmp.GetUpperBound(0) + 1)
                    offset = offset + tmp.GetUpperBound(0) + 1

                    'converto l'intero in un array di byte
                    tmp = BitConverter.GetBytes(struct.attributi_punti(i).p.x)
                    System.Array.ConstrainedCopy(tmp, 0, buff, offset, tmp.GetUpperBound(0) + 1)
                    offset = offset + tmp.GetUpperBound(0) + 1

                    'converto l'intero in un array di byte
                    tmp = BitConverter.GetBytes(struct.attributi_punti(i).p.y)
                    System.Array.ConstrainedCopy(tmp, 0, buff, offset, tmp.GetUpperBound(0) + 1)
                    offset = offset + tmp.GetUpperBound(0) + 1

                    'converto l'intero in un array di byte
                    tmp = BitConverter.GetBytes(struct.attributi_punti(i).regola)
                    System.Array.ConstrainedCopy(tmp, 0, buff, offset, tmp.GetUpperBound(0) + 1)
                    offset = offset + tmp.GetUpperBound(0) + 1

                    'converto l'intero in un array di byte
                    tmp = BitConverter.GetBytes(struct.attributi_punti(i).rotaz)
                    System.Array.ConstrainedCopy(tmp, 0, buff, offset, tmp.GetUpperBound(0) + 1)
                    offset = offset + tmp.GetUpperBound(0) + 1

                    buff(offset) = CByte(struct.attributi_punti(i).allineam)
                    offset = offset + 1

                Next

                tmp = Nothing

            Case "PZO_NODES"

                offset = 0

                ' Each node takes 22 bytes, matching the fields written below. Example: 5 nodes
                ' give 4 + 110 = 114 bytes.
                ReDim buff(4 + 22 * struct.numero_nodi - 1)

                'converto l'intero in un array di byte
                tmp = BitConverter.GetBytes(struct.numero_nodi)
                System.Array.ConstrainedCopy(tmp, 0, buff, offset, tmp.GetUpperBound(0) + 1)
                offset = offset + 4

                For i = 0 To struct.numero_nodi - 1

                    'converto l'intero in un array di byte
                    tmp = BitConverter.GetBytes(struct.attributi_nodi(i).bitmask_taglie)
                    System.Array.ConstrainedCopy(tmp, 0, buff, offset, tmp.GetUpperBound(0) + 1)
                    offset = offset + tmp.GetUpperBound(0) + 1

                    buff(offset) = CByte(struct.attributi_nodi(i).tipo)
                    offset = offset + 1

                    'converto l'intero in un array di byte
                    tmp = BitConverter.GetBytes(struct.attributi_nodi(i).p.x)
                    System.Array.ConstrainedCopy(tmp, 0, buff, offset, tmp.GetUpperBound(0) + 1)
                    offset = offset + tmp.GetUpperBound(0) + 1

                    'converto l'intero in un array di byte
                    tmp = BitConverter.GetBytes(struct.attributi_nodi(i).p.y)
                    System.Array.ConstrainedCopy(tmp, 0, buff, offset, tmp.GetUpperBound(0) + 1)
                    offset = offset + tmp.GetUpperBound(0) + 1

                    'converto l'intero in un array di byte
                    tmp = BitConverter.GetBytes(struct.attributi_nodi(i).regola)
                    System.Array.ConstrainedCopy(tmp, 0, buff, offset, tmp.GetUpperBound(0) + 1)
                    offset = offset + tmp.GetUpperBound(0) + 1

                    'converto l'intero in un array di byte
                    tmp = BitConverter.GetBytes(struct.attributi_nodi(i).rotaz)
                    System.Array.ConstrainedCopy(tmp, 0, buff, offset, tmp.GetUpperBound(0) + 1)
                    offset = offset + tmp.GetUpperBound(0) + 1

                    buff(offset) = CByte(struct.attributi_nodi(i).allineam)
                    offset = offset + 1

                Next

                tmp = Nothing

            Case "PZO_NOTCHES"

                offset = 0

                ' Each notch takes 29 bytes, matching the fields written below. Example: 2 notches
                ' give 4 + 58 = 62 bytes.
                ReDim buff(4 + 29 * struct.numero_tacche - 1)

                'converto l'intero in un array di byte
                tmp = BitConverter.GetBytes(struct.numero_tacche)
                System.Array.ConstrainedCopy(tmp, 0, buff, offset, tmp.GetUpperBound(0) + 1)
                offset = offset + 4

                For i = 0 To struct.numero_tacche - 1

                    'converto l'intero in un array di byte
                    tmp = BitConverter.GetBytes(struct.attributi_tacche(i).bitmask_taglie)
                    System.Array.ConstrainedCopy(tmp, 0, buff, offset, tmp.GetUpperBound(0) + 1)
                    offset = offset + tmp.GetUpperBound(0) + 1

                    buff(offset) = CByte(struct.attributi_tacche(i).tipo)
                    offset = offset + 1

                    'converto l'intero in un array di byte
                    tmp = BitConverter.GetBytes(struct.attributi_tacche(i).ancora)
                    System.Array.ConstrainedCopy(tmp, 0, buff, offset, tmp.GetUpperBound(0) + 1)
                    offset = offset + tmp.GetUpperBound(0) + 1

                    'converto l'intero in un array di byte
                    tmp = BitConverter.GetBytes(struct.attributi_tacche(i).H)
                    System.Array.ConstrainedCopy(tmp, 0, buff, offset, tmp.GetUpperBound(0) + 1)
                    offset = offset + tmp.GetUpperBound(0) + 1

                    'converto l'intero in un array di byte
                    tmp = BitConverter.GetBytes(struct.attributi_tacche(i).B)
                    System.Array.ConstrainedCopy(tmp, 0, buff, offset, tmp.GetUpperBound(0) + 1)
                    offset = offset + tmp.GetUpperBound(0) + 1

                    'converto l'intero in un array di byte
                    tmp = BitConverter.GetBytes(struct.attributi_tacche(i).angolo)
                    System.Array.ConstrainedCopy(tmp, 0, buff, offset, tmp.GetUpperBound(0) + 1)
                    offset = offset + tmp.GetUpperBound(0) + 1

                    'converto l'intero in un array di byte
                    tmp = BitConverter.GetBytes(struct.attributi_tacche(i).distanza)
                    System.Array.ConstrainedCopy(tmp, 0, buff, offset, tmp.GetUpperBound(0) + 1)
                    offset = offset + tmp.GetUpperBound(0) + 1

                    'converto l'intero in un array di byte
                    tmp = BitConverter.GetBytes(struct.attributi_tacche(i).regola)
                    System.Array.ConstrainedCopy(tmp, 0, buff, offset, tmp.GetUpperBound(0) + 1)
                    offset = offset + tmp.GetUpperBound(0) + 1

                Next

                tmp = Nothing

            Case "PZO_TEXTBLOCKS"

                offset = 0

                ' Only the Int32 count is allocated up front. A count of 0 yields a 4-byte buffer.
                ReDim buff(3)

                'converto l'intero in un array di byte
                tmp = BitConverter.GetBytes(struct.numero)
                System.Array.ConstrainedCopy(tmp, 0, buff, offset, tmp.GetUpperBound(0) + 1)
                offset = offset + 4

                For i = 0 To struct.numero - 1

                    ' Each label adds 32 fixed bytes, one length byte and the text. Example: text
                    ' "AB" adds 35 bytes.
                    ReDim Preserve buff(buff.GetUpperBound(0) + 32 + System.Text.Encoding.Default.GetByteCount(struct.attributi_etichette(i).testo) + 1)

                    'converto l'intero in un array di byte
                    tmp = BitConverter.GetBytes(struct.attributi_etichette(i).bitmask_taglie)
                    System.Array.ConstrainedCopy(tmp, 0, buff, offset, tmp.GetUpperBound(0) + 1)
                    offset = offset + tmp.GetUpperBound(0) + 1

                    'converto l'intero in un array di byte
                    tmp = BitConverter.GetBytes(struct.attributi_etichette(i).flags)
                    System.Array.ConstrainedCopy(tmp, 0, buff, offset, tmp.GetUpperBound(0) + 1)
                    offset = offset + tmp.GetUpperBound(0) + 1

                    'converto l'intero in un array di byte
                    tmp = BitConverter.GetBytes(struct.attributi_etichette(i).p.x)
                    System.Array.ConstrainedCopy(tmp, 0, buff, offset, tmp.GetUpperBound(0) + 1)
                    offset = offset + tmp.GetUpperBound(0) + 1

                    'converto l'intero in un array di byte
                    tmp = BitConverter.GetBytes(struct.attributi_etichette(i).p.y)
                    System.Array.ConstrainedCopy(tmp, 0, buff, offset, tmp.GetUpperBound(0) + 1)
                    offset = offset + tmp.GetUpperBound(0) + 1

                    'converto l'intero in un array di byte
                    tmp = BitConverter.GetBytes(struct.attributi_etichette(i).regola)
                    System.Array.ConstrainedCopy(tmp, 0, buff, offset, tmp.GetUpperBound(0) + 1)
                    offset = offset + tmp.GetUpperBound(0) + 1

                    'converto l'intero in un array di byte
                    tmp = BitConverter.GetBytes(struct.attributi_etichette(i).rotaz)
                    System.Array.ConstrainedCopy(tmp, 0, buff, offset, tmp.GetUpperBound(0) + 1)
                    offset = offset + tmp.GetUpperBound(0) + 1

                    'converto l'intero in un array di byte
                    tmp = BitConverter.GetBytes(struct.attributi_etichette(i).angolo)
                    System.Array.ConstrainedCopy(tmp, 0, buff, offset, tmp.GetUpperBound(0) + 1)
                    offset = offset + tmp.GetUpperBound(0) + 1

                    'converto l'intero in un array di byte
                    tmp = BitConverter.GetBytes(struct.attributi_etichette(i).allineamenti)
                    System.Array.ConstrainedCopy(tmp, 0, buff, offset, tmp.GetUpperBound(0) + 1)
                    offset = offset + tmp.GetUpperBound(0) + 1

                    'converto l'intero in un array di byte
                    tmp = BitConverter.GetBytes(struct.attributi_etichette(i).altezza_testo)
                    System.Array.ConstrainedCopy(tmp, 0, buff, offset, tmp.GetUpperBound(0) + 1)
                    offset = offset + tmp.GetUpperBound(0) + 1

                    'converto l'intero in un array di byte
                    tmp = BitConverter.GetBytes(struct.attributi_etichette(i).larghezza)
                    System.Array.ConstrainedCopy(tmp, 0, buff, offset, tmp.GetUpperBound(0) + 1)
                    offset = offset + tmp.GetUpperBound(0) + 1


                    ' As with size names, text longer than 255 bytes raises OverflowException.
                    buff(offset) = CByte(System.Text.Encoding.Default.GetByteCount(struct.attributi_etichette(i).testo))
                    offset = offset + 1

                    tmp = System.Text.Encoding.Default.GetBytes(struct.attributi_etichette(i).testo)
                    System.Array.ConstrainedCopy(tmp, 0, buff, offset, tmp.GetUpperBound(0) + 1)
                    offset = offset + tmp.GetUpperBound(0) + 1

                Next

                tmp = Nothing

            ' These records are copied byte for byte through marshaling. The byte layout follows
            ' the structure's declared marshaling layout, so changing its fields or packing
            ' changes the stored format.
            Case "PZO_VERSION", "PZO_GRADINGLINE", _
                 "PZO_LINE", "PZO_ATTRIBUTES"

                'alloco lo spazio temporaneo per la struttura da trasformare in buffer
                pointerBuf = Marshal.AllocHGlobal(Marshal.SizeOf(struct))

                'ridimensiono la variabile buffer che conterrà i dati della struttura
                ReDim buff(Marshal.SizeOf(struct) - 1)

                ' False is passed because the block is freshly allocated and holds no earlier
                ' structure to free.
                Marshal.StructureToPtr(struct, pointerBuf, False)

                'passo tutti i byte in buff a partire dalla posizione pointerBuf
                Marshal.Copy(pointerBuf, buff, 0, Marshal.SizeOf(struct))

                'libero la memoria allocata per la struttura
                Marshal.FreeHGlobal(pointerBuf)

        End Select

        GetBufferPointerFromStructure = buff
        buff = Nothing
    End Function


End Module
