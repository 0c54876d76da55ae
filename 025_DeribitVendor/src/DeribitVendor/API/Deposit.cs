/*
 * Carries one deposit record read from JSON: receiving address, transaction id, amount, currency,
 * received and updated timestamps, and a state string. Currency binds to the CurrencyKind enum
 * rather than to raw text.
 */
namespace DeribitVendor.API
{
    internal class Deposit
    {
        [Newtonsoft.Json.JsonProperty("address")]
        public string Address { get; set; }
        [Newtonsoft.Json.JsonProperty("transaction_id")]
        public string TransactionId { get; set; }
        [Newtonsoft.Json.JsonProperty("amount")]
        public decimal Amount { get; set; }
        [Newtonsoft.Json.JsonProperty("currency")]
        public CurrencyKind Currency { get; set; }
        [Newtonsoft.Json.JsonProperty("received_timestamp")]
        public long ReceivedTimestamp { get; set; }
        [Newtonsoft.Json.JsonProperty("updated_timestamp")]
        public long UpdatedTimestamp { get; set; }
        [Newtonsoft.Json.JsonProperty("state")]
        public string State { get; set; }
    }
}
