/*
 * One parameter of a screener datapoint: its name, its value type and its default value, with the
 * default always kept as a string.
 */
using DxFeedVendor.API.Models;
using Newtonsoft.Json;

namespace DxFeedVendor.API.REST.Screener
{
    internal class DxFeedScreenerOperandParameter
    {
        [JsonProperty("name")]
        public string Name { get; set; }
        [JsonProperty("type")]
        public DxFeedScreenerValueType Type { get; set; }
        [JsonProperty("defaultValue")]
        public string DefaultValue { get; set; }

        public DxFeedScreenerOperandParameter()
        {
        }
    }
}
