/*
 * Holds the pen and horizontal x position for drawing one separator line.
 */
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class TimeScaleRendererExternalDrawingForSeparatorLineItem
    {
        public Pen SeparatorLinePen;
        public int SeparatorLineX;
    }
}
