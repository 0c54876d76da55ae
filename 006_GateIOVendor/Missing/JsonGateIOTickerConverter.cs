namespace GateIOVendor.API.REST.JsonConverters
{
    using System;
    using global::GateIOVendor.API.REST.Models;
    using Newtonsoft.Json;
    using Newtonsoft.Json.Linq;
    using static global::GateIOVendor.GateIO_Public_API_Client;

    /// <summary>
    /// The converter the part's GateIOTicker names: a spot ticker (currency_pair, lowest_ask, highest_bid, base_volume,
    /// quote_volume) or a contract's (contract, volume_24h_base, volume_24h_quote, funding_rate), each with last,
    /// change_percentage, high_24h and low_24h; figures are numbers or numbers' texts. A ticker without funding_rate has
    /// none.
    /// </summary>
    internal class JsonGateIOTickerConverter : ReadingConverter
    {
        public override bool CanConvert(Type objectType) => objectType == typeof(GateIOTicker);

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            var t = JToken.Load(reader);
            return new GateIOTicker
            {
                InstrumentId = (string)(t["currency_pair"] ?? t["contract"]),
                Last = D(t["last"]),
                LowestAsk = D(t["lowest_ask"]),
                HighestBid = D(t["highest_bid"]),
                ChangePercentage = D(t["change_percentage"]),
                BaseVolume = D(t["base_volume"] ?? t["volume_24h_base"]),
                QuoteVolume = D(t["quote_volume"] ?? t["volume_24h_quote"]),
                High24h = D(t["high_24h"]),
                Low_24h = D(t["low_24h"]),
                FundingRate = t["funding_rate"] != null ? D(t["funding_rate"]) : null
            };
        }
    }
}

namespace GateIOVendor.API.REST.Models
{
    /// <summary>A ticker, as GateIOTicker says it is; nothing reads it through the interface.</summary>
    internal interface IGateIOTicker
    {
    }
}
