/*
 * Reads a JSON value as a bool. It returns true only when the value's text equals the string from
 * a.aw.넂(), ignoring case, and false for anything else.
 */
using Newtonsoft.Json;
using System;

namespace 낷
{
    class StringToBoolConverter : JsonConverter
    {
        /// <summary>
        /// Because CanWrite is false, Newtonsoft.Json serializes with its default handling and
        /// never calls WriteJson.
        /// </summary>
        public override bool CanWrite
        {
            get { return false; }
        }

        public override bool CanConvert(Type objectType)
        {
            if (objectType == typeof(string) || objectType == typeof(bool))
                return true;
            else
                return false;
        }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            // A JSON null gives a null reader.Value, so text is null and the method returns false
            // instead of throwing.
            string text = reader.Value?.ToString();
            if (text == null || string.IsNullOrWhiteSpace(text))
                return false;

            if (a.aw.넂().Equals(text, StringComparison.OrdinalIgnoreCase))
                return true;

            return false;
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
        }
    }
}
