/*
 * Keeps a second diagram window aligned with the window it is drawn in. On each draw it copies the
 * host window's visible X range into the overlay window, then lets the overlay draw itself into
 * the same graphics. Nothing happens when there is no overlay, when the renderer is hidden, or
 * when the host is not a EvnorixChartDiagramWindow.
 */
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Xml.Serialization;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Scripts.Dynamic;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Overaly window, which has the same position on the diagram.
    /// </summary>
    public class EvnorixDiagramOverlayRenderer : ChartBaseRenderer
    {
        public ChartWindow OverlayWindow;
        
        public EvnorixDiagramOverlayRenderer()
        {
        }

        public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
        {
            if (OverlayWindow == null || !Visible)
                return;

            var diagWindow = window as EvnorixChartDiagramWindow;
            if (diagWindow == null)
                return;

            // Hard cast: an OverlayWindow that is not a EvnorixChartDiagramWindow throws here.
            var evnorixWindowOverlay = (EvnorixChartDiagramWindow)OverlayWindow;
            // The range is copied on every draw, so panning the host moves the overlay with it.
            evnorixWindowOverlay.SetMinMaxX(diagWindow.FminFloatX, diagWindow.FmaxFloatX, true);
            OverlayWindow.Draw(gr, windowsContainer, advParams);
        }
    }
}
