/*
 * Models a quote message from the market stream: best bid and ask with their sizes, exchanges and
 * times.
 */
namespace ElraZo.WebSocketApi.Market
{
    public sealed class MessageMarketEventQuote : MessageMarketEventBase
    {
        #region Properties
        /// <summary>
        /// Bid, bid size, ask and ask size have no string handling, so they must arrive as JSON
        /// numbers, and the sizes must be whole numbers within int range.
        /// </summary>
        [System.Text.Json.Serialization.JsonPropertyName("bid")]
        public double Bid { get; set; }

        [System.Text.Json.Serialization.JsonPropertyName("bidsz")]
        public int BidSize { get; set; }

        [System.Text.Json.Serialization.JsonPropertyName("bidexch")]
        public string BidExchange { get; set; }

        /// <summary>
        /// AllowReadingFromString accepts the time both as a JSON number and as a quoted integer
        /// such as "1700"; a non-integer string fails deserialization.
        /// </summary>
        [System.Text.Json.Serialization.JsonNumberHandling(System.Text.Json.Serialization.JsonNumberHandling.AllowReadingFromString)]
        [System.Text.Json.Serialization.JsonPropertyName("biddate")]
        public long BidDate { get; set; }

        [System.Text.Json.Serialization.JsonPropertyName("ask")]
        public double Ask { get; set; }

        [System.Text.Json.Serialization.JsonPropertyName("asksz")]
        public int AskSize { get; set; }

        [System.Text.Json.Serialization.JsonPropertyName("askexch")]
        public string AskExchange { get; set; }

        [System.Text.Json.Serialization.JsonNumberHandling(System.Text.Json.Serialization.JsonNumberHandling.AllowReadingFromString)]
        [System.Text.Json.Serialization.JsonPropertyName("askdate")]
        public long AskDate { get; set; }
        #endregion
    }
}
