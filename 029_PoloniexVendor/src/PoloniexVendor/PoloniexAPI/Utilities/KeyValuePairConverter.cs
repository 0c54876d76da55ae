using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json;

namespace PoloniexVendor.PoloniexAPI.Utilities
{
    /// <summary>
    /// This custom type converter is designed to extract KeyValuePair types from JSON.
    /// </summary>
    internal class KeyValuePairConverter : JsonConverter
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
        /// Extracting and converting the KeyValuePair data from the "JSON".
        /// </summary>
        /// <param name="reader"></param>
        /// <param name="objectType"></param>
        /// <param name="existingValue"></param>
        /// <param name="serializer"></param>
        /// <returns></returns>
        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            // Expects an array of [price, size] pairs, e.g. [[0.1, 2]] gives {0.1: 2}.
            var serializedResponse = serializer.Deserialize<List<List<double>>>(reader);

            // A repeated first element throws ArgumentException, and an inner array shorter than
            // two throws an index error.
            return serializedResponse.ToDictionary(element => element[0], element => element[1]);
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
        }
    }
}
