using BybitV5API.API.Models;
using System.Text.Json.Serialization;

namespace BybitV5API.API.Requests
{
    /// <summary>
    /// Symbol, side and quantity are required by the constructor; the factories add the type and
    /// time in force.
    /// </summary>
    public class BybitPlaceOrderRequest
    {
        public BybitPlaceOrderRequest(BybitSymbol symbol, double quantity, BybitSide side)
        {
            Symbol = symbol;
            Side = side;
            Quantity = quantity;
        }

        public BybitSymbol Symbol { get; }

        /// <summary>
        /// User customised order ID.
        /// A max of 36 characters. Combinations of numbers, letters (upper and lower cases), dashes, and underscores are supported.
        /// Futures and Options: required for market maker
        /// orderLinkId are required to be unique per subAccount
        /// </summary>
        public string OrderLinkId { get; set; }

        /// <summary>
        /// Order type.
        /// </summary>
        public BybitOrderType? OrderType { get; set; }

        /// <summary>
        /// Time in force.
        /// Order will be canceled if timeInForce is set to BybitTimeInForce.IOC and the quantity cannot be filled instantly. There is no partial fill. 
        /// There is a 10,000 limit on the number of active orders. If the limit is exceeded, the quantity must be fitted and a new order should be placed.
        /// </summary>
        public BybitTimeInForce? TimeInForce { get; set; }

        /// <summary>
        /// Order side.
        /// </summary>
        public BybitSide? Side { get; set; }

        /// <summary>
        /// Order quantity.
        /// Spot: Buy order by value is not supported for SPOT Advanced Trade, Cross Margin, and Isolated Margin orders.
        /// </summary>
        public double? Quantity { get; set; }

        /// <summary>
        /// Order price.
        /// Spot: If you are buying spot at marketPrice and specify the order qty (e.g., qty=1, meaning to buy 1 BTC), then the required margin will temporarily add "1 BTC * 1% = 0.01 BTC".
        /// If the qty you specified is larger than your available balance after add temporary margin, then your order will be rejected.
        /// </summary>
        public double? Price { get; set; }

        /// <summary>
        /// What is a reduce-only order?
        /// true means your position can only reduce in size if this order is triggered.
        /// Futures: required true for those user closing position via reduce-only order in isolate margin mode
        /// </summary>
        public bool? ReduceOnly { get; set; }

        /// <summary>
        /// Used to identify positions in different position modes.
        /// </summary>
        public BybitPositionIdx? PositionIdx { get; set; }

        /// <summary>
        /// Set the stop loss price
        /// </summary>
        public double? StopLoss { get; set; }

        /// <summary>
        /// The price type to trigger stop loss
        /// </summary>
        public BybitTpSlTriggerType? StopLossTriggerType { get; set; }

        /// <summary>
        /// Set the take profit price
        /// </summary>
        public double? TakeProfit { get; set; }

        /// <summary>
        /// The price type to trigger take profit
        /// </summary>
        public BybitTpSlTriggerType? TakeProfitTriggerType { get; set; }

        /// <summary>
        /// What is a Close on Trigger order?
        /// Only for linear order.
        /// close on trigger order must be the only order in the position; no other orders exist
        /// </summary>
        public bool? CloseOnTrigger { get; set; }

        /// <summary>
        /// Used to pass the trigger price of the conditional order
        /// </summary>
        public double? TriggerPrice { get; set; }

        /// <summary>
        /// The price type to trigger trigger price
        /// </summary>
        public BybitTpSlTriggerType? TriggerPriceType { get; set; }

        /// <summary>
        /// RisingEdge/FallingEdge
        /// RisingEdge (will trigger when the LastPrice, marketPrice or IndexPrice has risen to the triggerPrice)
        /// FallingEdge (will active when the LastPrice, marketPrice or IndexPrice has fallen to the triggerPrice)
        /// </summary>
        public BybitTriggerDirection? TriggerDirection { get; set; }

        /// <summary>
        /// Any trigger price makes the order conditional, including stop-limit orders built with a
        /// price.
        /// </summary>
        public bool IsConditionalOrderRequest => TriggerPrice != null;

        /// <summary>
        /// Classification of normal order and conditional order.
        /// To set your Spot order as a conditional order, both spot and Spot Margin (UTA pro mode). (spot above condition order quantity limits)
        /// Normal order and conditional order use different rate limit counters. Due to system performance reasons, if the number of conditional orders and the number of normal orders for a single currency pair exceeds the limits above, 
        /// the following happens:
        /// 1. Spot: Normal orders will be dropped during the matching process, while conditional orders can still be accessed.
        /// 2. Perpetual futures/ Futures: Conditional orders will be dropped during the matching process, while normal orders can still be accessed.
        /// 3. Spot/ Spot margin/ USDC derivatives/ USDC contract: To avoid order cancellation (above condition normal order quantity limits)the number of conditional order is always equal or less than the number of normal order regardless of what the actual trading quantity limit is. 
        /// When your actual amount of conditional orders > actual amount of normal orders under one linear positionIdx, you can only place reduceOnly orders. The orders placed before reaching the limit can still work as normal.
        /// The maximum amount of orders you can hold for each symbol is 500, and such amount is shared between open orders (Limit & Market), Tp/Sl orders and Conditional orders.
        /// </summary>
        public BybitOrderFilter? OrderFilter { get; set; }

        /// <summary>
        /// Generally applicable to normal accounts, portfolio margin account, customer service use
        /// </summary>
        public bool? IsLeverage { get; set; }

        /// <summary>
        /// Market orders use IOC, so any part not filled at once is canceled.
        /// </summary>
        public static BybitPlaceOrderRequest CreateMarketReqest(BybitSymbol symbol, double quantity, BybitSide side)
        {
            return new BybitPlaceOrderRequest(symbol, quantity, side)
            {
                OrderType = BybitOrderType.Market,
                TimeInForce = BybitTimeInForce.IOC
            };
        }
        public static BybitPlaceOrderRequest CreateLimitReqest(BybitSymbol symbol, double price, double quantity, BybitSide side, BybitTimeInForce timeInForce)
        {
            return new BybitPlaceOrderRequest(symbol, quantity, side)
            {
                OrderType = BybitOrderType.Limit,
                Price = price,
                TimeInForce = timeInForce,
            };
        }
        /// <summary>
        /// A stop order is a market order that waits for the trigger price crossed in the given
        /// direction, then runs as IOC.
        /// </summary>
        public static BybitPlaceOrderRequest CreateStopReqest(BybitSymbol symbol, double triggerPrice, double quantity, BybitSide side, BybitTriggerDirection triggerDirection)
        {
            return new BybitPlaceOrderRequest(symbol, quantity, side)
            {
                OrderType = BybitOrderType.Market,
                TriggerPrice = triggerPrice,
                TimeInForce = BybitTimeInForce.IOC,
                TriggerDirection = triggerDirection
            };
        }
        /// <summary>
        /// Sets both the limit price and the trigger price; after triggering, the order rests at
        /// the price under the given time in force.
        /// </summary>
        public static BybitPlaceOrderRequest CreateStopLimitReqest(BybitSymbol symbol, double price, double triggerPrice, double quantity, BybitSide side, BybitTimeInForce timeInForce, BybitTriggerDirection triggerDirection)
        {
            return new BybitPlaceOrderRequest(symbol, quantity, side)
            {
                OrderType = BybitOrderType.Limit,
                Price = price,
                TriggerPrice = triggerPrice,
                TimeInForce = timeInForce,
                TriggerDirection = triggerDirection
            };
        }
    }
}
