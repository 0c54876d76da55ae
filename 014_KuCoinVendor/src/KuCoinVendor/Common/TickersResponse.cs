/*
 * Shape for deserializing a ticker list with Newtonsoft.Json; each entry has a symbol code and
 * optional last, bid and ask prices.
 */
using Newtonsoft.Json;

namespace KuCoinVendor.Common;

internal class TickersResponse
{
    [JsonProperty("ticker")]
    public Ticker[] Tickers { get; set; } = [];

    internal class Ticker
    {
        [JsonProperty("symbol")]
        public string Symbol { get; set; }

        [JsonProperty("last")]
        public double? LastPrice { get; set; }

        [JsonProperty("buy")]
        public double? Bid { get; set; }

        [JsonProperty("sell")]
        public double? Ask { get; set; }
    }
}
