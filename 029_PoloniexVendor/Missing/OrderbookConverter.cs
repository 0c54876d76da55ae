using System;
using System.Collections.Generic;
using System.Globalization;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace 낷
{
    /// <summary>
    /// Reads the public order book reply ("asks" and "bids", lists of [price, size]) into an Orderbook.
    /// </summary>
    internal sealed class OrderbookConverter : JsonConverter
    {
        public override bool CanWrite => false;

        public override bool CanConvert(Type objectType) => objectType == typeof(Orderbook);

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            var json = JObject.Load(reader);
            return new Orderbook { Asks = Side(json["asks"]), Bids = Side(json["bids"]) };
        }

        private static SortedDictionary<double, double> Side(JToken levels)
        {
            var side = new SortedDictionary<double, double>();
            foreach (var level in levels ?? new JArray())
                side[double.Parse(level[0].ToString(), CultureInfo.InvariantCulture)] = double.Parse(level[1].ToString(), CultureInfo.InvariantCulture);
            return side;
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer) => throw new NotSupportedException();
    }
}
