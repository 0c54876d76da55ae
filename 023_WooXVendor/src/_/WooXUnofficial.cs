/*
 * Holds the data objects passed to and from the exchange's order and account API. Place-order and
 * cancel-order requests are built in code, and their symbol id is fixed when they are constructed.
 * Transfer, trade and WebSocket message types are mapped by Newtonsoft.Json through the snake_case
 * names in their JsonProperty attributes. Each order factory sets only the fields its order kind
 * needs and leaves the other nullable fields null. Timestamps are kept as raw doubles and are
 * converted to DateTime by TimeConverter on every read.
 */
namespace 냭
{
    using System;
    using System.Collections.Generic;

    using System.Runtime;
    using System.Runtime.CompilerServices;

    using System.Collections.Concurrent;
    using System.Collections;
    using System.Collections.Immutable;

    using System.Net.NetworkInformation;
    using System.Net.Sockets;


    using Newtonsoft.Json;

    using Utils.Common;
    using Utils.Common.Logging;
    using Utils.Common.Storage;

    using StreamConnectionManager;

    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;

    using WooXVendor;
    using WooXVendor.API;
    using WooXVendor.Models.Private;

    /// <summary>
    /// Every field except the symbol is nullable, so an unset value can be told apart from a real
    /// zero or false. The static factories below are the main way to build a request with a
    /// consistent set of fields.
    /// </summary>
    internal class WooXPlaceOrderRequest
    {
        #region Properties

        /// <summary>
        /// This is copied from WooXSymbol.SymbolId by the constructor and has no setter, so a built
        /// request cannot be moved to another symbol.
        /// </summary>
        private readonly string symbol;
        public string Symbol { get => symbol; }

        private WooXSide? side;
        public WooXSide? Side { get => side; set => side = value; }

        private WooXOrderType? type;
        public WooXOrderType? Type { get => type; set => type = value; }

        private double? price;
        public double? Price { get => price; set => price = value; }

        private double? orderQuantity;
        public double? OrderQuantity { get => orderQuantity; set => orderQuantity = value; }
        /// <summary>
        /// None of the factories set this, so a caller must assign it directly when it sizes an
        /// order by amount rather than by quantity.
        /// </summary>
        private double? orderAmount;
        public double? OrderAmount { get => orderAmount; set => orderAmount = value; }

        private bool? reduceOnly;
        public bool? ReduceOnly { get => reduceOnly; set => reduceOnly = value; }

        private double? visibleQuantity;
        public double? VisibleQuantity { get => visibleQuantity; set => visibleQuantity = value; }
        private string orderTag;
        public string OrderTag { get => orderTag; set => orderTag = value; }

        private double? triggerPrice;
        public double? TriggerPrice { get => triggerPrice; set => triggerPrice = value; }

        private WooXOrderCombinationType? orderCombinationType;
        public WooXOrderCombinationType? OrderCombinationType { get => orderCombinationType; set => orderCombinationType = value; }

        /// <summary>
        /// This has no backing field and is true as soon as AlgoType has a value. Because of that,
        /// the stop, stop-limit, trailing and positional SL/TP factories produce algo requests,
        /// while CreateLimit and CreateMarket do not.
        /// </summary>
        public bool IsAlgoOrdersRequest { get => AlgoType != null; }
        private WooXAlgoOrderType? algoType;
        public WooXAlgoOrderType? AlgoType { get => algoType; internal set => algoType = value; }

        private double? activatedPrice;
        /// <summary>
        /// ActivatedPrice and CallbackValue have private setters, so within this class only
        /// CreateTrailingStop can fill them.
        /// </summary>
        public double? ActivatedPrice { get => activatedPrice; private set => activatedPrice = value; }
        private double? callbackValue;
        public double? CallbackValue { get => callbackValue; private set => callbackValue = value; }

        private WooXChildOrder[] childOrders;
        public WooXChildOrder[] ChildOrders { get => childOrders; set => childOrders = value; }

        private WooXPositionSide? positionMode;
        /// <summary>
        /// The internal setter means code in this assembly can set PositionMode after construction;
        /// no factory here sets it.
        /// </summary>
        public WooXPositionSide? PositionMode { get => positionMode; internal set => positionMode = value; }
        #endregion

        #region Constructors
        /// <summary>
        /// symbolInfo is dereferenced straight away, so a null symbol fails here before any other
        /// field is set.
        /// </summary>
        public WooXPlaceOrderRequest(WooXSymbol symbolInfo) { symbol = symbolInfo.SymbolId; }
        public WooXPlaceOrderRequest(WooXSymbol symbolInfo, WooXSide side, WooXOrderType type) : this(symbolInfo)
        {
            Side = side;
            Type = type;
        }
        #endregion


