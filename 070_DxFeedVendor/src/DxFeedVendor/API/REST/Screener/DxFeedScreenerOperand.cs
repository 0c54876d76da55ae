/*
 * Describes an available screener datapoint: its name, signature, parameters and value type. The
 * JSON key instrumentCategory is read into the property named Underlying.
 */
using DxFeedVendor.API.Models;
using Newtonsoft.Json;

namespace DxFeedVendor.API.REST.Screener
{
    internal class DxFeedScreenerOperand
    {
        [JsonProperty("instrumentCategory")]
        public string Underlying { get; set; }
        [JsonProperty("signature")]
        public string Signature { get; set; }
        [JsonProperty("name")]
        public string Name { get; set; }
        [JsonProperty("parameters")]
        public DxFeedScreenerOperandParameter[] Parameters { get; set; }
        [JsonProperty("type")]
        public DxFeedScreenerValueType Type { get; set; }

        public DxFeedScreenerOperand()
        {
        }
    }
}
