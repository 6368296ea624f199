' Stand-in for DocFileTypeLib, the interop library of OLE structured storage (ole32's IStorage and
' IStream), which is not to be had here. It declares only what DXFASTM calls, laid out as ole32
' lays out its vtables and STATSTG, so the same declarations serve the real ole32 on Windows and
' the libole32.so replacement in stubs/ole32 under Mono. Every out-pointer is <Out()> ByRef:
' under Mono a plain ByRef interface parameter comes back Nothing.
Imports System.Runtime.InteropServices

Namespace DocFileTypeLib

    <ComImport(), Guid("0000000B-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IStorage
        Sub CreateStream(ByVal pwcsName As IntPtr, ByVal grfMode As Integer, ByVal reserved1 As Integer, ByVal reserved2 As Integer, <Out()> ByRef ppstm As IStream)
        Sub OpenStream(ByVal pwcsName As IntPtr, ByVal reserved1 As IntPtr, ByVal grfMode As Integer, ByVal reserved2 As Integer, <Out()> ByRef ppstm As IStream)
        Sub CreateStorage(ByVal pwcsName As IntPtr, ByVal grfMode As Integer, ByVal reserved1 As Integer, ByVal reserved2 As Integer, <Out()> ByRef ppstg As IStorage)
        Sub OpenStorage(ByVal pwcsName As IntPtr, ByVal pstgPriority As IntPtr, ByVal grfMode As Integer, ByVal snbExclude As IntPtr, ByVal reserved As Integer, <Out()> ByRef ppstg As IStorage)
    End Interface

    <ComImport(), Guid("0000000C-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IStream
        Sub Read(ByVal pv As IntPtr, ByVal cb As Integer, ByVal pcbRead As IntPtr)
        Sub Write(ByVal pv As IntPtr, ByVal cb As Integer, <Out()> ByRef pcbWritten As Integer)
        ' Seek to UnlockRegion are not called; they keep Stat at its vtable slot.
        Sub Seek(ByVal dlibMove As Long, ByVal dwOrigin As Integer, ByVal plibNewPosition As IntPtr)
        Sub SetSize(ByVal libNewSize As Long)
        Sub CopyTo(ByVal pstm As IStream, ByVal cb As Long, ByVal pcbRead As IntPtr, ByVal pcbWritten As IntPtr)
        Sub Commit(ByVal grfCommitFlags As Integer)
        Sub Revert()
        Sub LockRegion(ByVal libOffset As Long, ByVal cb As Long, ByVal dwLockType As Integer)
        Sub UnlockRegion(ByVal libOffset As Long, ByVal cb As Long, ByVal dwLockType As Integer)
        Sub Stat(ByVal pstatstg As IntPtr, ByVal grfStatFlag As Integer)
    End Interface

    <StructLayout(LayoutKind.Sequential)>
    Public Structure STATSTG
        Public pwcsName As IntPtr
        ' Pointer-sized, so cbSize starts where ULARGE_INTEGER's 8-byte alignment puts it on both
        ' 32-bit and 64-bit Windows; the element type is its low 4 bytes.
        Public type As IntPtr
        Public cbSize_LowPart As Integer
        Public cbSize_HighPart As Integer
        Public mtime As Long
        Public ctime As Long
        Public atime As Long
        Public grfMode As Integer
        Public grfLocksSupported As Integer
        Public clsid As Guid
        Public grfStateBits As Integer
        Public reserved As Integer
    End Structure

End Namespace
