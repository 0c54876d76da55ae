// the option analyser chart's absent pieces, written from their callers.
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Plugins.Renderers.OptionsAnalyserChart
{
    /// <summary>Keys and label texts of the analyser's info window (texts absent: markers made from the names).</summary>
    internal static class Localization
    {
        public const string PnLLocalizationKey = "PnL";
        public const string InnerValue = "Inner";
        public const string DeltaLocalizationKey = "Delta";
        public const string GammaLocalizationKey = "Gamma";
        public const string ThetaLocalizationKey = "Theta";
        public const string VegaLocalizationKey = "Vega";
        public const string RhoLocalizationKey = "Rho";
        public const string PnLLocalization = "{Localization.PnLLocalization}";
        public const string InnerLocalization = "{Localization.InnerLocalization}";
        public const string DeltaLocalization = "{Localization.DeltaLocalization}";
        public const string GammaLocalization = "{Localization.GammaLocalization}";
        public const string ThetaLocalization = "{Localization.ThetaLocalization}";
        public const string VegaLocalization = "{Localization.VegaLocalization}";
        public const string RhoLocalization = "{Localization.RhoLocalization}";
        public const string DurationLocalization = "{Localization.DurationLocalization}";
    }

    public partial class SimpleInfoWindowRenderer
    {
        /// <summary>Sets the value text of the item with this key.</summary>
        public void SetValue(string key, string value)
        {
            foreach (SimpleInfoWindowItem item in InfoItems)
                if (item.Key == key)
                    item.Value = value;
        }

        /// <summary>Sets the value colour of the item with this key.</summary>
        public void SetValueColor(string key, Color color)
        {
            foreach (SimpleInfoWindowItem item in InfoItems)
                if (item.Key == key)
                    item.ValueColor = color;
        }
    }

    /// <summary>Paints the info window's box: fill, border and an optional centred text.</summary>
    internal static class ChartPaintHelper
    {
        public static void DrawFilledRectangleByPoints(Graphics gr, Rectangle rect, int radius, string text, Brush brush, Color textColor, Pen pen, bool bold, object tag, Font font)
        {
            if (brush != null)
                gr.FillRectangle(brush, rect);
            if (pen != null)
                gr.DrawRectangle(pen, rect);
            if (!string.IsNullOrEmpty(text))
                using (var textBrush = new SolidBrush(textColor))
                    gr.DrawString(text, font, textBrush, rect);
        }
    }
}
