/*
 * Describes one market as deserialized from snake_case JSON. Margin, tick and minimum-order values
 * are nullable, so absent fields stay null instead of becoming zero.
 */
using System.Text.Json.Serialization;

namespace 냂
{
    internal class MarketInfo
    {
        [JsonPropertyName("id")]
        public string Id { get; set; }

        [JsonPropertyName("status")]
        public string Status { get; set; }

        [JsonPropertyName("min_initial_margin")]
        public double? MinInitialMargin { get; set; }

        [JsonPropertyName("forced_margin")]
        public double? ForcedMargin { get; set; }

        [JsonPropertyName("liquidation_margin")]
        public double? LiquidationMargin { get; set; }

        [JsonPropertyName("min_tick")]
        public double? MinTick { get; set; }

        [JsonPropertyName("min_order")]
        public double? MinOrder { get; set; }

        [JsonPropertyName("market_title")]
        public string MarketTitle { get; set; }

        [JsonPropertyName("base_currency")]
        public string BaseCurrency { get; set; }

        [JsonPropertyName("quote_currency")]
        public string QuoteCurrency { get; set; }

        /// <summary>
        /// Nullable, so a missing field leaves it null. A present value is read according to the
        /// serializer options in use.
        /// </summary>
        [JsonPropertyName("product_type")]
        public QuaroTro.API.QuavaBexProductType? ProductType { get; set; }
    }
}
