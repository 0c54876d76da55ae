/*
 * Binds a funding record from the granularity, fundingRate and timestamp JSON fields and exposes
 * it through 냬.IFundingRecord, turning the millisecond timestamp into a UTC DateTime.
 */
namespace 납
{
    using Newtonsoft.Json;

    internal class FundingData : 냬.IFundingRecord
    {
        private int granularity;
        private double rate;
        private long timestamp;

        [JsonProperty("granularity")]
        internal int Granularity
        {
            get { return granularity; }
            set { granularity = value; }
        }

        [JsonProperty("fundingRate")]
        internal double fundingRate
        {
            get { return rate; }
            set { rate = value; }
        }

        [JsonProperty("timestamp")]
        internal long ts
        {
            get { return timestamp; }
            set { timestamp = value; }
        }

        public double? FundingRate => fundingRate;

        public System.DateTime? NextFundingTime => default;

        public System.DateTime Time => System.DateTimeOffset.FromUnixTimeMilliseconds(ts).UtcDateTime;

        /// <summary>
        /// FundingRate wraps a plain double and NextFundingTime is always null, so this is true for
        /// every instance.
        /// </summary>
        public bool IsValid => FundingRate != null || NextFundingTime != null;
    }
}
