/*
 * Groups several ratio sets from one fundamentals JSON response, each bound to its snake_case key,
 * with dictionary keys taken straight from the JSON object names.
 */
using System.Collections.Generic;
using System.Text.Json.Serialization;

namespace ElraZo.RestApi.Models.Fundamentals
{
    
    public class RatioTable
    {
        /// <summary>
        /// Both operation-ratio properties need a JSON array of objects, unlike the single objects
        /// behind the earning-ratio and alpha-beta dictionaries.
        /// </summary>
        [JsonPropertyName("operation_ratios_restate")]
        public Dictionary<string, OperationRatios>[] OperationRatiosRestate { get; set; }

        [JsonPropertyName("operation_ratios_a_o_r")]
        public Dictionary<string, OperationRatios>[] OperationRatiosAOR { get; set; }

        [JsonPropertyName("earning_ratios_restate")]
        public Dictionary<string, EarningRatiosRestate> EarningRatiosRestate { get; set; }

        [JsonPropertyName("valuation_ratios")]
        public ValuationRatios ValuationRatios { get; set; }

        [JsonPropertyName("alpha_beta")]
        public Dictionary<string, AlphaBeta> AlphaBeta { get; set; }
    }
}
