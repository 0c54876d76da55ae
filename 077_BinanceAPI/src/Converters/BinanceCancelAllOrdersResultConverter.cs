/*
 * Reads a cancel-all response that arrives either as a bare array of orders, which is wrapped into
 * a new result's Orders, or as an object converted directly into the result; any exception yields
 * null.
 */
using BinanceAPI.Models.Trading;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;

namespace BinanceAPI.Converters;

public class BinanceCancelAllOrdersResultConverter : JsonConverter<BinanceCancelAllOrdersResult?>
{
    public override void WriteJson(JsonWriter writer, BinanceCancelAllOrdersResult? value, JsonSerializer serializer) { }

    public override BinanceCancelAllOrdersResult? ReadJson(JsonReader reader, Type objectType, BinanceCancelAllOrdersResult? existingValue, bool hasExistingValue, JsonSerializer serializer)
    {
        try
        {
            var value = serializer.Deserialize<JToken>(reader);
            if (value.Type == JTokenType.Array)
            {
                // The serializer is passed so its settings and converters apply to each order
                // element, whereas the object branch below converts without it.
                return new() { Orders = value.ToObject<BinanceOrder[]>(serializer) };
            }
            else
            {
                return value.ToObject<BinanceCancelAllOrdersResult>();
            }
        }
        catch { }
        return null;
    }
}
