// Chart info area: what src/BlockTrades/BlockTradeMarkerView draws with, written from that view: the
// marker kind and a plate helper. The trade markers' look it reads (its 냣.냣낰: the marker kind and size, the pass it is
// drawn in, the quantity/price label and the markers' icon font) is the built trades style ChartTradingToolsDrawableItem
// (the same members; the view names it, the written class deleted).
using System.Drawing;
using TradingPlatform.PresentationLayer.Plugins;

namespace 넎.넎넌
{
    /// <summary>How a trade marker is drawn: an icon glyph or a text glyph (they sit at different offsets).</summary>
    internal enum MarkerType
    {
        Icon,
        Text
    }
}

namespace 난
{
    internal static partial class 난낸
    {
        /// <summary>A plate whose background is dimmed as asked (Dim25: the back brush's colour at three quarters of its
        /// opacity; other brushes as they are).</summary>
        public static void 낿(Graphics gr, Rectangle rect, int radius, string text, Brush back, Color textColor, Pen border,
            bool rounding, StringFormat stringFormat, Font font, bool rectContainsAdjustment, bool shouldDrawText,
            TradingPlatform.BusinessLayer.TransparencyType transparency)
        {
            if (back is SolidBrush solid && transparency == TradingPlatform.BusinessLayer.TransparencyType.Dim25)
            {
                using var dimmed = new SolidBrush(Color.FromArgb(solid.Color.A * 3 / 4, solid.Color));
                낿(gr, rect, radius, text, dimmed, textColor, border, rounding, stringFormat, font, rectContainsAdjustment, shouldDrawText);
                return;
            }
            낿(gr, rect, radius, text, back, textColor, border, rounding, stringFormat, font, rectContainsAdjustment, shouldDrawText);
        }
    }
}
