/*
 * Pairs a zone rectangle with a hover flag and click callback.
 */
using System;
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class ChartEventTradingRendererRectangleZone
    {
        public Rectangle Rectangle;
        public bool Hovered;

        public Action ClickAction;
    }
}
