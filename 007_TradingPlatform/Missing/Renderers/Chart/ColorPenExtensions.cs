// Chart centre: the pen of a colour, width and line style as an extension of the colour (the VWAP band's
// form of Utils.ProcessPen).
using System.Drawing;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    internal static class ColorPenExtensions
    {
        public static Pen ProcessPen(this Color color, int width, LineStyle lineStyle) => Utils.ProcessPen(color, width, lineStyle);
    }
}
