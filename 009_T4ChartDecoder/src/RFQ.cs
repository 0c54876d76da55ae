/*
 * Immutable record with a quantity, a BidOffer side and a price that may be absent; Time is its
 * chronological sort key.
 */
using T4;

namespace T4ChartDecoder;

public sealed class RFQ : IMarketDataRecord
{
    public string MarketId { get; init; } = string.Empty;
    public DateTime TradeDate { get; init; }
    public DateTime Time { get; init; }
    public Price? Price { get; init; }
    public int Quantity { get; init; }
    public BidOffer Side { get; init; }
    DateTime IMarketDataRecord.Timestamp => Time;
}
