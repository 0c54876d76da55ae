/*
 * Order book level read from a three-element JSON array of price, quantity and order count through
 * a custom converter.
 */
using a;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Sockets;

namespace 넌
{
    [JsonConverter(typeof(OrderBookEntryConverter))]
    struct OrderBookEntry
    {
        public double Price { get; set; }
        public double Quantity { get; set; }
        public int OrderNumbers { get; set; }
    }
    internal class OrderBookEntryConverter : JsonConverter
    {
        /// <summary>
        /// Returns true for any type, so the converter relies on the attribute placing it on
        /// OrderBookEntry.
        /// </summary>
        public override bool CanConvert(Type objectType)
        {
            return true;
        }

        /// <summary>
        /// Reads the whole token and indexes it by position. Any failure, such as a short array or
        /// a non-numeric element, yields an all-zero entry instead of throwing.
        /// </summary>
        public override object? ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            try
            {
                // Parse to the nearest, most complete, type from the JSON stream. (List)
                JToken jsonValue = serializer.Deserialize<JToken>(reader);
                return new OrderBookEntry { Price = jsonValue![0]!.Value<double>(), Quantity = jsonValue[1]!.Value<double>(), OrderNumbers = jsonValue[2]!.Value<int>() };
            }
            catch (Exception)
            {
                return default(OrderBookEntry);
            }
        }

        public override void WriteJson(JsonWriter writer, object? value, JsonSerializer serializer)
        {
        }
    }
}
