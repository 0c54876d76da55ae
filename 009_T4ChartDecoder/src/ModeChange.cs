/*
 * Immutable record of a market switching to a new MarketMode at Time, which is also its
 * chronological sort key.
 */
using T4;

namespace T4ChartDecoder;

public sealed class ModeChange : IMarketDataRecord
{
    public string MarketId { get; init; } = string.Empty;
    public DateTime TradeDate { get; init; }
    public DateTime Time { get; init; }
    public MarketMode MarketMode { get; init; }
    DateTime IMarketDataRecord.Timestamp => Time;
}
