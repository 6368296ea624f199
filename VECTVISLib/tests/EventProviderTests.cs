/*
 * Builds the runtime's event provider for _DVectVisEvents_Event on a fake that acts as both
 * connection point container and connection point. Adding a handler advises a sink on the fake
 * under a new cookie. The test then calls the sinks directly, and checks that removing a handler
 * and disposing the provider unadvise the matching cookies.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using VECTVISLib;
using Xunit;

/// <summary>
/// The event provider as the runtime creates it for the control's events (ComEventInterface), on
/// a connection point that keeps the sinks advised on it, as the control's does.
/// </summary>
public class EventProviderTests
{
    /// <summary>
    /// The fake answers FindConnectionPoint only for the _DVectVisEvents GUID and returns null for
    /// any other interface.
    /// </summary>
    private sealed class ConnectionPoint : IConnectionPoint, IConnectionPointContainer
    {
        public readonly Dictionary<int, object> Sinks = new Dictionary<int, object>();
        private int m_lastCookie;

        public void FindConnectionPoint(ref Guid riid, out IConnectionPoint ppCP) =>
            ppCP = riid == typeof(_DVectVisEvents).GUID ? this : null;
        /// <summary>
        /// Cookies count up from 1. Here the Punto handler gets cookie 1 and the nomeFile handler
        /// gets cookie 2.
        /// </summary>
        public void Advise(object pUnkSink, out int pdwCookie) => Sinks.Add(pdwCookie = ++m_lastCookie, pUnkSink);
        /// <summary>
        /// Fails the test if a cookie is unadvised that was never advised or was already removed.
        /// </summary>
        public void Unadvise(int dwCookie) => Assert.True(Sinks.Remove(dwCookie));
        /// <summary>
        /// The provider under test does not need these members, so they throw.
        /// </summary>
        public void EnumConnectionPoints(out IEnumConnectionPoints ppEnum) => throw new NotImplementedException();
        public void GetConnectionInterface(out Guid pIID) => throw new NotImplementedException();
        public void GetConnectionPointContainer(out IConnectionPointContainer ppCPC) => throw new NotImplementedException();
        public void EnumConnections(out IEnumConnections ppEnum) => throw new NotImplementedException();
    }

    [Fact]
    public void HandlersAreAdvisedOnTheControlsEventsAndRemoveAndDisposeUnadviseThem()
    {
        var control = new ConnectionPoint();
        Type providerType = typeof(_DVectVisEvents_Event).GetCustomAttribute<ComEventInterfaceAttribute>().EventProvider;
        var provider = (_DVectVisEvents_Event)Activator.CreateInstance(providerType, control);
        var seen = new List<string>();
        _DVectVisEvents_PuntoEventHandler punto = (x, y) => seen.Add($"Punto {x} {y}");
        provider.Punto += punto;
        provider.nomeFile += nome => seen.Add($"nomeFile {nome}");

        // Both sinks receive both calls, yet only one line per event is expected. So each sink
        // forwards only the event it was advised for.
        foreach (_DVectVisEvents sink in control.Sinks.Values)
        {
            sink.Punto(1.5, -2);
            sink.nomeFile("a.plt");
        }
        Assert.Equal(new[] { "Punto 1.5 -2", "nomeFile a.plt" }, seen);

        provider.Punto -= punto;
        // Removing the Punto handler unadvised cookie 1, which leaves only cookie 2 for nomeFile.
        Assert.Equal(new[] { 2 }, control.Sinks.Keys);
        ((IDisposable)provider).Dispose();
        // Dispose runs ReleaseConnection, which unadvised the remaining cookie 2.
        Assert.Empty(control.Sinks);
    }
}
