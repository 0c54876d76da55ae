namespace GateIOVendor.API.REST.JsonConverters
{
    /// <summary>The base of the written converters of the part's models: they read the exchange's JSON, none writes.</summary>
    internal abstract class ReadingConverter : Newtonsoft.Json.JsonConverter
    {
        public override bool CanWrite => false;

        public override void WriteJson(Newtonsoft.Json.JsonWriter writer, object value, Newtonsoft.Json.JsonSerializer serializer) => throw new System.NotSupportedException();
    }
}

namespace GateIOVendor.API.REST.JsonConverters
{
    using System;
    using System.Globalization;
    using global::GateIOVendor.API.REST.Models;
    using Newtonsoft.Json;
    using Newtonsoft.Json.Linq;

    /// <summary>
    /// The converter GateIOFuturesContract names for its leverage limits, which the exchange sends as texts: a number or
    /// a number's text is read as it is; a text that is no number, or none, gives 0.
    /// </summary>
    internal class JsonStringToIntOrDefaultConverter : ReadingConverter
    {
        public override bool CanConvert(Type objectType) => objectType == typeof(int);

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            var token = JToken.Load(reader);
            if (token.Type is JTokenType.Float or JTokenType.Integer)
                return (int)token.Value<double>();
            return token.Type == JTokenType.String && double.TryParse((string)token, NumberStyles.Float, CultureInfo.InvariantCulture, out var value) ? (int)value : 0;
        }
    }

    /// <summary>
    /// The converter GateIOSpotSymbol names for a pair's trade_status (tradable, buyable, sellable, untradable); a status
    /// the enum doesn't hold is read as untradable.
    /// </summary>
    internal class JsonGateIOTradeStatusConverter : ReadingConverter
    {
        public override bool CanConvert(Type objectType) => objectType == typeof(GateIOTradeStatus);

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
            => Enum.TryParse<GateIOTradeStatus>(JToken.Load(reader).ToString(), true, out var status) ? status : GateIOTradeStatus.untradable;
    }
}

namespace GateIOVendor.API.REST.Models
{
    /// <summary>A spot pair, as GateIOSpotSymbol says it is; nothing reads it through the interface.</summary>
    internal interface IGateIOSymbol
    {
    }

    /// <summary>An instrument, as GateIOFuturesContract says it is; nothing reads it through the interface.</summary>
    internal interface IGateIOInstrument
    {
    }

    /// <summary>An instrument with funding, as GateIOFuturesContract says it is; nothing reads it through the interface.</summary>
    internal interface IGateIOFundingInstrument
    {
    }
}
