namespace GateIOVendor.API.REST.JsonConverters
{
    using System;
    using global::GateIOVendor.API.REST.Models;
    using Newtonsoft.Json;
    using Newtonsoft.Json.Linq;
    using static global::GateIOVendor.GateIO_Public_API_Client;

    /// <summary>
    /// The converter the part's GateIOCandleItem names: the exchange sends a spot candle as the row [time (seconds),
    /// quote volume, close, high, low, open, base volume, finished] and a futures candle as {t, v (contracts), c, h, l,
    /// o, sum (quote volume)}, each figure a number or a number's text.
    /// </summary>
    internal class JsonCandleItemConverter : ReadingConverter
    {
        public override bool CanConvert(Type objectType) => objectType == typeof(GateIOCandleItem);

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            var token = JToken.Load(reader);
            if (token is JArray row)
            {
                return new GateIOCandleItem
                {
                    Time = DateTimeOffset.FromUnixTimeSeconds((long)D(row[0])).UtcDateTime,
                    QuoteCurrencyVolume = D(row[1]),
                    Close = D(row[2]),
                    High = D(row[3]),
                    Low = D(row[4]),
                    Open = D(row[5]),
                    Volume = D(row[6]),
                    CurrencyVolume = D(row[6])
                };
            }

            return new GateIOCandleItem
            {
                Time = DateTimeOffset.FromUnixTimeSeconds((long)D(token["t"])).UtcDateTime,
                Volume = D(token["v"]),
                Close = D(token["c"]),
                High = D(token["h"]),
                Low = D(token["l"]),
                Open = D(token["o"]),
                QuoteCurrencyVolume = token["sum"] != null ? D(token["sum"]) : null
            };
        }
    }
}

namespace GateIOVendor.API.REST.Models
{
    /// <summary>A dated row of the exchange, as GateIOCandleItem says it is; nothing reads it through the interface.</summary>
    internal interface ITradingTransaction
    {
    }
}
