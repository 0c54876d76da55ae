/*
 * Reads a JSON object whose property values are arrays of "key:number" strings and merges all
 * their entries into one KeyValuePairElements map from string keys to doubles.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Globalization;

namespace PoloniexVendor.PoloniexAPI.Utilities
{
    /// <summary>
    /// This custom type converter is designed to extract KeyValuePair elements from JSON.
    /// </summary>
    internal class KeyValuePairElementConverter : JsonConverter
    {
        private const string DELIMITER = ":";

        private const string DELIMITER_REMOVE = "\"";

        /// <summary>
        /// With CanWrite false the serializer never calls WriteJson, and CanConvert accepts any
        /// type wherever the converter is attached.
        /// </summary>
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
        /// Extracting and converting the KeyValuePair data from "JSON".
        /// </summary>
        /// <param name="reader"></param>
        /// <param name="objectType"></param>
        /// <param name="existingValue"></param>
        /// <param name="serializer"></param>
        /// <returns></returns>
        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            var response = new KeyValuePairElements();

            var container = serializer.Deserialize<JObject>(reader);
            foreach (var property in container)
            {
                foreach (var token in property.Value)
                {
                    // Any double quotes are stripped and the text is split on the colon, e.g.
                    // "BTC:1,234.5" gives ["BTC", "1,234.5"], then 1234.5 via AllowThousands.
                    var strings = token.ToString().Replace(DELIMITER_REMOVE, string.Empty).Split(DELIMITER.ToCharArray());
                    // Entries with more or fewer than two parts (e.g. "a:b:c"), a key already read
                    // (the first one wins) or a value that won't parse are skipped without
                    // throwing.
                    if (strings.Length != 2 ||
                        response.ContainsKey(strings[0]) ||
                        !double.TryParse(strings[1], NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out double element))
                        continue;

                    response.Add(strings[0], element);
                }
            }

            return response;
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
        }
    }
}
