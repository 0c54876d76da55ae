/*
 * Adds last buy and last sell sizes, as settable doubles, to a DOM surface history item.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface
{
    public class DomSurfaceAggregatedHistoryItem : DomSurfaceHistoryItem
    {
        public double BuyLastSize { get; set; }
        public double SellLastSize { get; set; }
    }
}
