/*
 * Reads trade JSON in either of two layouts into BinanceTrade. The stream layout has single-letter
 * keys and is detected by an "s" key; the list layout has full-word keys. A missing field defaults
 * to zero, false or null. Any exception during reading is caught, so the converter returns null
 * instead of failing the surrounding deserialization.
 */
using System;
using BinanceAPI.Models.MarketData;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BinanceAPI.Converters;

public class BinanceTradeJsonConverter : JsonConverter<BinanceTrade>
{
    public override void WriteJson(JsonWriter writer, BinanceTrade value, JsonSerializer serializer)
    {
    }

    public override BinanceTrade ReadJson(JsonReader reader, Type objectType, BinanceTrade existingValue, bool hasExistingValue, JsonSerializer serializer)
    {

        try
        {

            // The whole object is loaded first so that the key check can choose the layout; a JSON
            // null gives a null object and a null result.
            var jsonObject = serializer.Deserialize<JObject>(reader);
            if (jsonObject is null)
                return null;

            // trade stream format
            if (jsonObject.ContainsKey("s"))
            {
                // Stream layout: "b" and "a" become the buyer and seller order ids, "T" the trade
                // time and "E" the event time.
                return new BinanceTrade
                {
                    Symbol = jsonObject["s"]?.Value<string>(),
                    Id = jsonObject["t"]?.Value<long>() ?? 0,
                    Price = jsonObject["p"]?.Value<decimal>() ?? 0,
                    Quantity = jsonObject["q"]?.Value<decimal>() ?? 0,
                    BuyerOrderId = jsonObject["b"]?.Value<long>() ?? 0,
                    SellerOrderId = jsonObject["a"]?.Value<long>() ?? 0,
                    Time = jsonObject["T"]?.Value<long>() ?? 0,
                    EventTime = jsonObject["E"]?.Value<long>() ?? 0,
                    IsBuyerMarketMaker = jsonObject["m"]?.Value<bool>() ?? false,
                    Reason = jsonObject["X"]?.Value<string>(),
                };
            }

            // recent trade list format
            return new BinanceTrade
            {
                Id = jsonObject["id"]?.Value<long>() ?? 0,
                Price = jsonObject["price"]?.Value<decimal>() ?? 0,
                Quantity = jsonObject["qty"]?.Value<decimal>() ?? 0,
                Time = jsonObject["time"]?.Value<long>() ?? 0,
                IsBuyerMarketMaker = jsonObject["isBuyerMaker"]?.Value<bool>() ?? false,
            };
        }
        catch
        {
        }

        // Reached only after an exception inside the try block; the caller then receives null in
        // place of the error.
        return null;
    }
}
