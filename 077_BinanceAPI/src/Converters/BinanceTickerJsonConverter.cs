/*
 * Turns one JSON ticker object into a BinanceTicker, accepting either compact single-letter keys
 * or full descriptive names. The whole token is first loaded as a JObject, the layout is chosen by
 * whether an "s" key is present, and each field is then mapped by hand. Writing is not supported,
 * and any parsing failure yields null rather than an exception.
 */
using BinanceAPI.Models.MarketData;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BinanceAPI.Converters;

public class BinanceTickerJsonConverter : JsonConverter<BinanceTicker>
{
    public override void WriteJson(JsonWriter writer, BinanceTicker? value, JsonSerializer serializer)
    {
        // No implementation, only deserialization is supported
    }

    /// <summary>
    /// Price, quantity and volume fields stay null when their key is absent, while the time, trade
    /// id and count fields fall back to 0, so a missing time cannot be told apart from a real zero.
    /// </summary>
    public override BinanceTicker? ReadJson(JsonReader reader, Type objectType, BinanceTicker? existingValue,
        bool hasExistingValue, JsonSerializer serializer)
    {
        try
        {
            // Loading into a JObject consumes the entire object from the reader, so the lookups
            // below work by key whatever order the properties arrived in.
            var jObject = serializer.Deserialize<JObject>(reader);
            // With nothing parsed there is nothing to map, so the result is null.
            if (jObject == null)
                return null;
            // Keys are case sensitive, so "p" and "P", "q" and "Q", "o" and "O" feed different
            // fields. Example: {"s":"BTCUSDT","c":"100.5"} gives Symbol BTCUSDT and LastPrice
            // 100.5, every other decimal null and every long 0.
            if (jObject.ContainsKey("s") == true)
                return new BinanceTicker
                {
                    Symbol = jObject["s"]?.Value<string>(),
                    PriceChange = jObject["p"] != null ? jObject["p"]!.Value<decimal>() : null,
                    PriceChangePercent = jObject["P"] != null ? jObject["P"]!.Value<decimal>() : null,
                    WeightedAveragePrice = jObject["w"] != null ? jObject["w"]!.Value<decimal>() : null,
                    PreviousClosePrice = jObject["x"] != null ? jObject["x"]!.Value<decimal>() : null,
                    LastPrice = jObject["c"] != null ? jObject["c"]!.Value<decimal>() : null,
                    LastQuantity = jObject["Q"] != null ? jObject["Q"]!.Value<decimal>() : null,
                    BidPrice = jObject["b"] != null ? jObject["b"]!.Value<decimal>() : null,
                    BidQuantity = jObject["B"] != null ? jObject["B"]!.Value<decimal>() : null,
                    AskPrice = jObject["a"] != null ? jObject["a"]!.Value<decimal>() : null,
                    AskQuantity = jObject["A"] != null ? jObject["A"]!.Value<decimal>() : null,
                    OpenPrice = jObject["o"] != null ? jObject["o"]!.Value<decimal>() : null,
                    HighPrice = jObject["h"] != null ? jObject["h"]!.Value<decimal>() : null,
                    LowPrice = jObject["l"] != null ? jObject["l"]!.Value<decimal>() : null,
                    BaseAssetVolume = jObject["v"] != null ? jObject["v"]!.Value<decimal>() : null,
                    QuoteAssetVolume = jObject["q"] != null ? jObject["q"]!.Value<decimal>() : null,
                    OpenTime = jObject["O"]?.Value<long>() ?? 0,
                    CloseTime = jObject["C"]?.Value<long>() ?? 0,
                    FirstTradeId = jObject["F"]?.Value<long>() ?? 0,
                    LastTradeId = jObject["L"]?.Value<long>() ?? 0,
                    TotalTradesCount = jObject["n"]?.Value<long>() ?? 0
                };
            // Without an "s" key the descriptive names are used, with "volume" feeding
            // BaseAssetVolume and "count" feeding TotalTradesCount; an object in neither layout
            // gives a ticker of nulls and zeros.
            return new BinanceTicker
            {
                Symbol = jObject["symbol"]?.Value<string>(),
                PriceChange = jObject["priceChange"]?.Value<decimal>(),
                PriceChangePercent = jObject["priceChangePercent"]?.Value<decimal>(),
                WeightedAveragePrice = jObject["weightedAvgPrice"]?.Value<decimal>(),
                PreviousClosePrice = jObject["prevClosePrice"]?.Value<decimal>(),
                LastPrice = jObject["lastPrice"]?.Value<decimal>(),
                LastQuantity = jObject["lastQty"]?.Value<decimal>(),
                BidPrice = jObject["bidPrice"]?.Value<decimal>(),
                BidQuantity = jObject["bidQty"]?.Value<decimal>(),
                AskPrice = jObject["askPrice"]?.Value<decimal>(),
                AskQuantity = jObject["askQty"]?.Value<decimal>(),
                OpenPrice = jObject["openPrice"]?.Value<decimal>(),
                HighPrice = jObject["highPrice"]?.Value<decimal>(),
                LowPrice = jObject["lowPrice"]?.Value<decimal>(),
                BaseAssetVolume = jObject["volume"]?.Value<decimal>(),
                QuoteAssetVolume = jObject["quoteVolume"]?.Value<decimal>(),
                OpenTime = jObject["openTime"]?.Value<long>() ?? 0,
                CloseTime = jObject["closeTime"]?.Value<long>() ?? 0,
                FirstTradeId = jObject["firstId"]?.Value<long>() ?? 0,
                LastTradeId = jObject["lastId"]?.Value<long>() ?? 0,
                TotalTradesCount = jObject["count"]?.Value<long>() ?? 0
            };
        }
        catch
        {
            // Any exception while reading or converting, such as a value that is not a number,
            // discards the whole ticker instead of returning a partial one.
            return null;
        }
    }
}
