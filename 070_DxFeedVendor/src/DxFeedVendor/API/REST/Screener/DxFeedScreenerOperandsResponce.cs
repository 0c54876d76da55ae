/*
 * Screener metadata reply listing the instrument categories and the available datapoints, read
 * from the keys instrumentCategories and datapoints.
 */
using Newtonsoft.Json;

namespace DxFeedVendor.API.REST.Screener
{
    internal class DxFeedScreenerOperandsResponce
    {
        [JsonProperty("instrumentCategories")]
        public DxFeedScreenerInstrumentCategories[] InstrumentCategories { get; set; }
        [JsonProperty("datapoints")]
        public DxFeedScreenerOperand[] Datapoints { get; set; }

        public DxFeedScreenerOperandsResponce()
        {
        }
    }
}
