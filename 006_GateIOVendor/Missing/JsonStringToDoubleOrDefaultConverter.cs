namespace GateIOVendor.API.REST.JsonConverters
{
    using System;
    using System.Globalization;
    using Newtonsoft.Json;
    using Newtonsoft.Json.Linq;

    /// <summary>
    /// The converter the part's REST models (GateIOSpotBalance, GateIOSpotSymbol, GateIOFuturesContract) name for the
    /// exchange's amounts, which come as texts: a number or a number's text is read as it is; a text that is no number,
    /// or none, gives the default.
    /// </summary>
    internal class JsonStringToDoubleOrDefaultConverter : JsonConverter
    {
        public override bool CanConvert(Type objectType) => objectType == typeof(double) || objectType == typeof(double?);

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            var token = JToken.Load(reader);
            if (token.Type is JTokenType.Float or JTokenType.Integer)
                return token.Value<double>();
            if (token.Type == JTokenType.String && double.TryParse((string)token, NumberStyles.Float, CultureInfo.InvariantCulture, out var value))
                return value;
            return objectType == typeof(double?) ? null : 0d;
        }

        public override bool CanWrite => false;

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer) => throw new NotSupportedException();
    }
}
