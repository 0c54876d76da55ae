using System;
using System.Collections.Generic;
using System.Globalization;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace PoloniexVendor.PoloniexAPI
{
    /// <summary>
    /// Reads one side of a book, an object of "price": "size" pairs, into a price-sorted map.
    /// </summary>
    internal sealed class PoloniexOrderBookConverter : JsonConverter
    {
        public override bool CanWrite => false;

        public override bool CanConvert(Type objectType) => objectType == typeof(SortedDictionary<double, double>);

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            if (reader.TokenType == JsonToken.Null)
                return null;
            return Read(JObject.Load(reader));
        }

        public static SortedDictionary<double, double> Read(JObject side)
        {
            var book = new SortedDictionary<double, double>();
            foreach (var level in side.Properties())
                book[double.Parse(level.Name, CultureInfo.InvariantCulture)] = level.Value.Value<double>();
            return book;
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer) => throw new NotSupportedException();
    }
}
