namespace GateIOVendor.API.REST.JsonConverters
{
    using System;
    using System.Globalization;
    using global::GateIOVendor.API.REST.Models;
    using Newtonsoft.Json;
    using Newtonsoft.Json.Linq;

    /// <summary>
    /// The converter the part's GateIOTicker names: a spot ticker (currency_pair, lowest_ask, highest_bid, base_volume,
    /// quote_volume) or a contract's (contract, volume_24h_base, volume_24h_quote, funding_rate), each with last,
    /// change_percentage, high_24h and low_24h; figures are numbers or numbers' texts. A ticker without funding_rate has
    /// none.
    /// </summary>
    internal class JsonGateIOTickerConverter : JsonConverter
    {
        public override bool CanConvert(Type objectType) => objectType == typeof(GateIOTicker);

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            var t = JToken.Load(reader);
            return new GateIOTicker
            {
                InstrumentId = (string)(t["currency_pair"] ?? t["contract"]),
                Last = Number(t["last"]),
                LowestAsk = Number(t["lowest_ask"]),
                HighestBid = Number(t["highest_bid"]),
                ChangePercentage = Number(t["change_percentage"]),
                BaseVolume = Number(t["base_volume"] ?? t["volume_24h_base"]),
                QuoteVolume = Number(t["quote_volume"] ?? t["volume_24h_quote"]),
                High24h = Number(t["high_24h"]),
                Low_24h = Number(t["low_24h"]),
                FundingRate = t["funding_rate"] != null ? Number(t["funding_rate"]) : null
            };
        }

        private static double Number(JToken token) => token == null || token.Type == JTokenType.Null ? 0 : double.Parse(token.ToString(), NumberStyles.Float, CultureInfo.InvariantCulture);

        public override bool CanWrite => false;

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer) => throw new NotSupportedException();
    }
}

namespace GateIOVendor.API.REST.Models
{
    /// <summary>A ticker, as GateIOTicker says it is; nothing reads it through the interface.</summary>
    internal interface IGateIOTicker
    {
    }
}
