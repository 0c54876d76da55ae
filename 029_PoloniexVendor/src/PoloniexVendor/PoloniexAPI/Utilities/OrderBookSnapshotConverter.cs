using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using PoloniexVendor.PoloniexAPI.Models;

namespace PoloniexVendor.PoloniexAPI.Utilities
{
    /// <summary>
    /// This custom type converter is designed to extract the order book snapshot from JSON.
    /// </summary>
    internal partial class OrderBookSnapshotConverter : JsonConverter
    {
        public override bool CanWrite
        {
            get
            {
                return false;
            }
        }

        public override bool CanConvert(Type objectType)
        {
            return true;
        }

        /// <summary>
        /// Reads the symbol along with the asks (first entry) and the bids (second entry) of the order book.
        /// </summary>
        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            var snapshot = new PushApiOrderBookSnapshot();

            // Asks are at index 0 and bids at index 1 of the order book entry; a missing key
            // throws.
            var container = serializer.Deserialize<JContainer>(reader);
            snapshot.Symbol = container[SymbolKey].Value<string>();
            // Sorted by price ascending, so the best ask is first and the best bid is last.
            snapshot.Asks = JsonConvert.DeserializeObject<SortedDictionary<double, double>>(container[OrderBookKey][0].ToString());
            snapshot.Bids = JsonConvert.DeserializeObject<SortedDictionary<double, double>>(container[OrderBookKey][1].ToString());

            return snapshot;
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
        }
    }
}