        #region Methods
        /// <summary>
        /// The order type is passed in rather than fixed, so the same price-and-quantity shape
        /// serves any type the caller chooses.
        /// </summary>
        internal static WooXPlaceOrderRequest CreateLimit(
                WooXSymbol symbolInfo,
                double price, double quantity,
                WooXSide side, WooXOrderType type)
        {
            return new WooXPlaceOrderRequest(symbolInfo, side, type) { OrderQuantity = quantity, Price = price };
        }
        /// <summary>
        /// No quantity or amount is set here, so the caller must add OrderQuantity or OrderAmount
        /// before the request is complete.
        /// </summary>
        internal static WooXPlaceOrderRequest CreateMarket(WooXSymbol symbolInfo, WooXSide side)
        {
            return new WooXPlaceOrderRequest(symbolInfo, side, WooXOrderType.Market);
        }
        /// <summary>
        /// The type stays Market while the trigger price and the StopMarket combination mark it as
        /// a stop. As with CreateMarket, no quantity is set.
        /// </summary>
        internal static WooXPlaceOrderRequest CreateStopMarket(WooXSymbol symbolInfo,
                double triggerPrice, WooXSide side)
        {
            return new WooXPlaceOrderRequest(symbolInfo, side, WooXOrderType.Market)
            {
                TriggerPrice = triggerPrice,
                OrderCombinationType = WooXOrderCombinationType.StopMarket,
                AlgoType = WooXAlgoOrderType.Stop
            };
        }
        /// <summary>
        /// The price is the limit price applied after triggerPrice is reached. The two are stored
        /// separately, and the type is passed in.
        /// </summary>
        internal static WooXPlaceOrderRequest CreateStopLimit(WooXSymbol symbolInfo,
                double price, double triggerPrice, double quantity,
                WooXSide side, WooXOrderType type)
        {
            var r = new WooXPlaceOrderRequest(symbolInfo, side, type)
            {
                TriggerPrice = triggerPrice,
                Price = price,
                OrderQuantity = quantity,
                OrderCombinationType = WooXOrderCombinationType.StopLimit,
                AlgoType = WooXAlgoOrderType.Stop,
            };
            return r;
        }

        /// <summary>
        /// activatedPrice may be null, which leaves ActivatedPrice unset. callbackValue is always
        /// stored.
        /// </summary>
        internal static WooXPlaceOrderRequest CreateTrailingStop(
                WooXSymbol symbolInfo,
                WooXSide side,
                double callbackValue, double quantity, double? activatedPrice)
        {
            return new WooXPlaceOrderRequest(symbolInfo, side, WooXOrderType.Market)
            {
                AlgoType = WooXAlgoOrderType.Trailing,
                OrderQuantity = quantity,
                ActivatedPrice = activatedPrice,
                CallbackValue = callbackValue,
            };
        }

        /// <summary>
        /// This leaves Side and Type null, because each child order carries its own side and
        /// trigger. ReduceOnly is forced to true, so the request can only shrink an existing
        /// position.
        /// </summary>
        internal static WooXPlaceOrderRequest CreatePositionalSlTp(WooXSymbol symbolInfo, WooXChildOrder[] childOrders)
        {
            return new WooXPlaceOrderRequest(symbolInfo)
            {
                AlgoType = WooXAlgoOrderType.PositionalSlTp,
                ChildOrders = childOrders,
                ReduceOnly = true
            };
        }
        #endregion
    }
    /// <summary>
    /// IsAlgoOrderRequest defaults to false, so a caller cancelling an algo order has to set it
    /// explicitly.
    /// </summary>
    internal class WooXCancelOrderRequest
    {
        #region Properties
        private readonly string symbol;
        public string Symbol { get => symbol; }

        private string orderId;
        public string OrderId { get => orderId; set => orderId = value; }

        private bool isAlgoOrderRequest;
        public bool IsAlgoOrderRequest { get => isAlgoOrderRequest; set => isAlgoOrderRequest = value; }
        #endregion

        #region Constructors
        public WooXCancelOrderRequest(WooXSymbol symbolInfo) { symbol = symbolInfo.SymbolId; }
        public WooXCancelOrderRequest(WooXSymbol symbolInfo, string orderId) : this(symbolInfo)
        {
            OrderId = orderId;
        }
        #endregion
    }
    /// <summary>
    /// These fields are not nullable, so an unset child order reports a trigger price of 0 and the
    /// default enum values. The setters are internal, so they are filled within this assembly.
    /// </summary>
    internal class WooXChildOrder
    {
        #region Properties
        private double triggerPrice;
        public double TriggerPrice { get => triggerPrice; internal set => triggerPrice = value; }
        private WooXSide side;
        public WooXSide Side { get => side; internal set => side = value; }
        private WooXAlgoOrderType algoType;
        public WooXAlgoOrderType AlgoType { get => algoType; internal set => algoType = value; }
        #endregion
    }

    /// <summary>
    /// Every field can be left missing from the JSON: reference fields stay null and numeric fields
    /// stay null rather than zero.
    /// </summary>
    internal class WooXTransfer
    {
        #region Properties
        private string id;
        [JsonProperty("id")]
        public string Id { get => id; set => id = value; }

