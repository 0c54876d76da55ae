/*
 * Holds one trade from the chart trade endpoint. Json.NET fills date, price and amount through the
 * private setters.
 */
using Newtonsoft.Json;
using System;

namespace Bitmex.Api.Models
{
    /// <summary>
    /// Historical trades in BitCoin charts format
    /// </summary>
    public class BitcoinChartsHistroryTrade
    {
        [JsonProperty("date")]
        public DateTime Date { get; private set; }

        [JsonProperty("price")]
        public double Price { get; private set; }

        [JsonProperty("amount")]
        public double Amount { get; private set; }
    }
}
