/*
 * Holds the hover details read by the DOM surface info window rows: time ticks, price, optional
 * size and history entries.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface
{
    public class DomSurfaceInfoItem
    {
        public long HoverWindowXValue { get; init; }

        public double HoverWindowYValue { get; init; }

        public double? HoveredSize { get; init; }

        public DomSurfaceHistoryItem[] HistoryItems { get; init; }
    }
}
