/*
 * Holds one withdrawal record read from JSON with Newtonsoft.Json, and maps the snake_case keys to
 * properties.
 */
using TradingPlatform;
using TradingPlatform.BusinessLayer;
using Newtonsoft.Json;

namespace DeribitVendor
{
    class WithdrawInfoResponse
    {
        [JsonProperty("address")]
        public string Address { get; set; }

        /// <summary>
        /// Decimal keeps the amount and fee in exact decimal form. Timestamps stay raw long values
        /// with no conversion.
        /// </summary>
        [JsonProperty("amount")]
        public decimal Amount { get; set; }

        [JsonProperty("confirmed_timestamp")]
        public long ConfirmedTimestamp { get; set; }

        [JsonProperty("created_timestamp")]
        public long CreatedTimestamp { get; set; }

        [JsonProperty("updated_timestamp")]
        public long UpdatedTimestamp { get; set; }

        [JsonProperty("currency")]
        public Currency Currency { get; set; }

        [JsonProperty("fee")]
        public decimal Fee { get; set; }

        [JsonProperty("id")]
        public string Id { get; set; }

        [JsonProperty("priority")]
        public string Priority { get; set; }

        [JsonProperty("state")]
        public string State { get; set; }

        [JsonProperty("transaction_id")]
        public string TransactionId { get; set; }
    }
}
