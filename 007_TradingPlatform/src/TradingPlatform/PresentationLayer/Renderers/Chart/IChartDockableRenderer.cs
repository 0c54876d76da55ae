/*
 * A renderer that docks by DockStyle and exposes a settable size and bounding rectangle.
 */
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public interface IChartDockableRenderer
    {
        DockStyle Docking { get; set; }
        Size Size { get; set; }
        Rectangle Rectangle {get; set;}
    }
}
