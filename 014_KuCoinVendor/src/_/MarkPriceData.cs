/*
 * Binds optional mark and index prices and a millisecond timestamp from JSON and serves them
 * through 냬.냬넂 and 냬.냬냏.
 */
namespace 납
{
    using Newtonsoft.Json;

    internal class MarkPriceData : 냬.냬넂, 냬.냬냏
    {
        private double? indexPrice;
        private double? markPrice;

        [JsonProperty("timestamp")]
        internal long? timestamp;

        [JsonProperty("indexPrice")]
        public double? IndexPrice
        {
            get { return indexPrice; }
            set { indexPrice = value; }
        }

        [JsonProperty("markPrice")]
        public double? MarkPrice
        {
            get { return markPrice; }
            set { markPrice = value; }
        }

        /// <summary>
        /// A null timestamp gives default(DateTime); otherwise 1500 maps to 1.5 seconds past the
        /// Unix epoch, in UTC.
        /// </summary>
        public System.DateTime Time => timestamp == null ? default : System.DateTimeOffset.FromUnixTimeMilliseconds(timestamp.Value).UtcDateTime;
    }
}
