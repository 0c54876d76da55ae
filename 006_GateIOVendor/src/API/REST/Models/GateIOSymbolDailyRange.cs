/*
 * Keeps only the pair name and its 24-hour high and low from a market response, with both prices
 * nullable.
 */
using GateIOVendor.API.REST.Models;
using Newtonsoft.Json;

namespace GateIOVendor.API.REST.Models
{
    class GateIOSymbolDailyRange
    {
        /// <summary>
        /// Currency pair
        /// </summary>
        private string _instrumentId;


        /// <summary>
        /// 		24h highest price
        /// </summary>
        private double? _highPrice_24h;

        /// <summary>
        /// 24h lowest price
        /// </summary>
        private double? _lowPrice_24h;

        [JsonProperty("currency_pair")]
        public string InstrumentId { get => _instrumentId; set => _instrumentId = value; }
        /// <summary>
        /// Nullable, so a JSON null or missing field stays null instead of reading as 0. Callers
        /// must check HasValue before using the value.
        /// </summary>
        [JsonProperty("high_24h")]
        public double? HighPrice24h { get => _highPrice_24h; set => _highPrice_24h = value; }
        [JsonProperty("low_24h")]
        public double? LowPrice24h { get => _lowPrice_24h; set => _lowPrice_24h = value; }
    }

}
