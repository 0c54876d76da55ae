/*
 * JSON shapes for Gate.io websocket traffic, mapped through Newtonsoft attributes: a request
 * envelope with time, channel, event and payload array, a futures user-trade record, and a spot
 * balance change record. Private properties marked JsonProperty still receive values on
 * deserialization, and public computed properties expose them in the form callers use.
 */
namespace GateIOVendor.API.Websocket.Models
{
    using API;
    using Newtonsoft.Json;
    using System;

    // https://www.gate.io/docs/apiv4/ws/en/#order-1
    internal class GateIOOrderWS
    {
        [JsonProperty("time")]
        public long Time { get; set; }
        [JsonProperty("channel")]
        public string Channel { get; set; }
        [JsonProperty("event")]
        public string Event { get; set; }
        [JsonProperty("payload")]
        public string[] Playload { get; set; }
    }

    // https://www.gate.io/docs/apiv4/ws/en/#trades-api
    internal class GateIOFuturesUserTradeWS
    {
        [JsonProperty("contract")]
        public string Contract { get; set; }
        [JsonProperty("pnl")]
        public double PNL { get; set; }
        [JsonProperty("side")]
        public GateIOPositionSide Side { get; set; }
        [JsonProperty("text")]
        public string Text { get; set; }
        [JsonProperty("time")]
        private long time { get; set; }
        /// <summary>
        /// time holds Unix seconds, and this converts it to a UTC DateTime, so sub-second precision
        /// comes only from Time_ms.
        /// </summary>
        public DateTime Time => DateTimeOffset.FromUnixTimeSeconds(time).UtcDateTime;
        [JsonProperty("time_ms")]
        public long Time_ms { get; set; }
        [JsonProperty("user")]
        public string User { get; set; }

        /// <summary>
        /// OrderProcessor builds this from Contract with the futures instrument type on each read.
        /// </summary>
        public string InstrumentId => OrderProcessor.GetInstrumentId(GateIOInstrumentType.Futures, Contract);
    }

    internal class GateIOSpotUserBalanceWS
    {
        [JsonProperty("balance")]
        public double Balance { get; set; }
        [JsonProperty("change")]
        public double Change { get; set; }
        [JsonProperty("text")]
        public string Text { get; set; }
        [JsonProperty("time")]
        public long Time { get; set; }
        [JsonProperty("time_ms")]
        public long TimeMs { get; set; }
        [JsonProperty("type")]
        public string Type { get; set; }
        [JsonProperty("user")]
        public string UserId { get; set; }
        [JsonProperty("currency")]
        private string Currency { get; set; }
        /// <summary>
        /// Upper-cases the currency code on each read, so "usdt" becomes "USDT"; throws if the
        /// message carried no currency.
        /// </summary>
        public string Asset => Currency.ToUpper();
    }
}
