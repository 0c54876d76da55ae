namespace TradingPlatform.BusinessLayer;

public enum HistoryProcessorReversalCalculationType
{
    PriceRange,
}
