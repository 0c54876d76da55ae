/*
 * Holds one candidate time-scale label: its separator type, which selects its draw bucket and
 * boldness; the pixel span that TryReserveSpace may clamp; its text; its center X; and its session
 * name.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    using TradingPlatform.BusinessLayer;

    public class ChartTimeScaleRendererItem
    {
        public DateSeparatorType DateSeparatorType;
        public int LeftBorder;
        public int RightBorder;
        public string Text;
        public int X;
        public string SessionName;

        public ChartTimeScaleRendererItem(DateSeparatorType dateSeparatorType, int LeftBorder, int RightBorder, string Text, int x)
        {
            this.DateSeparatorType = dateSeparatorType;
            this.LeftBorder = LeftBorder;
            this.RightBorder = RightBorder;
            this.Text = Text;
            X = x;
        }
    }
}
