/*
 * Receives an account's calculated state from JSON. Each double property reads the field named in
 * its JsonPropertyName attribute, and trades holds the per-trade calculated states. The lowercase
 * property names marginCallMarginUsed and trades don't change binding, because the attribute
 * supplies the JSON name.
 */
using System.Collections.Generic;
using System.Text.Json.Serialization;

namespace OandaV20Vendor.OandaAPIWrapper.DataTypes
{
    internal sealed class AccountState
    {
        [JsonPropertyName("unrealizedPL")]
        public double UnrealizedPL { get; set; }
        /// <summary>
        /// The JSON name is the upper-case "NAV", unlike the camel-case fields around it, and the
        /// attribute keeps that spelling.
        /// </summary>
        [JsonPropertyName("NAV")]
        public double NetAssetValue { get; set; }
        [JsonPropertyName("marginUsed")]
        public double MarginUsed { get; set; }
        [JsonPropertyName("marginAvailable")]
        public double MarginAvailable { get; set; }
        [JsonPropertyName("positionValue")]
        public double PositionValue { get; set; }
        [JsonPropertyName("marginCloseoutUnrealizedPL")]
        public double MarginCloseoutUnrealizedPL { get; set; }
        [JsonPropertyName("marginCloseoutNAV")]
        public double MarginCloseoutNAV { get; set; }
        [JsonPropertyName("marginCloseoutMarginUsed")]
        public double MarginCloseoutMarginUsed { get; set; }
        [JsonPropertyName("marginCloseoutPercent")]
        public double MarginCloseoutPercent { get; set; }
        [JsonPropertyName("withdrawalLimit")]
        public double WithdrawalLimit { get; set; }
        [JsonPropertyName("marginCallMarginUsed")]
        public double marginCallMarginUsed { get; set; }
        [JsonPropertyName("marginCallPercent")]
        public double MarginCallPercent { get; set; }

        /// <summary>
        /// Stays null when the JSON has no "trades" field, so code that iterates it must allow for
        /// null.
        /// </summary>
        [JsonPropertyName("trades")]
        public List<CalculatedTradeState> trades { get; set; }
    }
}
