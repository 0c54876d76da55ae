/*
 * Lays out a diagram container that reserves a bottom strip for a scroller and a zoom control when
 * both are visible, then lays out the windows in the space left. With an 800x400 area, the
 * scroller gets (0, 380, 748, 20), the zoom (761, 384, 39, 20), and the windows 800x374.
 */
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

public class DiagramWindowContainer : ChartWindowDockableContainer
{
    /// <summary>
    /// Both renderers must be assigned before LayoutWindows runs, because it reads their Visible
    /// flags without a null check.
    /// </summary>
    public ChartScrollerRenderer scrollerRenderer;
    public ChartZoomRenderer zoomRenderer;
    public DiagramWindowContainer()
    {
    }

    public override void LayoutWindows()
    {
        int zWidth = 39;
        var rect = Rectangle;
        if (scrollerRenderer.Visible && zoomRenderer.Visible)
        {
            scrollerRenderer.Rectangle.X = 0;
            scrollerRenderer.Rectangle.Y = rect.Height - 20;
            scrollerRenderer.Rectangle.Width = rect.Width - zWidth - 13;
            scrollerRenderer.Rectangle.Height = 20;

            zoomRenderer.Rectangle.X = rect.Width - zWidth;
            zoomRenderer.Rectangle.Y = rect.Height - 20 + 4;
            zoomRenderer.Rectangle.Width = zWidth;
            zoomRenderer.Rectangle.Height = 20;
            rect = new Rectangle(rect.X, rect.Y, rect.Width, rect.Height - 20 - 6);
        }
        base.LayoutWindows(rect);
    }
}
