/*
 * Carries order data both ways. PoloniexOrderRequest gathers the parameters a caller fills in for
 * an order. PoloniexOrderResult holds a reply mapped from the success, orderNumber and message
 * keys, or a failed result built locally through Empty or FromError.
 */
namespace PoloniexVendor.PoloniexAPI
{
    using Newtonsoft.Json;

    /// <summary>
    /// Has no JsonProperty attributes, so its property names are not tied to any wire format in
    /// this class, and no value is checked on assignment.
    /// </summary>
    class PoloniexOrderRequest
    {
        string symbol;
        public string Symbol
        {
            get
            {
                return symbol;
            }
            set
            {
                symbol = value;
            }
        }

        double price;
        public double Price
        {
            get
            {
                return price;
            }
            set
            {
                price = value;
            }
        }

        double stopPrice;
        public double StopPrice
        {
            get
            {
                return stopPrice;
            }
            set
            {
                stopPrice = value;
            }
        }

        double amount;
        public double Amount
        {
            get
            {
                return amount;
            }
            set
            {
                amount = value;
            }
        }

        long orderId;
        public long OrderId
        {
            get
            {
                return orderId;
            }
            set
            {
                orderId = value;
            }
        }

        string timeInForce;
        public string TimeInForce
        {
            get
            {
                return timeInForce;
            }
            set
            {
                timeInForce = value;
            }
        }

        /// <summary>
        /// A public field rather than a property, unlike every other member of this class.
        /// </summary>
        public PoloniexOrderType PoloniexOrderType;
    }

    class PoloniexOrderResult
    {
        /// <summary>
        /// Builds a new instance on each access, so a caller that changes the returned object does
        /// not affect later uses of Empty.
        /// </summary>
        public static PoloniexOrderResult Empty => new PoloniexOrderResult { Success = false, Message = "Failed" };

        bool success;
        [JsonProperty(PropertyName = "success")]
        public bool Success
        {
            get
            {
                return success;
            }
            set
            {
                success = value;
            }
        }

        long? orderId;
        /// <summary>
        /// Nullable, so a reply without orderNumber leaves it null instead of 0.
        /// </summary>
        [JsonProperty(PropertyName = "orderNumber")]
        public long? OrderId
        {
            get
            {
                return orderId;
            }
            set
            {
                orderId = value;
            }
        }

        string message;
        [JsonProperty(PropertyName = "message")]
        public string Message
        {
            get
            {
                return message;
            }
            set
            {
                message = value;
            }
        }

        /// <summary>
        /// Same shape as Empty but with the caller's message: Success is false and OrderId stays
        /// null.
        /// </summary>
        public static PoloniexOrderResult FromError(string message)
        {
            return new PoloniexOrderResult { Success = false, Message = message };
        }
    }
}
