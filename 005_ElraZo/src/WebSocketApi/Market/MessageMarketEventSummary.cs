/*
 * Models a summary message from the market stream with open, high, low and previous close prices.
 */
namespace ElraZo.WebSocketApi.Market
{
    public sealed class MessageMarketEventSummary : MessageMarketEventBase
    {
        #region Properties
        /// <summary>
        /// Each price accepts a JSON number or a numeric string, so both 12.5 and "12.5"
        /// deserialize to 12.5; prevClose is matched in camel case, unlike the lower-case names of
        /// the other market models.
        /// </summary>
        [System.Text.Json.Serialization.JsonNumberHandling(System.Text.Json.Serialization.JsonNumberHandling.AllowReadingFromString)]
        [System.Text.Json.Serialization.JsonPropertyName("open")]
        public double Open { get; set; }

        [System.Text.Json.Serialization.JsonNumberHandling(System.Text.Json.Serialization.JsonNumberHandling.AllowReadingFromString)]
        [System.Text.Json.Serialization.JsonPropertyName("high")]
        public double High { get; set; }

        [System.Text.Json.Serialization.JsonNumberHandling(System.Text.Json.Serialization.JsonNumberHandling.AllowReadingFromString)]
        [System.Text.Json.Serialization.JsonPropertyName("low")]
        public double Low { get; set; }

        [System.Text.Json.Serialization.JsonNumberHandling(System.Text.Json.Serialization.JsonNumberHandling.AllowReadingFromString)]
        [System.Text.Json.Serialization.JsonPropertyName("prevClose")]
        public double PrevClose { get; set; }
        #endregion
    }
}
