using TradingPlatform.BusinessLayer;

namespace 냶;

/// <summary>Conversions between the exchange's values and the platform's (times, sides, periods, price kinds, symbol kinds).</summary>
internal static class DeltaConverter
{
    /// <summary>The exchange's timestamps are microseconds since the Unix epoch (UTC).</summary>
    internal static DateTime FromTimestamp(long microseconds) => DeltaVendor.Common.TimeHelper.FromTimestamp(microseconds);

    /// <summary>The side that took liquidity in a public trade.</summary>
    internal static AggressorFlag ToAggressorFlag(DeltaVendor.Common.TradeSide side) => side switch
    {
        DeltaVendor.Common.TradeSide.Buy => AggressorFlag.Buy,
        DeltaVendor.Common.TradeSide.Sell => AggressorFlag.Sell,
        _ => AggressorFlag.NotSet
    };

    /// <summary>The candle resolution of a period: its length in whole minutes (the resolution's values are minute counts).</summary>
    internal static DeltaResolution ToResolution(Period period) => (DeltaResolution)(int)(period.Ticks / TimeSpan.TicksPerMinute);

    internal static DeltaCandleSource ToCandleSource(HistoryType historyType) => historyType switch
    {
        HistoryType.Mark => DeltaCandleSource.Mark,
        _ => DeltaCandleSource.Trades
    };

    internal static SymbolType ToSymbolType(DeltaSymbolType symbolType) => symbolType switch
    {
        DeltaSymbolType.Swap => SymbolType.Swap,
        DeltaSymbolType.Futures => SymbolType.Futures,
        DeltaSymbolType.Options => SymbolType.Options,
        DeltaSymbolType.Spot => SymbolType.Crypto,
        DeltaSymbolType.Index => SymbolType.Indexes,
        _ => SymbolType.Unknown
    };
}
