// Chart centre: the chart utilities' forms the renderers call and the class lacks: a pen of a colour (and
// width) in a solid line, and a label's rounded background (the repository's rounded-rectangle painter, all corners).
using System.Drawing;
using DrawingHelpers;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public partial class Utils
    {
        public static Pen ProcessPen(Color color, int width = 1) => ProcessPen(color, width, LineStyle.Solid);

        public static void DrawLabelBack(Graphics gr, Rectangle rect, int radius, string text, Brush back, Color textColor, Pen border)
            => gr.DrawRoundedRectangle(rect, radius, text, back, textColor, border, false, StringFormatCenterCenter, Resources.Fonts?.Regular1125F, false, false);
    }
}
