/*
 * Plain classes that System.Text.Json fills from a market-hours response. MarketHours holds one
 * market's identity fields and open flag, and nests a Sessionhours that groups pre-market, regular
 * and post-market windows as arrays of SessionhoursItem start and end pairs.
 */
using System;
using System.Text.Json.Serialization;

namespace TDAmeritradeVendor.RestApi
{
    public class MarketHours
    {
        [JsonPropertyName("date")]
        public string date { get; set; }

        [JsonPropertyName("marketType")]
        public string marketType { get; set; }

        [JsonPropertyName("exchange")]
        public string exchange { get; set; }
        [JsonPropertyName("category")]
        public string category { get; set; }

        [JsonPropertyName("product")]
        public string product { get; set; }

        [JsonPropertyName("productName")]
        public string productName { get; set; }

        /// <summary>
        /// A missing isOpen key leaves false, but a JSON null here makes deserialization throw
        /// because bool is not nullable.
        /// </summary>
        [JsonPropertyName("isOpen")]
        public bool isOpen { get; set; }

        [JsonPropertyName("sessionHours")]
        public Sessionhours sessionHours { get; set; }
    }

    public class Sessionhours
    {
        [JsonPropertyName("preMarket")]
        public SessionhoursItem[] preMarket { get; set; }

        [JsonPropertyName("regularMarket")]
        public SessionhoursItem[] regularMarket { get; set; }

        [JsonPropertyName("postMarket")]
        public SessionhoursItem[] postMarket { get; set; }
    }

    public class SessionhoursItem
    {
        /// <summary>
        /// The start and end values must be strings the serializer accepts as ISO 8601 dates, or
        /// deserialization throws.
        /// </summary>
        [JsonPropertyName("start")]
        public DateTime start { get; set; }

        [JsonPropertyName("end")]
        public DateTime end { get; set; }
    }
}
