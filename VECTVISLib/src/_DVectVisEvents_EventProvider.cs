/*
 * Bridges .NET event subscription to a COM connection point. The object passed to the constructor
 * acts as the container, and on the first subscription it is asked for the connection point of the
 * _DVectVisEvents interface. Every add_ call creates a fresh _DVectVisEvents_SinkHelper, advises
 * it on that point, keeps the returned cookie on the helper and stores the handler in the slot for
 * its event, so each subscription is its own COM connection. Every remove_ call unadvises the
 * first helper holding an equal delegate, and removing the last helper releases the point so a
 * later add starts over through Init.
 */
namespace VECTVISLib
{
    using System;
    using System.Collections;
    using System.Runtime.InteropServices;
    using System.Threading;
using System.Runtime.InteropServices.ComTypes;

    internal sealed partial class _DVectVisEvents_EventProvider : _DVectVisEvents_Event, IDisposable
    {
        /// <summary>
        /// Set once by the constructor; Init queries it again each time the connection point has
        /// been dropped.
        /// </summary>
        private IConnectionPointContainer m_ConnectionPointContainer;
        /// <summary>
        /// Holds one sink helper per live subscription across all three events; null before the
        /// first add and after the last remove.
        /// </summary>
        private ArrayList m_aEventSinkHelpers;
        /// <summary>
        /// Null until the first add and again after the last remove; the add_ methods test it to
        /// decide whether Init must run.
        /// </summary>
        private IConnectionPoint m_ConnectionPoint;
        /// <summary>
        /// Looks up the point by the GUID attached to the _DVectVisEvents type and starts an empty
        /// helper list; callers hold the lock and call it only when m_ConnectionPoint is null, so
        /// any earlier list is replaced, not merged.
        /// </summary>
        private void Init()
        {
            Guid ifaceId = typeof(_DVectVisEvents).GUID;
            this.m_ConnectionPointContainer.FindConnectionPoint(ref ifaceId, out this.m_ConnectionPoint);
            this.m_aEventSinkHelpers = new ArrayList();
        }
        public void add_Punto(_DVectVisEvents_PuntoEventHandler handler)
        {
            bool lockTaken = false;
            try
            {
                // The ref overload sets lockTaken only once the monitor is held, so the finally
                // block never exits a lock it did not take.
                Monitor.Enter(this, ref lockTaken);
                if (this.m_ConnectionPoint == null)
                {
                    this.Init();
                }
                // A new helper per handler means adding the same delegate twice gives two advises
                // with separate cookies.
                _DVectVisEvents_SinkHelper sinkHelper = new _DVectVisEvents_SinkHelper();
                // The cookie is written straight into the helper, and remove_Punto later passes
                // that cookie to Unadvise.
                this.m_ConnectionPoint.Advise(sinkHelper, out sinkHelper.m_dwCookie);
                sinkHelper.m_PuntoDelegate = handler;
                this.m_aEventSinkHelpers.Add(sinkHelper);
            }
            finally
            {
                if (lockTaken)
                {
                    Monitor.Exit(this);
                }
            }
        }

        public void remove_Punto(_DVectVisEvents_PuntoEventHandler handler)
        {
            bool lockTaken = false;
            try
            {
                Monitor.Enter(this, ref lockTaken);
                // Null here means nothing was ever added or the last subscription was already
                // removed, so the call does nothing.
                if (this.m_aEventSinkHelpers != null)
                {
                    // Count is read before any removal; with one helper, count is 1, the match is
                    // removed, and the test below sees 1 <= 1 and tears the connection down.
                    int count = this.m_aEventSinkHelpers.Count;
                    int index = 0;
                    if (0 < count)
                    {
                        do
                        {
                            _DVectVisEvents_SinkHelper helper = (_DVectVisEvents_SinkHelper) this.m_aEventSinkHelpers[index];
                            // Delegate equality compares target and method, so only a handler for
                            // the same method on the same object matches; helpers made for other
                            // events have null here and are skipped.
                            if ((helper.m_PuntoDelegate != null) && helper.m_PuntoDelegate.Equals(handler))
                            {
                                this.m_aEventSinkHelpers.RemoveAt(index);
                                this.m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                // Counts helpers of every event, not only Punto ones: with one
                                // Punto and one nomeFile helper, count is 2 and the point stays
                                // open after this removal.
                                if (count <= 1)
                                {
                                    Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                    this.m_ConnectionPoint = null;
                                    this.m_aEventSinkHelpers = null;
                                }
                                // Only the first match is removed, so a handler added twice needs
                                // two removes.
                                break;
                            }
                            index++;
                        }
                        while (index < count);
                    }
                }
            }
            finally
            {
                if (lockTaken)
                {
                    Monitor.Exit(this);
                }
            }
        }

