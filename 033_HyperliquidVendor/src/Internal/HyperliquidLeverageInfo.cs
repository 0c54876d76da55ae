/*
 * Holds one leverage setting read from JSON as a type string and an integer value.
 */
using Newtonsoft.Json;

// ReSharper disable once CheckNamespace
namespace HyperliquidVendor.Internal
{
    internal class HyperliquidLeverageInfo
    {
        [JsonProperty("type")]
        public string Type { get; set; }
        [JsonProperty("value")]
        public int Value { get; set; }
    }
}
