namespace GateIOVendor.API.REST.JsonConverters
{
    using System;
    using System.Globalization;
    using global::GateIOVendor.API.REST.Models;
    using Newtonsoft.Json;
    using Newtonsoft.Json.Linq;

    /// <summary>
    /// The converter the part's GateIOCandleItem names: the exchange sends a spot candle as the row [time (seconds),
    /// quote volume, close, high, low, open, base volume, finished] and a futures candle as {t, v (contracts), c, h, l,
    /// o, sum (quote volume)}, each figure a number or a number's text.
    /// </summary>
    internal class JsonCandleItemConverter : JsonConverter
    {
        public override bool CanConvert(Type objectType) => objectType == typeof(GateIOCandleItem);

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            var token = JToken.Load(reader);
            if (token is JArray row)
            {
                return new GateIOCandleItem
                {
                    Time = DateTimeOffset.FromUnixTimeSeconds((long)Number(row[0])).UtcDateTime,
                    QuoteCurrencyVolume = Number(row[1]),
                    Close = Number(row[2]),
                    High = Number(row[3]),
                    Low = Number(row[4]),
                    Open = Number(row[5]),
                    Volume = Number(row[6]),
                    CurrencyVolume = Number(row[6])
                };
            }

            return new GateIOCandleItem
            {
                Time = DateTimeOffset.FromUnixTimeSeconds((long)Number(token["t"])).UtcDateTime,
                Volume = Number(token["v"]),
                Close = Number(token["c"]),
                High = Number(token["h"]),
                Low = Number(token["l"]),
                Open = Number(token["o"]),
                QuoteCurrencyVolume = token["sum"] != null ? Number(token["sum"]) : null
            };
        }

        private static double Number(JToken token) => token == null || token.Type == JTokenType.Null ? 0 : double.Parse(token.ToString(), NumberStyles.Float, CultureInfo.InvariantCulture);

        public override bool CanWrite => false;

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer) => throw new NotSupportedException();
    }
}

namespace GateIOVendor.API.REST.Models
{
    /// <summary>A dated row of the exchange, as GateIOCandleItem says it is; nothing reads it through the interface.</summary>
    internal interface ITradingTransaction
    {
    }
}
