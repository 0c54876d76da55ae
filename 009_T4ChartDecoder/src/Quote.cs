/*
 * Immutable record of a bid price and an ask price with their sizes for one market at one moment;
 * Time is its chronological sort key.
 */
using T4;

namespace T4ChartDecoder;

public sealed class Quote : IMarketDataRecord
{
    public string MarketId { get; init; } = string.Empty;
    public DateTime TradeDate { get; init; }
    public DateTime Time { get; init; }
    public Price BidPrice { get; init; }
    public Price AskPrice { get; init; }
    public int BidSize { get; init; }
    public int AskSize { get; init; }
    DateTime IMarketDataRecord.Timestamp => Time;
}
