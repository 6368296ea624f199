/*
 * Declares the COM contract of the VectVis control. _DVectVis lists the calls a caller makes,
 * _DVectVisEvents lists the callbacks the control makes, and the delegates give those callbacks
 * .NET signatures. VectVis joins the methods and events into one interface that can be created
 * with new, and _DVectVisEvents_Event turns the callbacks into .NET events. Both dispinterfaces
 * are dispatch-only, so each member is reached by its dispatch ID and not by its position in a
 * vtable.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;

namespace VECTVISLib
{
    /// <summary>
    /// This is the hidden default interface, and VectVis reuses its GUID, so both name the same COM
    /// interface.
    /// </summary>
    [ComImport]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [TypeLibType(TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FHidden)]
    [Guid("2138DD2E-10D5-4656-A705-6361BD0791EE")]
    public interface _DVectVis
    {
        /// <summary>
        /// The control finds members by these dispatch IDs, 5 through 14. The order of declaration
        /// does not matter, but changing a number sends calls to a different member.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(5)]
        int GetNumeroTipi();

        /// <summary>
        /// The BSTR return value is converted to a .NET string, so the caller gets no pointer to
        /// free.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(6)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string GetNomeTipo(int iIndice);

        /// <summary>
        /// The marshaler passes the string to the control as a BSTR, which it allocates for the
        /// call and frees afterward.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(7)]
        int CaricaFile([MarshalAs(UnmanagedType.BStr)] string nomeFiile);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(8)]
        int InterpretaTipo(int iIndice, double fPasX);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(9)]
        int SalvaVecchioStile([MarshalAs(UnmanagedType.BStr)] string filePath);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(10)]
        int GetNumeroPassiTipo(int index);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(11)]
        void AbilitaZoom(int modo);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(12)]
        void Percentuale(int iPercento);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(13)]
        void SettaFileTagliato(short iMood);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(14)]
        int CaricaFileEx([MarshalAs(UnmanagedType.BStr)] string nomeFile, double scalx, double scaly);
    }

    /// <summary>
    /// This is the outgoing interface that the control calls on each connected sink, and
    /// _DVectVisEvents_SinkHelper implements it. Its dispatch IDs must match the ones the control
    /// raises.
    /// </summary>
    [ComImport]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [TypeLibType(TypeLibTypeFlags.FDispatchable)]
    [Guid("E7031C5B-8844-4DFD-99E9-D831AD52318B")]
    public interface _DVectVisEvents
    {
        /// <summary>
        /// IDs 1 to 3 can overlap nothing in _DVectVis, because dispatch IDs are scoped to their
        /// own interface.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(1)]
        void Punto(double x, double y);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(2)]
        void Dimensioni(double dimx, double dimy);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(3)]
        void nomeFile([MarshalAs(UnmanagedType.BStr)] string nome);
    }

    /// <summary>
    /// The coclass interface: the control's methods and its events, created as VectVisClass.
    /// </summary>
    [ComImport]
    [Guid("2138DD2E-10D5-4656-A705-6361BD0791EE")]
    [CoClass(typeof(VectVisClass))]
    public interface VectVis : _DVectVis, _DVectVisEvents_Event
    {
    }

    /// <summary>
    /// The control's events as .NET events; the runtime hands each add and remove to
    /// _DVectVisEvents_EventProvider, which advises one sink per handler on the control's
    /// connection point.
    /// </summary>
    [ComEventInterface(typeof(_DVectVisEvents), typeof(_DVectVisEvents_EventProvider))]
    [TypeLibType(TypeLibTypeFlags.FHidden)]
    [ComVisible(false)]
    public interface _DVectVisEvents_Event
    {
        /// <summary>
        /// Each event here matches one member of _DVectVisEvents by name and parameter list.
        /// </summary>
        event _DVectVisEvents_PuntoEventHandler Punto;
        event _DVectVisEvents_DimensioniEventHandler Dimensioni;
        event _DVectVisEvents_nomeFileEventHandler nomeFile;
    }

    /// <summary>
    /// These delegates are not COM-visible, so they exist only on the .NET side and the control
    /// never sees them.
    /// </summary>
    [ComVisible(false)]
    public delegate void _DVectVisEvents_PuntoEventHandler(double x, double y);

    [ComVisible(false)]
    public delegate void _DVectVisEvents_DimensioniEventHandler(double dimx, double dimy);

    /// <summary>
    /// The BStr marshaling here mirrors the nomeFile callback, so the name reaches handlers as a
    /// .NET string.
    /// </summary>
    [ComVisible(false)]
    public delegate void _DVectVisEvents_nomeFileEventHandler([MarshalAs(UnmanagedType.BStr)] string nome);
}
