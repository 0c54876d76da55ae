using System;
using Newtonsoft.Json;

namespace KuCoinVendor.API.DerivativeExchange
{
    /// <summary>
    /// Funding-rate message; the platform-facing members map onto the raw fields.
    /// </summary>
    internal class WSMarkPriceRespond : 냬.IFundingRecord
    {
        /// <summary>symbol name</summary>
        [JsonProperty("symbol")]
        public string Symbol { get; set; }
        /// <summary>granularity (milisecond)</summary>
        [JsonProperty("granularity")]
        public long Granularity { get; set; }
        /// <summary>Timestamp</summary>
        [JsonProperty("timePoint")]
        public long TimePoint { get; set; }
        /// <summary>funding rate</summary>
        [JsonProperty("value")]
        public double? Value { get; set; }
        /// <summary>predicted funding rate</summary>
        [JsonProperty("predictedValue")]
        public double PredictedValue { get; set; }
        /// <summary>upper limit of the funding rate</summary>
        [JsonProperty("fundingRateCap")]
        public double FundingRateCap { get; set; }
        /// <summary>lower limit of the funding rate</summary>
        [JsonProperty("fundingRateFloor")]
        public double FundingRateFloor { get; set; }
        /// <summary>funding rate calculation cycle (millisecond)</summary>
        [JsonProperty("period")]
        public int Period { get; set; }
        /// <summary>funding settlement time</summary>
        [JsonProperty("fundingTime")]
        public long FundingTime { get; set; }
        /// <summary>
        /// A missing "value" gives a null funding rate.
        /// </summary>
        public double? FundingRate { get { return this.Value; } }
        /// <summary>
        /// A missing fundingTime reads as 0, which gives the Unix epoch instead of null, so this is
        /// never null.
        /// </summary>
        public DateTime? NextFundingTime { get { return DateTimeOffset.FromUnixTimeMilliseconds(this.FundingTime).UtcDateTime;} }

        /// <summary>
        /// Always true, so every message of this type is accepted for an update.
        /// </summary>
        public bool IsValid { get { return true; } }
    }
}