        /// <summary>
        /// Same pattern as add_Punto, storing the handler in the Dimensioni slot of a new helper.
        /// </summary>
        public void add_Dimensioni(_DVectVisEvents_DimensioniEventHandler handler)
        {
            bool lockTaken = false;
            try
            {
                Monitor.Enter(this, ref lockTaken);
                if (this.m_ConnectionPoint == null)
                {
                    this.Init();
                }
                _DVectVisEvents_SinkHelper sinkHelper = new _DVectVisEvents_SinkHelper();
                this.m_ConnectionPoint.Advise(sinkHelper, out sinkHelper.m_dwCookie);
                sinkHelper.m_DimensioniDelegate = handler;
                this.m_aEventSinkHelpers.Add(sinkHelper);
            }
            finally
            {
                if (lockTaken)
                {
                    Monitor.Exit(this);
                }
            }
        }

        /// <summary>
        /// Mirrors remove_Punto but matches on the Dimensioni delegate; because the list and
        /// connection point are shared, removing the final helper of any event closes the point for
        /// all events.
        /// </summary>
        public void remove_Dimensioni(_DVectVisEvents_DimensioniEventHandler handler)
        {
            bool lockTaken = false;
            try
            {
                Monitor.Enter(this, ref lockTaken);
                if (this.m_aEventSinkHelpers != null)
                {
                    int count = this.m_aEventSinkHelpers.Count;
                    int index = 0;
                    if (0 < count)
                    {
                        do
                        {
                            _DVectVisEvents_SinkHelper helper = (_DVectVisEvents_SinkHelper) this.m_aEventSinkHelpers[index];
                            if ((helper.m_DimensioniDelegate != null) && helper.m_DimensioniDelegate.Equals(handler))
                            {
                                this.m_aEventSinkHelpers.RemoveAt(index);
                                this.m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                if (count <= 1)
                                {
                                    Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                    this.m_ConnectionPoint = null;
                                    this.m_aEventSinkHelpers = null;
                                }
                                break;
                            }
                            index++;
                        }
                        while (index < count);
                    }
                }
            }
            finally
            {
                if (lockTaken)
                {
                    Monitor.Exit(this);
                }
            }
        }

        /// <summary>
        /// Same pattern as add_Punto, for the nomeFile event.
        /// </summary>
        public void add_nomeFile(_DVectVisEvents_nomeFileEventHandler handler)
        {
            bool lockTaken = false;
            try
            {
                Monitor.Enter(this, ref lockTaken);
                if (this.m_ConnectionPoint == null)
                {
                    this.Init();
                }
                _DVectVisEvents_SinkHelper sinkHelper = new _DVectVisEvents_SinkHelper();
                this.m_ConnectionPoint.Advise(sinkHelper, out sinkHelper.m_dwCookie);
                sinkHelper.m_nomeFileDelegate = handler;
                this.m_aEventSinkHelpers.Add(sinkHelper);
            }
            finally
            {
                if (lockTaken)
                {
                    Monitor.Exit(this);
                }
            }
        }

        /// <summary>
        /// Mirrors remove_Punto, matching on the nomeFile delegate.
        /// </summary>
        public void remove_nomeFile(_DVectVisEvents_nomeFileEventHandler handler)
        {
            bool lockTaken = false;
            try
            {
                Monitor.Enter(this, ref lockTaken);
                if (this.m_aEventSinkHelpers != null)
                {
                    int count = this.m_aEventSinkHelpers.Count;
                    int index = 0;
                    if (0 < count)
                    {
                        do
                        {
                            _DVectVisEvents_SinkHelper helper = (_DVectVisEvents_SinkHelper) this.m_aEventSinkHelpers[index];
                            if ((helper.m_nomeFileDelegate != null) && helper.m_nomeFileDelegate.Equals(handler))
                            {
                                this.m_aEventSinkHelpers.RemoveAt(index);
                                this.m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                if (count <= 1)
                                {
                                    Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                    this.m_ConnectionPoint = null;
                                    this.m_aEventSinkHelpers = null;
                                }
                                break;
                            }
                            index++;
                        }
                        while (index < count);
                    }
                }
            }
            finally
            {
                if (lockTaken)
                {
                    Monitor.Exit(this);
                }
            }
        }

        /// <summary>
        /// The cast throws InvalidCastException if the object does not implement
        /// IConnectionPointContainer; no connection point is looked up until the first add.
        /// </summary>
        public _DVectVisEvents_EventProvider(object container)
        {
            this.m_ConnectionPointContainer = (IConnectionPointContainer) container;
        }

        /// <summary>
        /// Hands teardown to ReleaseConnection, then tells the garbage collector that no finalizer
        /// run is needed for this instance.
        /// </summary>
        public void Dispose()
        {
            this.ReleaseConnection();
            GC.SuppressFinalize(this);
        }
    }
}
