/*
 * Carries the account's maker and taker fee rates, thirty-day volume and next tier value. Each is
 * a double bound to the same-named JSON key.
 */
using Newtonsoft.Json;

namespace 낷
{
    class FeeInfo
    {
        /// <summary>
        /// Fee values are kept as parsed, and nothing here converts between fractions and
        /// percentages. Code that applies them to a trade amount must use the same scale the JSON
        /// uses.
        /// </summary>
        private double makerFee;
        private double takerFee;
        private double thirtyDayVolume;
        private double nextTier;

        [JsonProperty(PropertyName = "makerFee")]
        public double MakerFee
        {
            get { return makerFee; }
            set { makerFee = value; }
        }

        [JsonProperty(PropertyName = "takerFee")]
        public double TakerFee
        {
            get { return takerFee; }
            set { takerFee = value; }
        }

        [JsonProperty(PropertyName = "thirtyDayVolume")]
        public double ThirtyDayVolume
        {
            get { return thirtyDayVolume; }
            set { thirtyDayVolume = value; }
        }

        [JsonProperty(PropertyName = "nextTier")]
        public double NextTier
        {
            get { return nextTier; }
            set { nextTier = value; }
        }
    }
}
