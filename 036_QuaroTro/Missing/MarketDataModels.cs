// The part's absent market-data enums, written from their callers (the market is the part's MarketInfo, joined in
// Trading.cs; the side is JsonConvertors.cs'; the models, handlers and client are joined in PublicApiNames.cs).
using System.Text.Json.Serialization;

namespace QuaroTro.API
{
    [JsonConverter(typeof(JsonStringEnumConverter))]
    internal enum QuavaBexProductType { Spot, Perpetual }

    /// <summary>
    /// The kinds of a market's subscription that QuavaBexSymbolSubscription keeps, under the names the client
    /// (QuavaBexPublicApi) gives them: quotes, order book, trades, and the market statistics the quotes come from.
    /// </summary>
    internal enum QuavaBexSubscriptionType { Quotes, OrderBook, Trades, MarketInfo }
}
