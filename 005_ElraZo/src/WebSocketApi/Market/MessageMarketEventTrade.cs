/*
 * Models a trade message from the market stream: exchange, price, size, cumulative volume, time
 * and last price. Each numeric field can be read from a JSON number or from a numeric string.
 */
namespace ElraZo.WebSocketApi.Market
{
    public sealed class MessageMarketEventTrade : MessageMarketEventBase
    {
        #region Properties
        [System.Text.Json.Serialization.JsonPropertyName("exch")]
        public string Exchange { get; set; }

        [System.Text.Json.Serialization.JsonNumberHandling(System.Text.Json.Serialization.JsonNumberHandling.AllowReadingFromString)]
        [System.Text.Json.Serialization.JsonPropertyName("price")]
        public double Price { get; set; }

        [System.Text.Json.Serialization.JsonNumberHandling(System.Text.Json.Serialization.JsonNumberHandling.AllowReadingFromString)]
        [System.Text.Json.Serialization.JsonPropertyName("size")]
        public int Size { get; set; }

        /// <summary>
        /// Cumulative volume is held in an int, so a value above 2,147,483,647 fails
        /// deserialization rather than wrapping.
        /// </summary>
        [System.Text.Json.Serialization.JsonNumberHandling(System.Text.Json.Serialization.JsonNumberHandling.AllowReadingFromString)]
        [System.Text.Json.Serialization.JsonPropertyName("cvol")]
        public int CumulativeVolume { get; set; }

        /// <summary>
        /// The time is read as a long integer; a quoted value such as "1700000000000" is parsed,
        /// but a decimal one fails.
        /// </summary>
        [System.Text.Json.Serialization.JsonNumberHandling(System.Text.Json.Serialization.JsonNumberHandling.AllowReadingFromString)]
        [System.Text.Json.Serialization.JsonPropertyName("date")]
        public long Date { get; set; }

        [System.Text.Json.Serialization.JsonNumberHandling(System.Text.Json.Serialization.JsonNumberHandling.AllowReadingFromString)]
        [System.Text.Json.Serialization.JsonPropertyName("last")]
        public double Last { get; set; }
        #endregion
    }
}
