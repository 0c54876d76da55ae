/*
 * Builds a BinanceOrderBookTicker, holding the best bid and ask with their quantities, from either
 * of two JSON layouts: single-letter keys or spelled-out names. A missing price or quantity
 * becomes 0 and a missing symbol stays null. Any exception while reading makes the result null.
 */
using BinanceAPI.Models.MarketData;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BinanceAPI.Converters;

public class BinanceOrderBookTickerJsonConverter : JsonConverter<BinanceOrderBookTicker>
{
    public override void WriteJson(JsonWriter writer, BinanceOrderBookTicker? value, JsonSerializer serializer)
    {
    }
    
    public override BinanceOrderBookTicker? ReadJson(JsonReader reader, Type objectType, BinanceOrderBookTicker? existingValue, bool hasExistingValue, JsonSerializer serializer)
    {
        try
        {
            var jObject = serializer.Deserialize<JObject?>(reader);
            if (jObject is null)
            {
                return null;
            }

            // JObject keys are case-sensitive, so b and a are the prices while B and A are the
            // matching quantities. An object that has s is read only through these short keys.
            if (jObject.ContainsKey("s"))
            {
                return new BinanceOrderBookTicker
                {
                    Symbol = jObject["s"]?.Value<string>(),
                    BidPrice = jObject["b"]?.Value<decimal>() ?? 0,
                    BidQuantity = jObject["B"]?.Value<decimal>() ?? 0,
                    AskPrice = jObject["a"]?.Value<decimal>() ?? 0,
                    AskQuantity = jObject["A"]?.Value<decimal>() ?? 0
                };
            }

            return new BinanceOrderBookTicker
            {
                Symbol = jObject["symbol"]?.Value<string>(),
                BidPrice = jObject["bidPrice"]?.Value<decimal>() ?? 0,
                BidQuantity = jObject["bidQty"]?.Value<decimal>() ?? 0,
                AskPrice = jObject["askPrice"]?.Value<decimal>() ?? 0,
                AskQuantity = jObject["askQty"]?.Value<decimal>() ?? 0
            };
        }
        catch { }

        return null;
    }
}
