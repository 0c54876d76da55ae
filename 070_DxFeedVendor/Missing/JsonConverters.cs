// Missing from the part: the System.Text.Json converters the sessions manager reads the schedule service's answer with
// (written from their use on DxFeedSessionsDay and DxFeedSession): a flag given as true/false, "true"/"false" or 1/0,
// and a time given as milliseconds since 1970 or an ISO 8601 text, read as UTC.
using System.Globalization;
using System.Text.Json;
using System.Text.Json.Serialization;

namespace DxFeedVendor.API.JsonConverters
{
    internal class DxFeedJsonBoolConverter : JsonConverter<bool>
    {
        public override bool Read(ref Utf8JsonReader reader, Type typeToConvert, JsonSerializerOptions options) => reader.TokenType switch
        {
            JsonTokenType.True => true,
            JsonTokenType.False => false,
            JsonTokenType.Number => reader.GetInt64() != 0,
            JsonTokenType.String => bool.TryParse(reader.GetString(), out var b) ? b : reader.GetString() == "1",
            _ => false
        };

        public override void Write(Utf8JsonWriter writer, bool value, JsonSerializerOptions options) => writer.WriteBooleanValue(value);
    }

    internal class DxFeedJsonDateTimeConverter : JsonConverter<DateTime>
    {
        public override DateTime Read(ref Utf8JsonReader reader, Type typeToConvert, JsonSerializerOptions options)
        {
            if (reader.TokenType == JsonTokenType.Number)
                return DateTime.UnixEpoch.AddMilliseconds(reader.GetInt64());
            var text = reader.GetString();
            if (long.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, out var ms))
                return DateTime.UnixEpoch.AddMilliseconds(ms);
            return DateTime.Parse(text, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal);
        }

        public override void Write(Utf8JsonWriter writer, DateTime value, JsonSerializerOptions options) =>
            writer.WriteStringValue(value.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture));
    }
}
