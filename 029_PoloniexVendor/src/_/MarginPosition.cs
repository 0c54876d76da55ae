using Newtonsoft.Json;
using PoloniexVendor.PoloniexAPI.Models;
using System;

namespace 낷
{
    /// <summary>
    /// Represents an active margined position
    /// </summary>
    class MarginPosition : PoloniexTradeBase, IEquatable<MarginPosition>
    {
        private double basePrice;
        private double liquidationPrice;
        private double pnl;
        private double lendingFees;

        /// <summary>
        /// Price of opening the margined position
        /// </summary>
        [JsonProperty(PropertyName = "basePrice")]
        public double BasePrice
        {
            get { return basePrice; }
            set { basePrice = value; }
        }

        /// <summary>
        /// The current price at which this position will liquidate
        /// </summary>
        [JsonProperty(PropertyName = "liquidationPrice")]
        public double LiquidationPrice
        {
            get { return liquidationPrice; }
            set { liquidationPrice = value; }
        }

        /// <summary>
        /// Current profit or loss on the position
        /// </summary>
        [JsonProperty(PropertyName = "pl")]
        public double PnL
        {
            // The JSON key is "pl".
            get { return pnl; }
            set { pnl = value; }
        }

        /// <summary>
        /// Total amount payable for margining the position
        /// </summary>
        [JsonProperty(PropertyName = "lendingFees")]
        public double LendingFees
        {
            get { return lendingFees; }
            set { lendingFees = value; }
        }

        /// <summary>
        /// Always 냫냲, since a margin position is never a plain exchange account.
        /// </summary>
        public override PoloniexAccountType AccountType
        {
            get
            {
                return PoloniexVendor.PoloniexAccountType.Margin;
            }
        }

        /// <summary>
        /// No id is compared; positions match on date, side, prices and amount. PnL and LendingFees
        /// are ignored, so updates to them don't break equality. A null argument throws.
        /// </summary>
        public bool Equals(MarginPosition other)
        {
            if ((Date != other.Date) ||
                (Side != other.Side) ||
                (BasePrice != other.BasePrice) ||
                (LiquidationPrice != other.LiquidationPrice) ||
                (Amount != other.Amount))
                return false;

            return true;
        }
    }
}
