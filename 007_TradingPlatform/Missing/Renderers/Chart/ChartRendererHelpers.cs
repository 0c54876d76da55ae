// Chart centre: small helpers the chart renderers call and no file defines: number formats built from a
// decimals count (NDT), the localization category of balloon hints
// (TranslationSource), the tools a click can select (IClickSelectableTool), and the spread renderer's marks-only
// variant (it offers no line-to-current marker).
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    internal static class NDT
    {
        /// <summary>A fixed-point number format with the given decimals ("N2").</summary>
        public static string N(int decimals) => "N" + decimals;

        /// <summary>A literal part of a format or text, as it is.</summary>
        public static string I(string text) => text;
    }

    internal static class TranslationSource
    {
        public const string BaloonHint = "BaloonHint";
    }

    /// <summary>A tool selected by a click on it (not only by its points).</summary>
    internal interface IClickSelectableTool
    {
        bool IsSelectCheck(int x, int y, Rectangle screenRect);
    }

    /// <summary>The spread renderer drawing marks only: its marker choices leave out the line to the current price.</summary>
    public class ChartSpreadRendererMarks : ChartSpreadRenderer
    {
        public ChartSpreadRendererMarks(Chart chart)
            : base(chart)
        {
        }
    }
}
