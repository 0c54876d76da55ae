using Newtonsoft.Json;

namespace WooXVendor
{
    /// <summary>A token of the exchange's assets list (WooXConnector.GetAssets).</summary>
    internal class WooXAsset
    {
        [JsonProperty("token")]
        public string Token { get; set; }

        [JsonProperty("balance_token")]
        public string BalanceToken { get; set; }

        [JsonProperty("fullname")]
        public string FullName { get; set; }

        [JsonProperty("decimals")]
        public int? Decimals { get; set; }
    }
}
