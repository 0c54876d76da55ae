/*
 * Immutable record of one aggregated price bar with open, high, low and close prices, and with
 * volume and trade counts split by bid and offer; its chronological sort key is the bar's start
 * Time.
 */
using T4;

namespace T4ChartDecoder;

public sealed class Bar : IMarketDataRecord
{
    public string MarketId { get; init; } = string.Empty;
    public DateTime TradeDate { get; init; }
    public DateTime Time { get; init; }
    public DateTime CloseTime { get; init; }
    public Price Open { get; init; }
    public Price High { get; init; }
    public Price Low { get; init; }
    public Price Close { get; init; }
    public int Volume { get; init; }
    public int VolumeAtBid { get; init; }
    public int VolumeAtOffer { get; init; }
    /// <summary>
    /// Stays -1 unless it is set at creation.
    /// </summary>
    public int Trades { get; init; } = -1;
    public int TradesAtBid { get; init; }
    public int TradesAtOffer { get; init; }
    public bool IsLive { get; init; }
    public object? Tag { get; init; }
    DateTime IMarketDataRecord.Timestamp => Time;
}
