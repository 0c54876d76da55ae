/*
 * Describes one currency as read from JSON: its code, long name and coin type, its fee precision
 * and minimum confirmations, and its withdrawal fee with the minimum fee. Every value is a plain
 * settable property with no checks.
 */
namespace DeribitVendor.API.Models
{
    public class DeribitCurrency
    {
        [Newtonsoft.Json.JsonProperty("coin_type")]
        public string CoinType { get; set; }

        [Newtonsoft.Json.JsonProperty("currency")]
        public string Currency { get; set; }

        [Newtonsoft.Json.JsonProperty("currency_long")]
        public string CurrencyLong { get; set; }

        [Newtonsoft.Json.JsonProperty("fee_precision")]
        public int FeePrecition { get; set; }

        [Newtonsoft.Json.JsonProperty("min_confirmations")]
        public int MinConfirmations { get; set; }

        [Newtonsoft.Json.JsonProperty("min_withdrawal_fee")]
        public decimal MinWithdrawalFee { get; set; }

        [Newtonsoft.Json.JsonProperty("withdrawal_fee")]
        public decimal WithdrawalFee { get; set; }

    }
}
