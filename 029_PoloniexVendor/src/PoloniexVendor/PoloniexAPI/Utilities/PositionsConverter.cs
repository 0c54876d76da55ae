using System;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using PoloniexVendor.PoloniexAPI.Models;
using TradingPlatform.BusinessLayer;

namespace PoloniexVendor.PoloniexAPI.Utilities
{
    /// <summary>
    /// This custom type converter is designed to extract the positions per symbol from JSON.
    /// </summary>
    internal class PositionsConverter : JsonConverter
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
        /// Reads every property as a position named by its symbol.
        /// Positions that can't be read are logged and skipped.
        /// </summary>
        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            var positions = new PoloniexPositions();

            // Each property name is a symbol and its value is the position body.
            foreach (JToken token in serializer.Deserialize<JContainer>(reader))
            {
                // The cast assumes an object; an array at the top level would throw outside the
                // try.
                var property = (JProperty)token;
                try
                {
                    var position = JsonConvert.DeserializeObject<PoloniexPosition>(property.Value.ToString());
                    // The symbol comes from the property name, overriding anything in the body.
                    position.Symbol = property.Name;
                    positions.Positions.Add(position);
                }
                catch (Exception exception)
                {
                    Core.Instance.Loggers.Log(exception);
                }
            }

            return positions;
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
        }
    }
}
