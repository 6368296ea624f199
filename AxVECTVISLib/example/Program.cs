using System;
using System.Windows.Forms;
using AxVECTVISLib;

// Puts an AxVectVis on a form and plays the control's part: the native VectVis renderer is not to
// be had here, so the events are fired through AxVectVisEventMulticaster as the control's
// connection point would fire them, and each handler prints what it receives.
static class Program
{
    [STAThread]
    static void Main()
    {
        var form = new Form { Text = "VectVis" };
        var viewer = new AxVectVis();
        form.Controls.Add(viewer);

        viewer.OnPunto += (sender, e) => Console.WriteLine($"OnPunto x={e.x} y={e.y} sender={sender.GetType().Name}");
        viewer.OnDimensioni += (sender, e) => Console.WriteLine($"OnDimensioni dimx={e.dimx} dimy={e.dimy} sender={sender.GetType().Name}");
        viewer.OnnomeFile += (sender, e) => Console.WriteLine($"OnnomeFile nome={e.nome} sender={sender.GetType().Name}");

        var connectionPoint = new AxVectVisEventMulticaster(viewer);
        connectionPoint.Punto(12.5, 40);
        connectionPoint.Dimensioni(800, 600);
        connectionPoint.nomeFile("piece.plt");

        try
        {
            viewer.CaricaFile("piece.plt");
        }
        catch (AxHost.InvalidActiveXStateException e)
        {
            Console.WriteLine($"CaricaFile: {e.GetType().Name} ({e.ToString().Split('\n')[0]})");
        }
    }
}