        private string token;
        [JsonProperty("token")]
        public string Token { get => token; set => token = value; }

        private double? amount;
        [JsonProperty("amount")]
        public double? Amount { get => amount; set => amount = value; }

        private string status;
        [JsonProperty("status")]
        public string Status { get => status; set => status = value; }

        private string fromAppId;
        [JsonProperty("from_application_id")]
        public string FromAppId { get => fromAppId; set => fromAppId = value; }

        private string toAppId;
        [JsonProperty("to_application_id")]
        public string ToAppId { get => toAppId; set => toAppId = value; }

        private string fromUser;
        [JsonProperty("from_user")]
        public string FromUser { get => fromUser; set => fromUser = value; }

        private string toUser;
        [JsonProperty("to_user")]
        public string ToUser { get => toUser; set => toUser = value; }

        /// <summary>
        /// The raw timestamp field is internal and carries the attribute directly, so Newtonsoft
        /// fills the field. CreatedTime converts that value again on each access.
        /// </summary>
        [JsonProperty("created_time")]
        internal double? createdTimestamp;
        public DateTime? CreatedTime { get => TimeConverter.FromTimestamp(createdTimestamp); }

        /// <summary>
        /// updatedTimestamp follows the same pattern, and UpdatedTime converts it on each read.
        /// </summary>
        [JsonProperty("updated_time")]
        internal double? updatedTimestamp;
        public DateTime? UpdatedTime { get => TimeConverter.FromTimestamp(updatedTimestamp); }
        #endregion
    }
    /// <summary>
    /// This is a fill record read from JSON and exposed through IWooXExecution. All of its numeric
    /// fields are nullable, so missing values stay null.
    /// </summary>
    internal class WooXTrade : IWooXExecution
    {
        #region Properties
        private string symbol;
        [JsonProperty("symbol")]
        public string Symbol { get => symbol; set => symbol = value; }

        private string tradeId;
        [JsonProperty("id")]
        public string TradeId { get => tradeId; set => tradeId = value; }


        private string orderId;
        [JsonProperty("order_id")]
        public string OrderId { get => orderId; set => orderId = value; }

        private string orderTag;
        [JsonProperty("order_tag")]
        public string OrderTag { get => orderTag; set => orderTag = value; }

        private double? executedPrice;
        [JsonProperty("executed_price")]
        public double? ExecutedPrice { get => executedPrice; set => executedPrice = value; }

        private double? executedQuantity;
        [JsonProperty("executed_quantity")]
        public double? ExecutedQuantity { get => executedQuantity; set => executedQuantity = value; }

        private WooXSide? side;
        [JsonProperty("side")]
        public WooXSide? Side { get => side; set => side = value; }

        private string feeAsset;
        [JsonProperty("fee_asset")]
        public string FeeAsset { get => feeAsset; set => feeAsset = value; }

        private double? fee;
        [JsonProperty("fee")]
        public double? Fee { get => fee; set => fee = value; }

        /// <summary>
        /// This works like the transfer timestamps: the raw double is deserialized into the field,
        /// and Time converts it on every read.
        /// </summary>
        [JsonProperty("executed_timestamp")]
        internal double? executedTimestamp;
        public DateTime? Time { get => TimeConverter.FromTimestamp(executedTimestamp); }
        /// <summary>
        /// Type always returns null and has no JSON mapping, because a trade record carries no
        /// order type.
        /// </summary>
        public new WooXOrderType? Type { get => default; }
        #endregion
    }
    /// <summary>
    /// This is serialized as a JSON object with id, event and params. Params becomes a nested
    /// object whose keys are the dictionary keys.
    /// </summary>
    internal class WooXWebSocketRequest
    {
        #region Properties
        private string id;
        [JsonProperty("id")]
        public string Id { get => id; set => id = value; }

        private string eventName;
        [JsonProperty("event")]
        public string Event { get => eventName; set => eventName = value; }

        private IDictionary<string, object> parameters;
        /// <summary>
        /// The values are typed as object, so each one is serialized by its runtime type.
        /// </summary>
        [JsonProperty("params")]
        public IDictionary<string, object> Params { get => parameters; set => parameters = value; }
        #endregion
    }
    /// <summary>
    /// This adds the message id on top of the fields inherited from WooXWebSocketResponseBase.
    /// </summary>
    internal class WooXWebSocketResponse<T> : WooXWebSocketResponseBase<T>
    {
        #region Properties

        private string id;
        [JsonProperty("id")]
        public string Id { get => id; set => id = value; }
        #endregion

        #region Constructors
        /// <summary>
        /// The public parameterless constructor lets Newtonsoft.Json create an instance before it
        /// fills the properties.
        /// </summary>
        public WooXWebSocketResponse() : base() { }
        #endregion
    }
}
