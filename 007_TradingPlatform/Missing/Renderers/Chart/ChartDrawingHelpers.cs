// Chart centre: rounded-rectangle forms the chart's plates and "to begin" button call: the repository's
// rounded-rectangle painter (DrawingHelpers) with all corners rounded; and the trading views' drag start, and a bar
// time floored to a period.
using System;
using System.Drawing;
using DrawingHelpers;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    internal static class ChartDrawingHelpers
    {
        public static void DrawRoundRectangle(this Graphics gr, Rectangle rect, int radius, string text, Brush fill, Color textColor, Pen border, bool drawHighlight, StringFormat format, Font font)
            => gr.DrawRoundedRectangle(rect, radius, text, fill, textColor, border, drawHighlight, format, font, false, false);

        /// <summary>The time floored to a whole number of the period's length (from the zero time).</summary>
        public static DateTime FloorTo(this DateTime time, TimeSpan period)
            => period.Ticks <= 0 ? time : new DateTime(time.Ticks - time.Ticks % period.Ticks, time.Kind);
    }

    internal static class ChartVisualHelper
    {
        public static void DrawRoundedRectangle(Graphics gr, Rectangle rect, int radius, string text, Brush fill, Color textColor, Pen border, bool drawHighlight = false, StringFormat stringFormat = null, Font font = null)
            => gr.DrawRoundedRectangle(rect, radius, text, fill, textColor, border, drawHighlight, stringFormat, font, false, false);
    }

    public abstract partial class TradingToolViewBase
    {
        /// <summary>Where a price move of the view started (the screen y of the press).</summary>
        protected readonly TradingToolMovingState movingState = new TradingToolMovingState();
    }

    public class TradingToolMovingState
    {
        public int InitialPriceCoord { get; set; } = -1;
    }
}
