namespace 낙;

using BinanceAPI.Converters;
using Newtonsoft.Json;

/// <summary>The reading settings the vendor hands its clients and stream adapters: 077's converters.</summary>
internal static class VendorConstants
{
    /// <summary>The aggregated-trade converter stands before the trade one (it reads a subclass).</summary>
    public static JsonSerializerSettings SerializerSettings { get; } = new()
    {
        Converters =
        {
            new BinanceAggregatedTradeJsonConverter(),
            new BinanceTradeJsonConverter(),
            new BinanceAccountBalanceJsonConverter(),
            new BinanceBarJsonConverter(),
            new BinanceCancelAllOrdersResultConverter(),
            new BinanceExecutionJsonConverter(),
            new BinanceOrderJsonConverter(),
            new BinanceOrderBookJsonConverter(),
            new BinanceOrderBookTickerJsonConverter(),
            new BinancePositionJsonConverter(),
            new BinancePremiumIndexJsonConverter(),
            new BinanceTickerJsonConverter(),
        },
    };

    /// <summary>
    /// The user's texts of known exchange error messages, by message. Its texts are hidden strings absent from the
    /// sources, so it holds none and every message stays as the exchange wrote it.
    /// </summary>
    public static IReadOnlyDictionary<string, string> ErrorsMap { get; } = new Dictionary<string, string>();

    /// <summary>Futures: the exchange's timing of perpetual contracts.</summary>
    public static class Perpetual
    {
        /// <summary>Funding is settled every 8 hours.</summary>
        public static TimeSpan FundingPeriod { get; } = TimeSpan.FromHours(8);
    }
}
