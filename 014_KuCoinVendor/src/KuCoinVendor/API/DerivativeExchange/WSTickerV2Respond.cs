/*
 * Ticker message mapped from JSON by Newtonsoft. Every price and volume field is nullable, so
 * fields absent from a message stay null. The ts field is internal but is still bound through its
 * JsonProperty attribute, and Time exposes it.
 */
using System;
using 냬;
using Newtonsoft.Json;

namespace KuCoinVendor.API.DerivativeExchange
{
    internal class WSTickerV2Respond : 냬냅
    {
        /// <summary>highest price</summary>
        [JsonProperty("highPrice")]
        public double? High24 { get; set; }
        /// <summary>lowest price</summary>
        [JsonProperty("lowPrice")]
        public double? Low24 { get; set; }
        /// <summary>price change percentage</summary>
        [JsonProperty("priceChgPct")]
        public double? ChangePerc { get; set; }
        /// <summary>price change</summary>
        [JsonProperty("priceChg")]
        public double? ChangePrice { get; set; }
        /// <summary>24h trading volume</summary>
        [JsonProperty("volume")]
        public double? Volume { get; set; }
        /// <summary>24h trading amount</summary>
        [JsonProperty("turnover")]
        public double? VolumeVal { get; set; }
        /// <summary>last transaction price</summary>
        [JsonProperty("lastPrice")]
        public double? LastPrice { get; set; }
        /// <summary>Timestamp (ms)</summary>
        [JsonProperty("ts")]
        internal long? timestamp;
        public DateTime Time
        {
            get
            {
                // A message without ts gives default(DateTime) instead of calling 냬냻.낿.
                if (!this.timestamp.HasValue)
                {
                    return default(DateTime);
                }
                return 냬냻.낿(this.timestamp.Value);
            }
        }
    }
}
