/*
 * Describes and checks chart history types for a symbol and aggregation. Format returns the type's
 * description, or for Default describes the type the symbol effectively uses. IsAllowed checks a
 * type against the symbol's allowed types for either tick or time aggregation.
 */
using System.Linq;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Extensions
{
    public static class ChartHistoryTypeExtensions
    {
        public static string Format(this ChartHistoryType chartHistoryType, Symbol symbol, HistoryAggregation aggregation)
        {
            // Every type other than Default returns its description directly.
            if (chartHistoryType != ChartHistoryType.Default)
                return chartHistoryType.GetDescription();

            var historyType = symbol.HistoryType;
            // For example, a symbol with Bid history shows MarketDepth on a one-tick aggregation
            // and Bid on a time aggregation. A LastAndVolume symbol keeps LastAndVolume in both
            // cases.
            if (historyType != HistoryType.LastAndVolume && aggregation.IsOneTick())
                historyType = HistoryType.MarketDepth;

            return $"{g.qf.넌냶()}{historyType.GetDescription()}{g.qf.냬()}";
        }

        public static bool IsAllowed(this ChartHistoryType chartHistoryType, Symbol symbol, HistoryAggregation aggregation)
        {
            // A null or closed symbol allows no type at all, Default included.
            if (symbol is null || symbol.State == BusinessObjectState.Closed)
                return false;

            var isTick = aggregation.IsOneTick();
            // Tick and time aggregations read separate allowed lists from the symbol's history
            // metadata.
            var allowedTypes = isTick ? symbol.HistoryMetadata.AllowedHistoryTypesHistoryAggregationTick : symbol.HistoryMetadata.AllowedHistoryTypesHistoryAggregationTime;

            // ByAsk, ByBid and ByBidAskAverage are valid only on time aggregation, and ByBidAsk
            // only on tick aggregation. ByTrades and ByMark are valid on either when listed.
            // Default is allowed for any open symbol, and any other value is rejected.
            return chartHistoryType switch
            {
                ChartHistoryType.ByAsk => allowedTypes.Contains(HistoryType.Ask) && !isTick,
                ChartHistoryType.ByBid => allowedTypes.Contains(HistoryType.Bid) && !isTick,
                ChartHistoryType.ByTrades => allowedTypes.Contains(HistoryType.LastAndVolume),
                ChartHistoryType.ByMark => allowedTypes.Contains(HistoryType.Mark),
                ChartHistoryType.ByBidAskAverage => allowedTypes.Contains(HistoryType.BidAskAverage) && !isTick,
                ChartHistoryType.ByBidAsk => allowedTypes.Contains(HistoryType.MarketDepth) && isTick,
                ChartHistoryType.Default => true,
                _ => false
            };
        }
    }
}
