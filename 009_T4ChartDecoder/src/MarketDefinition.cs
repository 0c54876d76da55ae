/*
 * Immutable record of a market's pricing setup: price increment, decimal places, price code, tick
 * value and related fields; it sorts chronologically by Time, which the handlers fill from the
 * clock.
 */
using T4;

namespace T4ChartDecoder;

public sealed class MarketDefinition : IMarketDataRecord
{
    public string MarketId { get; init; } = string.Empty;
    public DateTime TradeDate { get; init; }
    public DateTime Time { get; init; }
    public Price MinPriceIncrement { get; init; }
    public int Decimals { get; init; }
    public string PriceCode { get; init; } = string.Empty;
    public decimal TickValue { get; init; }
    public string VPT { get; init; } = string.Empty;
    public Price? MinCabPrice { get; init; }
    DateTime IMarketDataRecord.Timestamp => Time;
}
