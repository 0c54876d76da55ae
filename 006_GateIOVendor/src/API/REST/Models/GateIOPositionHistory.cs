/*
 * Maps a closed futures position record from JSON and exposes it as a trading transaction. Raw
 * Unix-second timestamps are bound to private properties and turned into UTC DateTime values on
 * read. The instrument id is built from the contract name with the futures instrument type.
 */
using System;
using Newtonsoft.Json;
using GateIOVendor.API.Websocket.Models;

namespace GateIOVendor.API.REST.Models
{
    class GateIOPositionHistory : ITradingTransaction
    {
        /// <summary>
        /// Newtonsoft binds private properties that carry JsonProperty, so this is filled even
        /// though it is private.
        /// </summary>
        [JsonProperty("time")]
        private long time { get; set; }
        [JsonProperty("pnl")]
        public double? PNL { get; set; }
        [JsonProperty("pnl_pnl")]
        public double? PositionPNL { get; set; }
        [JsonProperty("pnl_fund")]
        public double? PNLFund { get; set; }
        [JsonProperty("pnl_fee")]
        public double? PNLFee { get; set; }
        [JsonProperty("side")]
        public GateIOPositionSide Side { get; set; }
        [JsonProperty("contract")]
        public string Contract { get; set; }
        [JsonProperty("text")]
        public string Text { get; set; }
        [JsonProperty("max_size")]
        public double? MaxSize { get; set; }
        [JsonProperty("accum_size")]
        public double? AccumSize { get; set; }
        [JsonProperty("first_open_time")]
        private long firstOpenTime { get; set; }
        [JsonProperty("long_price")]
        public double? LongPrice { get; set; }
        [JsonProperty("short_price")]
        public double? ShortPrice { get; set; }

        public string InstrumentId => OrderProcessor.GetInstrumentId(GateIOInstrumentType.Futures, Contract);
        /// <summary>
        /// The value is read as seconds, not milliseconds: 60 gives one minute after the Unix
        /// epoch, in UTC.
        /// </summary>
        public DateTime CloseTime => DateTimeOffset.FromUnixTimeSeconds(time).UtcDateTime;
        public DateTime FirstOpenTime => DateTimeOffset.FromUnixTimeSeconds(firstOpenTime).UtcDateTime;
        /// <summary>
        /// The transaction time is the close time, so records sort by when the position closed.
        /// </summary>
        public DateTime Time => CloseTime;
    }
}
