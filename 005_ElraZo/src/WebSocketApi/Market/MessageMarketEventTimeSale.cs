/*
 * Models a time-and-sale message from the market stream: the exchange, bid, ask, last price and
 * size of one print, with sequence, flag and cancel or correction markers.
 */
using System.Text.Json.Serialization;

namespace ElraZo.WebSocketApi.Market
{
    public sealed class MessageMarketEventTimeSale : MessageMarketEventBase
    {
        #region Properties
        /// <summary>
        /// An alphanumeric character representing the exchange where this time 
        /// and sale event took place.
        /// </summary>
        [JsonPropertyName("exch")]
        public string Exchange { get; set; }

        /// <summary>
        /// A floating point value representing the bid price of the security.
        /// </summary>
        [JsonPropertyName("bid")]
        [JsonNumberHandling(JsonNumberHandling.AllowReadingFromString)]
        public double Bid { get; set; }

        [JsonPropertyName("ask")]
        [JsonNumberHandling(JsonNumberHandling.AllowReadingFromString)]
        public double Ask { get; set; }

        [JsonPropertyName("last")]
        [JsonNumberHandling(JsonNumberHandling.AllowReadingFromString)]
        public double Last { get; set; }

        /// <summary>
        /// Size accepts a number or a numeric string but must be whole: "100" reads as 100, while
        /// "100.5" fails deserialization.
        /// </summary>
        [JsonPropertyName("size")]
        [JsonNumberHandling(JsonNumberHandling.AllowReadingFromString)]
        public int Size { get; set; }

        [JsonPropertyName("date")]
        [JsonNumberHandling(JsonNumberHandling.AllowReadingFromString)]
        public long Date { get; set; }

        /// <summary>
        /// Without AllowReadingFromString, seq must be a JSON number, and cancel and correction
        /// must be JSON true or false; a quoted value fails the whole message.
        /// </summary>
        [JsonPropertyName("seq")]
        public int Sequence { get; set; }

        [JsonPropertyName("flag")]
        public string Flag { get; set; }

        [JsonPropertyName("cancel")]
        public bool Cancel { get; set; }

        [JsonPropertyName("correction")]
        public bool Correction { get; set; }

        [JsonPropertyName("session")]
        public string Session { get; set; }
        #endregion
    }
}
