/*
 * Turns a JSON integer of seconds since the Unix epoch into a UTC DateTime during deserialization.
 * Writing falls back to Newtonsoft.Json's default handling because CanWrite is false.
 */
using Newtonsoft.Json;
using System;

namespace 낷
{
    class UnixTimestampConverter : JsonConverter
    {
        public override bool CanWrite
        {
            get { return false; }
        }

        public override bool CanConvert(Type objectType)
        {
            if (objectType == typeof(int))
                return true;
            else
                return false;
        }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            // Json.NET boxes JSON integers as long, so the value is unboxed to long before the int
            // cast. A float or string token would make the unboxing throw. For example, 3600 gives
            // one hour past the epoch.
            DateTimeOffset dto = DateTimeOffset.FromUnixTimeSeconds((int)(long)reader.Value);
            DateTime d = dto.UtcDateTime;
            return d;
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            // Not implemented
        }
    }
}
