/*
 * Holds the margin account's summary figures, each a double filled from its JSON key.
 * PoloniexAccount creates an empty instance in its constructor, so every value reads 0 until
 * deserialized data replaces the object or sets its properties.
 */
using Newtonsoft.Json;

namespace 낷
{
    class MarginSummary
    {
        private double totalValue;
        private double pnl;
        private double lendingFees;
        private double netValue;

        private double totalBorrowedValue;
        private double currentMargin;

        [JsonProperty(PropertyName = "totalValue")]
        public double TotalValue
        {
            get { return totalValue; }
            set { totalValue = value; }
        }

        /// <summary>
        /// The JSON key is "pl", not "pnl". MarginPosition binds the same key, so keep the two
        /// attributes in step when renaming.
        /// </summary>
        [JsonProperty(PropertyName = "pl")]
        public double PnL
        {
            get { return pnl; }
            set { pnl = value; }
        }

        [JsonProperty(PropertyName = "lendingFees")]
        public double LendingFees
        {
            get { return lendingFees; }
            set { lendingFees = value; }
        }

        /// <summary>
        /// NetValue is stored as sent. It is not derived from TotalValue, PnL and LendingFees here.
        /// </summary>
        [JsonProperty(PropertyName = "netValue")]
        public double NetValue
        {
            get { return netValue; }
            set { netValue = value; }
        }

        [JsonProperty(PropertyName = "totalBorrowedValue")]
        public double TotalBorrowedValue
        {
            get { return totalBorrowedValue; }
            set { totalBorrowedValue = value; }
        }

        /// <summary>
        /// CurrentMargin is stored as parsed, and no range is enforced on it.
        /// </summary>
        [JsonProperty(PropertyName = "currentMargin")]
        public double CurrentMargin
        {
            get { return currentMargin; }
            set { currentMargin = value; }
        }
    }
}
