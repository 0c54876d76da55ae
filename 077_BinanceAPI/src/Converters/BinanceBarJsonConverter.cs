/*
 * Turns a bar token into a BinanceBar from either of two JSON shapes. The first is a positional
 * array whose first eleven elements map by index to the bar fields. The second is an object whose
 * nested "k" object holds the same values, plus symbol and closed flag, under single-letter keys.
 * Any other shape, and any exception while reading, yields null.
 */
using BinanceAPI.Models.MarketData;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;

namespace BinanceAPI.Converters;

public class BinanceBarJsonConverter : JsonConverter<BinanceBar>
{
    public override void WriteJson(JsonWriter writer, BinanceBar? value, JsonSerializer serializer) { }

    public override BinanceBar? ReadJson(JsonReader reader, Type objectType, BinanceBar? existingValue, bool hasExistingValue, JsonSerializer serializer)
    {
        try
        {
            // The whole token is buffered before anything else so its shape can be tested before
            // any field is read.
            var responseValue = serializer.Deserialize<JToken>(reader);
            if (responseValue is JArray jArray)
            {
                // Positions are fixed: an array shorter than eleven elements makes the indexer
                // throw, which the catch turns into null, and elements past index 10 are ignored.
                // Symbol and IsClosed stay unset on this path.
                return new BinanceBar
                {
                    OpenTime = jArray[0].Value<long>(),
                    Open = jArray[1].Value<decimal>(),
                    High = jArray[2].Value<decimal>(),
                    Low = jArray[3].Value<decimal>(),
                    Close = jArray[4].Value<decimal>(),
                    Volume = jArray[5].Value<decimal>(),
                    CloseTime = jArray[6].Value<long>(),
                    QuoteAssetVolume = jArray[7].Value<decimal>(),
                    NumberOfTrades = jArray[8].Value<int>(),
                    TakerBuyBaseAssetVolume = jArray[9].Value<decimal>(),
                    TakerBuyQuoteAssetVolume = jArray[10].Value<decimal>()
                };
            }
            else if (responseValue is JObject jObject && jObject.TryGetValue("k", out var klineValue))
            {
                // Every key is optional here: a missing key leaves its property at the type
                // default (0, false, or null for Symbol), unlike the array path. Keys are
                // case-sensitive, so "t"/"T", "v"/"V" and "q"/"Q" feed different fields.
                return new()
                {
                    Symbol = klineValue["s"]?.Value<string>(),
                    OpenTime = klineValue["t"]?.Value<long>() ?? default,
                    Open = klineValue["o"]?.Value<decimal>() ?? default,
                    High = klineValue["h"]?.Value<decimal>() ?? default,
                    Low = klineValue["l"]?.Value<decimal>() ?? default,
                    Close = klineValue["c"]?.Value<decimal>() ?? default,
                    Volume = klineValue["v"]?.Value<decimal>() ?? default,
                    CloseTime = klineValue["T"]?.Value<long>() ?? default,
                    QuoteAssetVolume = klineValue["q"]?.Value<decimal>() ?? default,
                    NumberOfTrades = klineValue["n"]?.Value<int>() ?? default,
                    TakerBuyBaseAssetVolume = klineValue["V"]?.Value<decimal>() ?? default,
                    TakerBuyQuoteAssetVolume = klineValue["Q"]?.Value<decimal>() ?? default,
                    IsClosed = klineValue["x"]?.Value<bool>() ?? default,
                };
            }
        }
        catch { }
        // Reached for a token that is neither an array nor an object with "k", or after any
        // exception, such as a value that cannot convert to the requested type.
        return null;
    }
}
