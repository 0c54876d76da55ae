/*
 * Holds one asset entry read by Newtonsoft.Json from snake_case keys; Decimals is nullable, so a
 * missing or null value stays null.
 */
namespace Unbroken.WooXVendor
{
    using System;

    using Newtonsoft.Json;

    internal class ClientGetAssetsData
    {
        [JsonProperty("token")]
        public String Token { get; set; }

        [JsonProperty("fullname")]
        public String FullName { get; set; }

        [JsonProperty("balance_token")]
        public String BalanceToken { get; set; }

        [JsonProperty("decimals")]
        public Int16? Decimals { get; set; }
    }
}
