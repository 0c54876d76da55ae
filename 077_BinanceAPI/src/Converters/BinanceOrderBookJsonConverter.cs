/*
 * Converts an order book JSON object into a BinanceOrderBook and accepts two layouts: short keys
 * u, b and a, or the spelled-out lastUpdateId, bids and asks. A present b key picks the short
 * layout. Each price level becomes a decimal pair from the first and last elements of its array,
 * so ["1.5","3"] yields {1.5, 3}.
 */
using BinanceAPI.Models.MarketData;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BinanceAPI.Converters;

public class BinanceOrderBookJsonConverter : JsonConverter<BinanceOrderBook>
{
    public override void WriteJson(JsonWriter writer, BinanceOrderBook? value, JsonSerializer serializer)
    {
    }
    
    public override BinanceOrderBook? ReadJson(JsonReader reader, Type objectType, BinanceOrderBook? existingValue, bool hasExistingValue, JsonSerializer serializer)
    {
        try
        {
            var jObject = serializer.Deserialize<JObject?>(reader);
            if (jObject is null)
            {
                return null;
            }

            // The key test is case-sensitive. If b is present but a is absent, the cast gives null
            // and Select throws. The catch then makes the method return null.
            if (jObject.ContainsKey("b"))
            {
                return new BinanceOrderBook
                {
                    LastUpdateId = jObject["u"]?.Value<long>() ?? 0,
                    BidsArray = (jObject["b"] as JArray)!.Select(i => new[] { i.First!.Value<decimal>(), i.Last!.Value<decimal>() }).ToArray(),
                    AsksArray = (jObject["a"] as JArray)!.Select(i => new[] { i.First!.Value<decimal>(), i.Last!.Value<decimal>() }).ToArray()
                };
            }

            return new BinanceOrderBook
            {
                LastUpdateId = jObject["lastUpdateId"]?.Value<long>() ?? 0,
                BidsArray = (jObject["bids"] as JArray)!.Select(i => new[] { i.First!.Value<decimal>(), i.Last!.Value<decimal>() }).ToArray(),
                AsksArray = (jObject["asks"] as JArray)!.Select(i => new[] { i.First!.Value<decimal>(), i.Last!.Value<decimal>() }).ToArray()
            };
        }
        catch { }

        // Reached only after an exception, so any malformed book gives null rather than a partly
        // filled one.
        return null;
    }
}
