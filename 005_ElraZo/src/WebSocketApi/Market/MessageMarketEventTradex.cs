/*
 * Holds the same trade fields as strings, so no numeric parsing happens here; a bare JSON number
 * for any of these properties fails System.Text.Json's built-in string handling.
 */
namespace ElraZo.WebSocketApi.Market
{
    public sealed class MessageMarketEventTradex : MessageMarketEventBase
    {
        #region Properties
        /// <summary>
        /// An alphanumeric character representing the exchange where this trade
        /// took place.
        /// </summary>
        [System.Text.Json.Serialization.JsonPropertyName("exch")]
        public string Exchange { get; set; }

        /// <summary>
        /// Price, size, cumulative volume, time and last are left for the caller to parse.
        /// </summary>
        [System.Text.Json.Serialization.JsonPropertyName("price")]
        public string Price { get; set; }

        [System.Text.Json.Serialization.JsonPropertyName("size")]
        public string Size { get; set; }

        [System.Text.Json.Serialization.JsonPropertyName("cvol")]
        public string CumulativeVolume { get; set; }

        [System.Text.Json.Serialization.JsonPropertyName("date")]
        public string Date { get; set; }

        [System.Text.Json.Serialization.JsonPropertyName("last")]
        public string Last { get; set; }
        #endregion
    }
}
