// DOM surface: the hidden string holders the gaps renderer reads (gs.qf, ls; their texts are absent):
// each member is a marker made from its own name; no text is guessed. A font made from the marker name falls back to
// the default family.
namespace gs
{
    internal static class qf
    {
        public const string Delimiter = "{gs.qf.Delimiter}";

        public static string gbSansSerif() => "{gs.qf.gbSansSerif}";

        public static string Separator() => "{gs.qf.Separator}";
    }
}

internal static class ls
{
    public const string Evnorix_TickCount = "{ls.Evnorix_TickCount}";
    public const string Evnorix_NoTicks = "{ls.Evnorix_NoTicks}";
}

namespace TradingPlatform.PresentationLayer.Plugins
{
    public static partial class Resources
    {
        /// <summary>The localization group of the DOM surface volume renderer's settings (hidden: a marker).</summary>
        public const string General = "[Resources.General]";
    }
}

namespace TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface
{
    public partial class DomSurfaceMarketDepthAlert
    {
        /// <summary>The localization group of the alert's settings (hidden: a marker).</summary>
        private const string Group = "{DomSurfaceMarketDepthAlert.Group}";
    }
}

namespace TradingPlatform.PresentationLayer.Renderers
{
    using System.Drawing;

    internal static class DomSurfaceGraphicsExtensions
    {
        /// <summary>Fills the polygon the points outline, clipped to the area (the book panel's cumulative profile).</summary>
        public static void FillPath(this Graphics gr, Brush brush, Point[] points, Rectangle area)
        {
            if (points == null || points.Length < 3)
                return;

            var clip = gr.Clip;
            try
            {
                gr.SetClip(area, System.Drawing.Drawing2D.CombineMode.Intersect);
                gr.FillPolygon(brush, points);
            }
            finally
            {
                gr.Clip = clip;
            }
        }
    }
}
