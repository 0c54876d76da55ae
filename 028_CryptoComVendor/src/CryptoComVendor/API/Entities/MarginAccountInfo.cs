/*
 * Maps a margin account-summary reply: per-account balances plus totals for balance, equity,
 * borrowing and accrued interest.
 */
using Newtonsoft.Json;

namespace CryptoComVendor.API.Entities
{
    class MarginAccountInfo
    {
        [JsonProperty("accounts")]
        public CryptoComMarginAccountBalance[] Accounts { get; set; }

        /// <summary>
        /// Each total comes as a pair, one in `Currency` and one with a "_btc" suffix, read into
        /// separate properties.
        /// </summary>
        [JsonProperty("total_balance")]
        public double TotalBalance { get; set; }

        [JsonProperty("total_balance_btc")]
        public double TotalBalanceBTC { get; set; }

        [JsonProperty("equity_value")]
        public double Equity { get; set; }

        [JsonProperty("equity_value_btc")]
        public double EquityBTC { get; set; }

        [JsonProperty("total_borrowed")]
        public double TotalBorrowed { get; set; }

        [JsonProperty("total_borrowed_btc")]
        public double TotalBorrowedBTC { get; set; }

        [JsonProperty("total_accrued_interest")]
        public double TotalAccruedInterest { get; set; }

        [JsonProperty("total_accrued_interest_btc")]
        public double TotalAccruedInterestBTC { get; set; }

        /// <summary>
        /// Names the unit of the non-BTC totals above.
        /// </summary>
        [JsonProperty("currency")]
        public string Currency { get; set; }
    }
}
