namespace GateIOVendor.API.REST.JsonConverters
{
    using System;
    using System.Linq;
    using global::GateIOVendor.API.REST.Models;
    using Newtonsoft.Json;
    using Newtonsoft.Json.Linq;
    using static global::GateIOVendor.GateIO_Public_API_Client;

    /// <summary>
    /// The converter the part's order book models (GateIOOrderBookSnapshotResponse, GateIOOrderBookUpdateResponse) name
    /// for a side's levels: the exchange sends a spot level as [price, amount] and a futures level as {"p", "s"}, each
    /// figure a number or a number's text.
    /// </summary>
    internal class GateIOOrderBookLevelItemConverter : ReadingConverter
    {
        public override bool CanConvert(Type objectType) => objectType == typeof(GateIOOrderBookLevelItem[]);

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            var token = JToken.Load(reader);
            if (token is not JArray levels)
                return Array.Empty<GateIOOrderBookLevelItem>();
            return levels.Select(level => new GateIOOrderBookLevelItem
            {
                Price = D(level is JArray pair ? pair[0] : level["p"]),
                Size = D(level is JArray pair2 ? pair2[1] : level["s"])
            }).ToArray();
        }
    }
}
