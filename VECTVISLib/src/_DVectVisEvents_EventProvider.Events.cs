namespace VECTVISLib
{
    using System;
    using System.Runtime.InteropServices;
    using System.Threading;

    /// <summary>
    /// The provider's other part: the events of _DVectVisEvents_Event joined to the add_ and
    /// remove_ methods, and the release of the connection, which the finalizer and Dispose run.
    /// </summary>
    internal sealed partial class _DVectVisEvents_EventProvider
    {
        event _DVectVisEvents_PuntoEventHandler _DVectVisEvents_Event.Punto
        {
            add { this.add_Punto(value); }
            remove { this.remove_Punto(value); }
        }

        event _DVectVisEvents_DimensioniEventHandler _DVectVisEvents_Event.Dimensioni
        {
            add { this.add_Dimensioni(value); }
            remove { this.remove_Dimensioni(value); }
        }

        event _DVectVisEvents_nomeFileEventHandler _DVectVisEvents_Event.nomeFile
        {
            add { this.add_nomeFile(value); }
            remove { this.remove_nomeFile(value); }
        }

        ~_DVectVisEvents_EventProvider()
        {
            this.ReleaseConnection();
        }

        /// <summary>
        /// Unadvises every sink still attached and releases the connection point.
        /// </summary>
        private void ReleaseConnection()
        {
            bool lockTaken = false;
            try
            {
                Monitor.Enter(this, ref lockTaken);
                if (this.m_ConnectionPoint != null)
                {
                    foreach (_DVectVisEvents_SinkHelper helper in this.m_aEventSinkHelpers)
                    {
                        this.m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                    }
                    Marshal.ReleaseComObject(this.m_ConnectionPoint);
                    this.m_ConnectionPoint = null;
                    this.m_aEventSinkHelpers = null;
                }
            }
            catch (Exception)
            {
            }
            finally
            {
                if (lockTaken)
                {
                    Monitor.Exit(this);
                }
            }
        }
    }
}
