/*
 * Builds the JSON body for a derivatives order by mapping the platform's symbol, quantity, side
 * and time-in-force onto exchange fields. The constructors fill the contract code, the formatted
 * volume and the side, then optionally the leverage, client order id and open/close offset. The
 * static Create overloads then pick order_price_type from the price kind, the post-only flag and
 * the time-in-force. Fields that no path sets stay null.
 */
using HuobiGlobalFullVendor.API;
using HuobiGlobalFullVendor.UsdtSwaps;
using Newtonsoft.Json;
using TradingPlatform.BusinessLayer;

namespace HuobiGlobalFullVendor.Derivatives
{
    internal class PlaceOrderRequest
    {
        /// <summary>
        /// The JSON key is contract_code, and the constructor fills it from
        /// ContractSymbol.ContractCode rather than from a display symbol.
        /// </summary>
        [JsonProperty("contract_code")]
        public string Symbol { get; set; }

        [JsonProperty("client_order_id")]
        public long? ClientOrderId { get; set; }

        /// <summary>
        /// Only the limit-price path of Create fills this field. Trigger orders use OrderPrice
        /// instead.
        /// </summary>
        [JsonProperty("price")]
        public string Price { get; set; }

        [JsonProperty("order_price")]
        public string OrderPrice { get; set; }
        /// <summary>
        /// 触发单的触发价
        /// </summary>
        [JsonProperty("trigger_price")]
        public string TriggerPrice { get; private set; }

        [JsonProperty("volume")]
        public string Volume { get; set; }

        [JsonProperty("direction")]
        public HoubiGlobalSide? Side { get; set; }

        [JsonProperty("lever_rate")]
        public int? LeverageRate
        {
            get; set;
        }

        /// <summary>
        /// 开平方向
        /// </summary>
        [JsonProperty("offset")]
        public HoubiGlobalDirevativeOrderOffset? Offset {
            get; set;
        }

        [JsonProperty("trigger_type")]
        public HoubiGlobalDirevativeTriggerOrderType? TriggerType {
            get; set;
        }

        /// <summary>
        /// 价格类型
        /// </summary>
        [JsonProperty("order_price_type")]
        public HoubiGlobalDirevativeOrderPriceType? PriceType {
            get; set;
        }

        /// <summary>
        /// Leaves every field null, so callers using this constructor must set each field they
        /// need.
        /// </summary>
        public PlaceOrderRequest()
        { }

        /// <param name="symbol"></param>
        /// <param name="qty"></param>
        /// <param name="side"></param>
        public PlaceOrderRequest(ContractSymbol symbol, double qty, TradingPlatform.BusinessLayer.Side side)
        {
            // Volume and prices are sent as text produced by FormatHelper.FormatNumber, not as
            // JSON numbers.
            Volume = FormatHelper.FormatNumber(qty);
            Symbol = symbol.ContractCode;
            // Any side other than Buy maps to Sell.
            Side = side == TradingPlatform.BusinessLayer.Side.Buy ? HoubiGlobalSide.Buy : HoubiGlobalSide.Sell;
        }

        /// <summary>
        /// Runs the three-argument constructor first, then adds leverage, the optional client id
        /// and the offset. No price or price type is set here.
        /// </summary>
        public PlaceOrderRequest(ContractSymbol symbol, double qty, TradingPlatform.BusinessLayer.Side side, int leverage, bool isOpen, long? clientOrderId = null) : this(symbol, qty, side)
        {
            LeverageRate = leverage;
            ClientOrderId = clientOrderId;
            // isOpen true opens a position and false closes one. No third offset value can come
            // from this constructor.
            Offset = isOpen ? HoubiGlobalDirevativeOrderOffset.Open : HoubiGlobalDirevativeOrderOffset.Close;
        }

