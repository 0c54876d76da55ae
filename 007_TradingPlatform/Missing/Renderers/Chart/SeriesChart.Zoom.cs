namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public partial class SeriesChart
    {
        /// <summary>
        /// After a zoom, scrolls so the anchor bar stays where it was on screen (the zoom commands' centre and hovered-bar
        /// modes): the anchor lay (oldI1 - anchor) / oldIm of the view from the right edge, and keeps that share of the
        /// new width. Example: i1 100, width 40, anchor 80 (the middle); zoomed to width 20, i1 becomes 90.
        /// </summary>
        internal static void 낿(IScrollableChart chart, double anchor, int oldI1, double oldIm, double newIm)
        {
            if (chart?.MainWindow == null || oldIm <= 0)
                return;
            double share = (oldI1 - anchor) / oldIm;
            chart.CheckAndSeti1(anchor + share * newIm);
        }
    }
}
