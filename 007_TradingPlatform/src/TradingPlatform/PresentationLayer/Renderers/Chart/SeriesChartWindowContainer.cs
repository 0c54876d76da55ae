/*
 * Lays out a series chart container with the zoom control at the bottom left and the scroller to
 * its right whenever either one is visible, then passes the rest of the area to the base layout.
 * With an 800x400 area and a zoom 50 px wide, the scroller gets (50, 380, 748, 20), the zoom (0,
 * 382, 50, 23), and the windows 800x390.
 */
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

public class SeriesChartWindowContainer : ChartWindowDockableContainer
{
    public ChartScrollerRenderer scrollerRenderer;
    public ChartZoomRenderer zoomRenderer;
    public SeriesChartWindowContainer()
    {
    }

    public override void LayoutWindows()
    {
        int zWidth = zoomRenderer.Width;
        var rect = Rectangle;
        if (scrollerRenderer.Visible || zoomRenderer.Visible)
        {
            int scrHeight = 10;
            scrollerRenderer.Rectangle.X = zWidth;
            scrollerRenderer.Rectangle.Y = rect.Height - 20;
            scrollerRenderer.Rectangle.Width = rect.Width - zWidth - 2;
            scrollerRenderer.Rectangle.Height = 20;

            zoomRenderer.Rectangle.X = 0;
            zoomRenderer.Rectangle.Y = rect.Height - 20 + 2;
            zoomRenderer.Rectangle.Width = zWidth;
            zoomRenderer.Rectangle.Height = 23;
            // Only scrHeight (10 px) is removed from the height handed to the windows, although
            // the scroller rectangle is 20 px tall.
            rect = new Rectangle(rect.X, rect.Y, rect.Width, rect.Height - scrHeight);
        }
        base.LayoutWindows(rect);
    }
}