        /// <summary>
        /// Builds an order that carries no price of its own, using the Opponent price types. For
        /// example, GTC maps to Opponent and IOC maps to Opponent_IOC. A time-in-force other than
        /// FOK, GTC or IOC leaves PriceType null.
        /// </summary>
        internal static PlaceOrderRequest Create(ContractSymbol symbol, double qty, TradingPlatform.BusinessLayer.Side side, int leverage, bool isOpen, TimeInForce timeInForce, long? clientOrderId = null)
        {
            var request = new PlaceOrderRequest(symbol, qty, side, leverage, isOpen, clientOrderId);

            switch (timeInForce)
            {
                case TimeInForce.FOK:
                    request.PriceType = HoubiGlobalDirevativeOrderPriceType.Opponent_FOK;
                    break;
                case TimeInForce.GTC:
                    request.PriceType = HoubiGlobalDirevativeOrderPriceType.Opponent;
                    break;
                case TimeInForce.IOC:
                    request.PriceType = HoubiGlobalDirevativeOrderPriceType.Opponent_IOC;
                    break;
            }

            return request;
        }

        /// <summary>
        /// Picks the price type from placeOrderPriceType and then timeInForce. For example,
        /// OrderPrice with postOnly false and IOC sets Price and PriceType IOC. For the Optimal
        /// kinds the price argument is ignored and Price stays null.
        /// </summary>
        internal static PlaceOrderRequest Create(ContractSymbol symbol, double price, double qty, TradingPlatform.BusinessLayer.Side side, int leverage, bool postOnly, bool isOpen, TimeInForce timeInForce, HoubiGlobalDirevativePlaceOrderPriceType placeOrderPriceType,
            long? clientOrderId = null)
        {
            var request = new PlaceOrderRequest(symbol, qty, side, leverage, isOpen, clientOrderId);

            switch (placeOrderPriceType)
            {
                case HoubiGlobalDirevativePlaceOrderPriceType.OrderPrice:
                    request.Price = FormatHelper.FormatNumber(price);
                    // postOnly is checked only for OrderPrice, and when true it wins over
                    // timeInForce. OrderPrice with postOnly true and FOK still yields PostOnly.
                    if (postOnly)
                    {
                        request.PriceType = HoubiGlobalDirevativeOrderPriceType.PostOnly;
                    }
                    else
                    {

                        switch (timeInForce)
                        {
                            case TimeInForce.FOK:
                                request.PriceType = HoubiGlobalDirevativeOrderPriceType.FOK;
                                break;
                            case TimeInForce.GTC:
                                request.PriceType = HoubiGlobalDirevativeOrderPriceType.Limit;
                                break;
                            case TimeInForce.IOC:
                                request.PriceType = HoubiGlobalDirevativeOrderPriceType.IOC;
                                break;
                        }
                    }
                    break;

                // Each Optimal kind follows the same pattern: GTC gives the plain type, and FOK or
                // IOC gives the suffixed variant.
                case HoubiGlobalDirevativePlaceOrderPriceType.Optimal5:
                    switch (timeInForce)
                    {
                        case TimeInForce.FOK:
                            request.PriceType = HoubiGlobalDirevativeOrderPriceType.Optimal5_FOK;
                            break;
                        case TimeInForce.GTC:
                            request.PriceType = HoubiGlobalDirevativeOrderPriceType.Optimal5;
                            break;
                        case TimeInForce.IOC:
                            request.PriceType = HoubiGlobalDirevativeOrderPriceType.Optimal5_IOC;
                            break;
                    }
                    break;
                case HoubiGlobalDirevativePlaceOrderPriceType.Optimal10:
                    switch (timeInForce)
                    {
                        case TimeInForce.FOK:
                            request.PriceType = HoubiGlobalDirevativeOrderPriceType.Optimal10_FOK;
                            break;
                        case TimeInForce.GTC:
                            request.PriceType = HoubiGlobalDirevativeOrderPriceType.Optimal10;
                            break;
                        case TimeInForce.IOC:
                            request.PriceType = HoubiGlobalDirevativeOrderPriceType.Optimal10_IOC;
                            break;
                    }
                    break;
                case HoubiGlobalDirevativePlaceOrderPriceType.Optimal20:
                    switch (timeInForce)
                    {
                        case TimeInForce.FOK:
                            request.PriceType = HoubiGlobalDirevativeOrderPriceType.Optimal20_FOK;
                            break;
                        case TimeInForce.GTC:
                            request.PriceType = HoubiGlobalDirevativeOrderPriceType.Optimal20;
                            break;
                        case TimeInForce.IOC:
                            request.PriceType = HoubiGlobalDirevativeOrderPriceType.Optimal20_IOC;
                            break;
                    }
                    break;
                case HoubiGlobalDirevativePlaceOrderPriceType.Optimal30:
                    // Returns a fresh request from the lightning overload, discarding the one
                    // built above. The result therefore has no leverage, offset or client order
                    // id, even when they were passed in.
                    return Create(symbol, qty, side, timeInForce);
            }

            // A placeOrderPriceType without a case, or an unmatched timeInForce, reaches here with
            // PriceType still null.
            return request;
        }

