using Newtonsoft.Json;
using WooXVendor.Models.Private;

namespace WooXVendor.API
{
    /// <summary>
    /// An order to send (WooXTradingVendor's PlaceRegularOrder and PlacePositionalOrder build it through the factories).
    /// Orders with an algo type (stop, stop-limit, trailing stop, positional TP/SL) go to the algo order endpoint.
    /// Unset members are not sent.
    /// </summary>
    internal class WooXOrderRequest
    {
        public string Symbol { get; set; }
        public WooXSide Side { get; set; }
        public WooXOrderType? Type { get; set; }
        public WooXAlgoOrderType? AlgoType { get; set; }
        public double? Price { get; set; }
        public double? TriggerPrice { get; set; }
        [JsonProperty("quantity")]
        public double? OrderQuantity { get; set; }
        [JsonProperty("amount")]
        public double? OrderAmount { get; set; }
        public bool? ReduceOnly { get; set; }
        public double? VisibleQuantity { get; set; }
        public string OrderTag { get; set; }
        [JsonProperty("positionSide")]
        public WooXPositionSide? PositionMode { get; set; }
        public double? CallbackValue { get; set; }
        public double? ActivatedPrice { get; set; }
        public WooXChildOrderRequest[] ChildOrders { get; set; }

        [JsonIgnore]
        public bool IsAlgoOrder => this.AlgoType.HasValue;

        public static WooXOrderRequest CreateMarket(WooXSymbol symbol, WooXSide side)
            => new() { Symbol = symbol.SymbolId, Side = side, Type = WooXOrderType.Market };

        public static WooXOrderRequest CreateStopMarket(WooXSymbol symbol, double triggerPrice, WooXSide side)
            => new() { Symbol = symbol.SymbolId, Side = side, Type = WooXOrderType.Market, AlgoType = WooXAlgoOrderType.Stop, TriggerPrice = triggerPrice };

        public static WooXOrderRequest CreateLimit(WooXSymbol symbol, double price, double quantity, WooXSide side, WooXOrderType type)
            => new() { Symbol = symbol.SymbolId, Side = side, Type = type, Price = price, OrderQuantity = quantity };

        public static WooXOrderRequest CreateStopLimit(WooXSymbol symbol, double price, double triggerPrice, double quantity, WooXSide side, WooXOrderType type)
            => new() { Symbol = symbol.SymbolId, Side = side, Type = type, AlgoType = WooXAlgoOrderType.Stop, Price = price, TriggerPrice = triggerPrice, OrderQuantity = quantity };

        public static WooXOrderRequest CreateTrailingStop(WooXSymbol symbol, WooXSide side, double callbackValue, double quantity, double? activationPrice)
            => new() { Symbol = symbol.SymbolId, Side = side, Type = WooXOrderType.Market, AlgoType = WooXAlgoOrderType.Trailing, CallbackValue = callbackValue, OrderQuantity = quantity, ActivatedPrice = activationPrice };

        /// <summary>A position's take-profit/stop-loss legs in one request; they close the position.</summary>
        public static WooXOrderRequest CreatePositionalTpSl(WooXSymbol symbol, WooXChildOrderRequest[] childOrders)
            => new()
            {
                Symbol = symbol.SymbolId,
                Side = childOrders.Length > 0 ? childOrders[0].Side : WooXSide.SELL,
                AlgoType = WooXAlgoOrderType.PositionalSlTp,
                ReduceOnly = true,
                ChildOrders = childOrders
            };
    }

    /// <summary>A leg of a positional TP/SL request.</summary>
    internal class WooXChildOrderRequest
    {
        public WooXAlgoOrderType AlgoType { get; set; }
        public WooXSide Side { get; set; }
        public double TriggerPrice { get; set; }
        public WooXOrderType Type { get; set; } = WooXOrderType.ClosePosition;
        public bool ReduceOnly { get; set; } = true;
    }

    /// <summary>A cancel of one order (with its id) or of all the symbol's orders (without).</summary>
    internal class WooXCancelOrderRequest
    {
        public WooXCancelOrderRequest(WooXSymbol symbol, string orderId = null)
        {
            this.Symbol = symbol.SymbolId;
            this.OrderId = orderId;
        }

        public string Symbol { get; }
        public string OrderId { get; }
        public bool IsAlgoOrderRequest { get; set; }
    }
}
