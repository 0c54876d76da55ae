namespace GateIOVendor.API.REST.JsonConverters
{
    using System;
    using System.Globalization;
    using System.Linq;
    using global::GateIOVendor.API.REST.Models;
    using Newtonsoft.Json;
    using Newtonsoft.Json.Linq;

    /// <summary>
    /// The converter the part's order book models (GateIOOrderBookSnapshotResponse, GateIOOrderBookUpdateResponse) name
    /// for a side's levels: the exchange sends a spot level as [price, amount] and a futures level as {"p", "s"}, each
    /// figure a number or a number's text.
    /// </summary>
    internal class GateIOOrderBookLevelItemConverter : JsonConverter
    {
        public override bool CanConvert(Type objectType) => objectType == typeof(GateIOOrderBookLevelItem[]);

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            var token = JToken.Load(reader);
            if (token is not JArray levels)
                return Array.Empty<GateIOOrderBookLevelItem>();
            return levels.Select(level => new GateIOOrderBookLevelItem
            {
                Price = Number(level is JArray pair ? pair[0] : level["p"]),
                Size = Number(level is JArray pair2 ? pair2[1] : level["s"])
            }).ToArray();
        }

        private static double Number(JToken token) => token == null || token.Type == JTokenType.Null ? 0 : double.Parse(token.ToString(), NumberStyles.Float, CultureInfo.InvariantCulture);

        public override bool CanWrite => false;

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer) => throw new NotSupportedException();
    }
}
