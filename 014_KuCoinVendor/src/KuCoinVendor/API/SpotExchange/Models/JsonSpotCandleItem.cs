/*
 * Holds the candle list built by JsonSpotCandleItemConverter, which the attribute makes Json.NET
 * use whenever this type is deserialized.
 */
using KuCoinVendor.API.SpotExchange;
using Newtonsoft.Json;

namespace KuCoinVendor.API.SpotExchange.Models
{
    using global::KuCoinVendor.API.SpotExchange.Data;
    using System.Collections.Generic;

    [JsonConverter(typeof(JsonSpotCandleItemConverter))]
    class JsonSpotCandleItem
    {
        IList<Candle> candles;

        public IList<Candle> Candles
        {
            get { return candles; }
            set { candles = value; }
        }
    }
}
