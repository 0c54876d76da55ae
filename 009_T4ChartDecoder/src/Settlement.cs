/*
 * Immutable record of a settlement price with a held flag and an optional held settlement price,
 * keyed chronologically by Time.
 */
using T4;

namespace T4ChartDecoder;

public sealed class Settlement : IMarketDataRecord
{
    public string MarketId { get; init; } = string.Empty;
    public DateTime TradeDate { get; init; }
    public DateTime Time { get; init; }
    public Price SettlementPrice { get; init; }
    public Price? HeldSettlementPrice { get; init; }
    public bool IsHeld { get; init; }
    DateTime IMarketDataRecord.Timestamp => Time;
}
