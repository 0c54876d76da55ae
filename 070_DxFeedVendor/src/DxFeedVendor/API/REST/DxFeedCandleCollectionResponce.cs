/*
 * Reply that holds, under the JSON key "Candle", an array of candle price-level items for each
 * symbol key, plus the inherited status.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace DxFeedVendor.API.REST
{
    internal class DxFeedCandleCollectionResponce : DxFeedBaseResponce
    {
        [JsonProperty("Candle")]
        public Dictionary<string, DxFeedCandlePriceLevel[]> CandlesBySymbol { get; set; }

        public DxFeedCandleCollectionResponce()
        {
        }
    }
}
