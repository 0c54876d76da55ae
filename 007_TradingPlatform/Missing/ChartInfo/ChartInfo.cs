// Chart info area: the pieces src/ChartInfo (the info window's item components: the line at the
// top, the line at the bottom, the floating box) names and the repository does not hold, written from their callers.
// Joined: the components' columns `ItemColumn` are the info window's items `InfoWindowCore.InfoWindowItem` (label,
// formatted value, visibility, id, header flag; the chart's InfoWindowRenderer hands them over), the header columns
// `RangesWithHeaderItem` are the items' header marker `난.RangesWithHeaderItem` (date and time: sort index, label drawn or not).
global using ItemColumn = InfoWindowCore.InfoWindowItem;
global using RangesWithHeaderItem = 난.RangesWithHeaderItem;

namespace ChartInfo.Text
{
    /// <summary>The components' fixed texts.</summary>
    internal static class TextLiterals
    {
        /// <summary>The text of an item without a value: the items' own no-value text (InfoWindowItem.GetFormattedValue's).</summary>
        public static string NO_VALUE_LABEL => g.qf.낣냔();

        /// <summary>The background boxes' caption: none (the rows are drawn over the box; the boxes are drawn without a
        /// string format, so no caption would be drawn anyway).</summary>
        public static readonly string backGround = string.Empty;
    }
}

namespace ChartInfo.Common
{
    /// <summary>A thing laid out in a rectangle of the chart window (the components' base).</summary>
    internal abstract class Rectanglenator
    {
    }
}

namespace ChartInfo.Base
{
    /// <summary>An info window component as the chart's info window renderer uses it: its bounds (set when drawn, moved
    /// by the renderer when the panel is dragged), the hover flag and the drawing of the items.</summary>
    internal interface IInfoComponent
    {
        System.Drawing.Rectangle Bounds { get; set; }
        bool Hover { get; set; }
        void Draw(System.Drawing.Graphics g, TradingPlatform.PresentationLayer.Renderers.Chart.ChartWindow w, System.Collections.Generic.List<ItemColumn> values);
    }
}
