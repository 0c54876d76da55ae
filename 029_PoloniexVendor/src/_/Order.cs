using Newtonsoft.Json;
using System;

namespace 낷
{
    /// <summary>
    /// Model of an order
    /// </summary>
    class Order : PoloniexTradeBase, IEquatable<Order>
    {
        /// <summary>
        /// OrderNumber is a long, so ids above Int32 range still fit.
        /// </summary>
        private long orderId;
        private double startingAmount;
        private bool margin;

        private PoloniexOrderStatus status;

        /// <summary>
        /// Unique order id
        /// </summary>
        [JsonProperty(PropertyName = "orderNumber")]
        public long OrderId
        {
            get { return orderId; }
            set { orderId = value; }
        }

        /// <summary>
        /// Starting amount of the order
        /// </summary>
        [JsonProperty(PropertyName = "startingAmount")]
        public double StartingAmount
        {
            get { return startingAmount; }
            set { startingAmount = value; }
        }

        /// <summary>
        /// The margin specifier
        /// </summary>
        [JsonProperty(PropertyName = "margin")]
        public bool Margin
        {
            get { return margin; }
            set { margin = value; }
        }

        /// <summary>
        /// Current state of the order
        /// </summary>
        public PoloniexOrderStatus Status
        {
            get { return status; }
            set { status = value; }
        }

        /// <summary>
        /// AccountType of this trade
        /// </summary>
        public override PoloniexAccountType AccountType
        {
            // Derived from Margin, not stored: false maps to 냫낧 and true maps to 냫냲.
            get
            {
                if (!Margin)
                    return PoloniexVendor.PoloniexAccountType.Spot;
                else
                    return PoloniexVendor.PoloniexAccountType.Margin;
            }
        }

        /// <summary>
        /// Orders not yet given a status report PoloniexOrderStatus.냫내.
        /// </summary>
        public Order()
        {
            // default value
            Status = PoloniexVendor.PoloniexOrderStatus.Open;
        }
        /// <summary>
        /// Compares id, date, side, price and amount only. StartingAmount, Margin and Status are
        /// ignored, and doubles are compared exactly. GetHashCode is not overridden to match. A
        /// null argument throws.
        /// </summary>
        public bool Equals(Order other)
        {
            if ((OrderId != other.OrderId) ||
                (Date != other.Date) ||
                (Side != other.Side) ||
                (Price != other.Price) ||
                (Amount != other.Amount))
                return false;

            return true;
        }
    }
}
