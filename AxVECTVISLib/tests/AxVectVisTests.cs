/*
 * Checks that the three events fired through an AxVectVisEventMulticaster reach the wrapper's
 * handlers in call order, with the wrapper as sender. Also checks that a method called before any
 * control exists throws InvalidActiveXStateException.
 */
using System.Collections.Generic;
using System.Windows.Forms;
using AxVECTVISLib;
using Xunit;

public class AxVectVisTests
{
    [Fact]
    public void EventsFiredThroughTheMulticasterReachTheWrapperHandlersWithTheWrapperAsSender()
    {
        var viewer = new AxVectVis();
        var seen = new List<string>();
        // Each entry ends in True only if the handler received this exact viewer as sender.
        viewer.OnPunto += (sender, e) => seen.Add($"Punto {e.x} {e.y} {ReferenceEquals(sender, viewer)}");
        viewer.OnDimensioni += (sender, e) => seen.Add($"Dimensioni {e.dimx} {e.dimy} {ReferenceEquals(sender, viewer)}");
        viewer.OnnomeFile += (sender, e) => seen.Add($"nomeFile {e.nome} {ReferenceEquals(sender, viewer)}");

        var sink = new AxVectVisEventMulticaster(viewer);
        sink.Punto(1.5, -2);
        sink.Dimensioni(640, 480);
        sink.nomeFile("a.plt");

        Assert.Equal(new[] { "Punto 1.5 -2 True", "Dimensioni 640 480 True", "nomeFile a.plt True" }, seen);
    }

    [Fact]
    public void MethodWithoutTheControlRaisesInvalidActiveXState()
    {
        // This viewer is never put on a form, and the assertion relies on ocx being null here.
        var viewer = new AxVectVis();

        var e = Assert.Throws<AxHost.InvalidActiveXStateException>(() => viewer.GetNumeroTipi());

        // The method name given to the exception's constructor appears in its text.
        Assert.Contains("GetNumeroTipi", e.ToString());
    }
}
