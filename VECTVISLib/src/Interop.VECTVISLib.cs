/*
 * Exposes the VectVis COM control to .NET. VectVisClass forwards each method call to the control
 * by its dispatch ID, and _DVectVisEvents_SinkHelper receives the control's callbacks and passes
 * them on to .NET handlers. A sink helper has one delegate field per event, and a callback from
 * the control runs only the handler held in the matching field.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;

namespace VECTVISLib
{
    [TypeLibType(TypeLibTypeFlags.FHidden)]
    [ClassInterface(ClassInterfaceType.None)]
    public sealed class _DVectVisEvents_SinkHelper : _DVectVisEvents
    {
        /// <summary>
        /// Each delegate field stays null until a handler is assigned to it. While a field is null,
        /// the matching callback does nothing.
        /// </summary>
        public _DVectVisEvents_PuntoEventHandler m_PuntoDelegate;
        public _DVectVisEvents_DimensioniEventHandler m_DimensioniDelegate;
        public _DVectVisEvents_nomeFileEventHandler m_nomeFileDelegate;
        /// <summary>
        /// The code that connects this sink can record here the value that identifies the
        /// connection; the constructor sets it to 0.
        /// </summary>
        public int m_dwCookie;

        public void Punto(double a, double b)
        {
            // Without this null check, a callback raised while no handler is assigned would throw
            // a NullReferenceException back into the control's call.
            if ((m_PuntoDelegate != null))
            {
                m_PuntoDelegate(a, b);
            }
        }

        public void Dimensioni(double a, double b)
        {
            if ((m_DimensioniDelegate != null))
            {
                m_DimensioniDelegate(a, b);
            }
        }

        public void nomeFile(string a)
        {
            if ((m_nomeFileDelegate != null))
            {
                m_nomeFileDelegate(a);
            }
        }

        /// <summary>
        /// Being internal, only code in this assembly can create sinks. Every delegate starts null,
        /// so a new sink ignores callbacks until a handler is set.
        /// </summary>
        internal _DVectVisEvents_SinkHelper()
        {
            m_dwCookie = 0;
            m_PuntoDelegate = null;
            m_DimensioniDelegate = null;
            m_nomeFileDelegate = null;
        }
    }

    /// <summary>
    /// Stands for the COM class with this CLSID, so creating it, directly or through new VectVis(),
    /// makes COM create the control. FControl marks it as an ActiveX control.
    /// </summary>
    [ComImport]
    [Guid("CEC31B43-ADAE-4596-A5F5-45B1FED78E13")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComSourceInterfaces("VECTVISLib._DVectVisEvents\0\0")]
    [TypeLibType(TypeLibTypeFlags.FCanCreate | TypeLibTypeFlags.FControl)]
    public class VectVisClass : _DVectVis, VectVis, _DVectVisEvents_Event
    {

        #region Metodi Dichiarati
        /// <summary>
        /// Each method is extern and carries the same dispatch ID as its member in _DVectVis, so
        /// the call reaches the control through IDispatch. The IDs 5 to 14 must stay equal to the
        /// interface's, or calls reach the wrong member.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(5)]
        public virtual extern int GetNumeroTipi();

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        [DispId(6)]
        public virtual extern string GetNomeTipo(int iIndice);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(7)]
        public virtual extern int CaricaFile([MarshalAs(UnmanagedType.BStr)] string nomeFiile);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(8)]
        public virtual extern int InterpretaTipo(int iIndice, double fPasX);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(9)]
        public virtual extern int SalvaVecchioStile([MarshalAs(UnmanagedType.BStr)] string filePath);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(10)]
        public virtual extern int GetNumeroPassiTipo(int index);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(11)]
        public virtual extern void AbilitaZoom(int modo);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(12)]
        public virtual extern void Percentuale(int iPercento);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(13)]
        public virtual extern void SettaFileTagliato(short iMood);

        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(14)]
        public virtual extern int CaricaFileEx([MarshalAs(UnmanagedType.BStr)] string nomeFile, double scalx, double scaly);
        #endregion

        /// <summary>
        /// These events are extern, so the runtime handles adding and removing handlers through the
        /// event provider; no field in this class stores them.
        /// </summary>
        public virtual extern event _DVectVisEvents_PuntoEventHandler Punto;

        public virtual extern event _DVectVisEvents_DimensioniEventHandler Dimensioni;

        public virtual extern event _DVectVisEvents_nomeFileEventHandler nomeFile;
    }

}