        /// <summary>
        /// Uses the three-argument constructor, so LeverageRate, Offset, ClientOrderId and Price
        /// all remain null and only the Lightning price type is added.
        /// </summary>
        internal static PlaceOrderRequest Create(ContractSymbol symbol, double qty, TradingPlatform.BusinessLayer.Side side, TimeInForce timeInForce)
        {
            var request = new PlaceOrderRequest(symbol, qty, side);

            switch (timeInForce)
            {
                case TimeInForce.FOK:
                    request.PriceType = HoubiGlobalDirevativeOrderPriceType.Lightning_FOK;
                    break;
                case TimeInForce.GTC:
                    request.PriceType = HoubiGlobalDirevativeOrderPriceType.Lightning;
                    break;
                case TimeInForce.IOC:
                    request.PriceType = HoubiGlobalDirevativeOrderPriceType.Lightning_IOC;
                    break;
            }

            return request;
        }

        /// <summary>
        /// Builds a trigger order, which takes no client order id and ignores time-in-force.
        /// Optimal5, Optimal10 and Optimal20 map directly, and every other kind, including
        /// OrderPrice and Optimal30, maps to Limit.
        /// </summary>
        internal static PlaceOrderRequest Create(ContractSymbol symbol, double orderPrice, double triggerPrice, double qty, TradingPlatform.BusinessLayer.Side side, bool isOpen, int leverage, HoubiGlobalDirevativePlaceOrderPriceType placeOrderPriceType, HoubiGlobalDirevativeTriggerOrderType triggerType)
        {
            // The object initializer runs after the constructor chain, so the order price, trigger
            // price and trigger type are added on top of the symbol, volume, side, leverage and
            // offset.
            var request = new PlaceOrderRequest(symbol, qty, side, leverage, isOpen) { OrderPrice = FormatHelper.FormatNumber(orderPrice), TriggerPrice = FormatHelper.FormatNumber(triggerPrice), TriggerType = triggerType };

            switch (placeOrderPriceType)
            {
                case HoubiGlobalDirevativePlaceOrderPriceType.Optimal5:
                    request.PriceType = HoubiGlobalDirevativeOrderPriceType.Optimal5;
                    break;
                case HoubiGlobalDirevativePlaceOrderPriceType.Optimal10:
                    request.PriceType = HoubiGlobalDirevativeOrderPriceType.Optimal10;
                    break;
                case HoubiGlobalDirevativePlaceOrderPriceType.Optimal20:
                    request.PriceType = HoubiGlobalDirevativeOrderPriceType.Optimal20;
                    break;
                default:
                    request.PriceType = HoubiGlobalDirevativeOrderPriceType.Limit;
                    break;
            }
            return request;
        }
    }
}
