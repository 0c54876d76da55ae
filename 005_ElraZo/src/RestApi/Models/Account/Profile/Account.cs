using System;
using System.Text.Json.Serialization;

namespace ElraZo.RestApi.Models.Account.Profile
{
    /// <summary>
    /// Account
    /// </summary>
    public sealed class Account
    {
        /// <summary>
        /// C# Model Constructor
        /// </summary>
        public Account()
        {
        }

        /// <summary>
        /// Brokerage account number.
        /// </summary>
        [JsonPropertyName("account_number")]
        public string AccountNumber { get; set; }

        /// <summary>
        /// Account Classification
        /// </summary>
        [JsonPropertyName("classification")]
        public string Classification { get; set; }

        /// <summary>
        /// The date the account was created.
        /// </summary>
        [JsonPropertyName("date_created")]
        public DateTime DateCreated { get; set; }

        /// <summary>
        /// Value representing pattern day trader designation.
        /// </summary>
        [JsonPropertyName("day_trader")]
        public bool DayTrader { get; set; }

        /// <summary>
        /// Option leveling for the account.
        /// </summary>
        [JsonPropertyName("option_level")]
        public int OptionLevel { get; set; }

        /// <summary>
        /// Status of the account.
        /// </summary>
        [JsonPropertyName("status")]
        public string Status { get; set; }

        /// <summary>
        /// Account type (cash or margin).
        /// </summary>
        [JsonPropertyName("type")]
        public string Type { get; set; }

        /// <summary>
        /// The last date the account was updated.
        /// </summary>
        [JsonPropertyName("last_update_date")]
        public DateTime LastUpdateDate { get; set; }
    }
}
