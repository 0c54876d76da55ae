/*
 * Immutable record of one open interest value for a market and trade date, sorted chronologically
 * by Time.
 */
namespace T4ChartDecoder;

public sealed class OpenInterest : IMarketDataRecord
{
    public string MarketId { get; init; } = string.Empty;
    public DateTime TradeDate { get; init; }
    public DateTime Time { get; init; }
    public int OpenInterestValue { get; init; }
    DateTime IMarketDataRecord.Timestamp => Time;
}
