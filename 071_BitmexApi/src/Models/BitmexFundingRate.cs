/*
 * Carries one funding-rate record per symbol and timestamp, read from JSON, with a one-line text
 * form for display.
 */
using Newtonsoft.Json;
using System;

namespace Bitmex.Api.Models
{
    public class BitmexFundingRate
    {
        [JsonProperty(PropertyName = "timestamp")]
        public DateTime Timestamp { get; set; }

        [JsonProperty(PropertyName = "symbol")]
        public String Symbol { get; set; }

        [JsonProperty(PropertyName = "fundingInterval")]
        public DateTime FundingInterval { get; set; }

        [JsonProperty(PropertyName = "fundingRate")]
        public Double FundingRate { get; set; }

        [JsonProperty(PropertyName = "fundingRateDaily")]
        public Double FundingRateDaily { get; set; }

        public override String ToString()
        {
            // The P5 format multiplies by 100 and keeps five decimals, so a rate of 0.000125
            // prints as 0.01250 %, with symbol placement set by the current culture.
            return $"{this.Timestamp} | {this.FundingRate:P5} | {this.FundingRateDaily:P5}";
        }
    }
}
