/*
 * Holds one token's margin and collateral settings read by Newtonsoft.Json; the ratio and factor
 * values are nullable and stay null when absent.
 */
namespace Unbroken.WooXVendor
{
    using System;

    using Newtonsoft.Json;

    internal class ClientGetCoinMarginRatioData
    {
        [JsonProperty("token")]
        public String Token { get; set; }

        [JsonProperty("collateral_ratio")]
        public Double? CollateralRatio { get; set; }

        [JsonProperty("margin_factor")]
        public Double? MarginFactor { get; set; }

        [JsonProperty("futures_margin_factor")]
        public Double? FuturesMarginFactor { get; set; }

        /// <summary>
        /// These Boolean flags are not nullable, so a missing key leaves them false, while a JSON
        /// null fails deserialization.
        /// </summary>
        [JsonProperty("collateral")]
        public Boolean Collateral { get; set; }

        [JsonProperty("can_collateral")]
        public Boolean CanCollateral { get; set; }

        [JsonProperty("can_short")]
        public Boolean CanShort { get; set; }

        [JsonProperty("stable")]
        public Boolean Stable { get; set; }
    }
}
