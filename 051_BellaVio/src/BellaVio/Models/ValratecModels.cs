/*
 * Defines the JSON shapes for streamed market prices, trades, order updates and order errors,
 * bound by Newtonsoft.Json through the JsonProperty key names. Every value in the price and order
 * models is nullable, so a partial message leaves absent keys as null rather than zero. Read-only
 * JsonIgnore properties merge alternative keys into one value. Time, Price and TriggerPrice pick
 * between fallback fields, and the order timestamps are turned into UTC DateTime values. An order
 * error arrives as a nested object inside an order update, and order updates compare equal by a
 * chosen subset of their fields.
 */
using System;
using BellaVio.API;
using BellaVio.Lib;
using Newtonsoft.Json;
using TradingPlatform.BusinessLayer;

namespace BellaVio.Models;

    /// <summary>
    /// One market-price message in which quote, last-trade and session fields may each be present
    /// or absent. The Has* flags tell consumers which groups a given message carried.
    /// </summary>
    internal class ValratecMarketPriceModel : ValratecBaseModel
    {
        [JsonProperty("EXCH_SYM")] public string SymbolId { get; set; }
        [JsonProperty("CHANGE")] public double? Change { get; set; }
        [JsonProperty("LAST")] public double? Last { get; set; }
        [JsonProperty("SIZE")] public double? Size { get; set; }
        [JsonProperty("AGGRESSOR_SIDE")] public ValratecSide? AggressorSide { get; set; }
        [JsonProperty("TICK_DIRECTION")] public ValratecTickDirection? TickDerection { get; set; }
        [JsonProperty("OPEN")] public double? Open { get; set; }
        [JsonProperty("HIGH")] public double? High { get; set; }
        [JsonProperty("LOW")] public double? Low { get; set; }
        [JsonProperty("CLOSE")] public double? Close { get; set; }
        [JsonProperty("PREVIOUS_SETTLEMENT")] public double? PreviousSettlement { get; set; }

        /// <summary>
        /// A public field rather than a property, which Newtonsoft still binds from
        /// TRADE_DATE_TIME. Date below has no attribute and is internal, so it is left null by
        /// deserialization and only set from code.
        /// </summary>
        [JsonProperty("TRADE_DATE_TIME")] public long? TimeTrade;
        internal DateTime? Date;

        /// <summary>
        /// Prefers an explicitly set Date, then converts TimeTrade, and otherwise returns
        /// DateTime.MinValue. For example, with both null the result is MinValue, so callers must
        /// treat MinValue as "no time" instead of checking for null.
        /// </summary>
        public DateTime Time => Date ??
                                (TimeTrade != null ? TimeTrade.ToDateTime() : DateTime.MinValue);

        [JsonProperty("BID")] public double? Bid { get; set; }
        [JsonProperty("BID_SIZE")] public double? BidSize { get; set; }
        [JsonProperty("ASK")] public double? Ask { get; set; }
        [JsonProperty("ASK_SIZE")] public double? AskSize { get; set; }


        /// <summary>
        /// &amp;&amp; binds tighter than ||, so this needs a complete ask pair or a complete bid
        /// pair. With Bid=100, BidSize=null, Ask=101 and AskSize=5 it is true through the ask side.
        /// With only Bid and Ask set and no sizes it is false.
        /// </summary>
        public bool HasBidAsk => AskSize != null && Ask != null || Bid != null && BidSize != null;
        [JsonProperty("OPEN_INTEREST")] public double? OpenInterest { get; set; }
        [JsonProperty("TOTAL_VOLUME")] public double? TotalVolume { get; set; }
        /// <summary>
        /// True if any one of the six session or statistics fields is present. Last, Change, Size
        /// and the bid/ask fields do not count toward it.
        /// </summary>
        public bool HasTickerFields => TotalVolume != null || OpenInterest != null || Open != null || High != null || Low != null ||
                                       Close != null;
    }
    /// <summary>
    /// IsSettlementTrade is a plain bool, so a message without that key deserializes as false,
    /// while the two classification enums stay null when absent.
    /// </summary>
    internal class ValratecTradeModel : ValratecTradeBaseModel
    {
        [JsonProperty("IS_SETTLEMENT_TRADE")] public bool IsSettlementTrade { get; set; }
        [JsonProperty("SYSTEM_PRICED_TYPE")] public ValratecSystemPricedTrade? SystemPricedType { get; set; }
        [JsonProperty("BLOCK_TRADE_TYPE")] public ValratecBlockTrade? BlockTradeType { get; set; }
    }
    
    /// <summary>
    /// One order event from the order stream. Private backing fields hold the values behind the
    /// attributed properties, while the price and timestamp keys bind directly to public fields and
    /// are combined by the JsonIgnore properties below.
    /// </summary>
    internal class ValratecOrderUpdateModel : IEquatable<ValratecOrderUpdateModel>
    {
        private ValratecOrderEventType? _orderEventType;
        private string _orderRecordId;
        private string _orderRequestId;
        private string _orderUpdateId;
        private string _exchangeOrderUpdateId;
        private string _orderRefUpdateId;
        private string _account;
        private string _exchange;
        private ValratecOrderStatus? _orderStatus;
        private ValratecOrderState? _orderState;
        private double? _quantity;
        private double? _minQuantity;
        private double? _maxShowQuantity;
        [JsonProperty("orderPrice")] public double? OrderPrice;
        [JsonProperty("price")] public double? PriceValue;
        [JsonProperty("withLimitPrice")] public double? WithLimitPrice;
        [JsonProperty("orderWithLimitPrice")] public double? OrderWithLimitPrice;
        private ValratecOrderSide? _side;
        private ValratecOrderDuration? _timeInForce;
        private ValratecOrderType? _orderType;
        private string _orderExpirationDate;
        private double? _fillTotalQuantity;
        private double? _fillAveragePrice;
        private string _businessDate;
        private ValratecOrderUpdateType? _orderUpdateType;
        [JsonProperty("timeOrderEvent")] public long? OrderEventTimestamp;
        private double? _fillQuantity;
        private double? _fillPrice;
        [JsonProperty("transactionTime")] public long? TransactionTimestamp;
        private string _multilegReportType;
        private string _trader;
        private ValratecOrderError _errorReason;
        private ValratecOrderRequestType? _requestType;

        [JsonProperty("ORDER_EVENT_TYPE")]
        public ValratecOrderEventType? OrderEventType
        {
            get => _orderEventType;
            set => _orderEventType = value;
        }

        [JsonProperty("orderRecordID")]
        public string OrderRecordId
        {
            get => _orderRecordId;
            set => _orderRecordId = value;
        }

        /// <summary>
        /// An alias for OrderRecordId that is marked JsonIgnore, so the same value is not written
        /// out twice under another key.
        /// </summary>
        [JsonIgnore] public string OrderId => OrderRecordId;

        [JsonProperty("orderRequestID")]
        public string OrderRequestId
        {
            get => _orderRequestId;
            set => _orderRequestId = value;
        }

        [JsonProperty("orderUpdateID")]
        public string OrderUpdateId
        {
            get => _orderUpdateId;
            set => _orderUpdateId = value;
        }

        [JsonProperty("exchangeOrderUpdateID")]
        public string ExchangeOrderUpdateID
        {
            get => _exchangeOrderUpdateId;
            set => _exchangeOrderUpdateId = value;
        }

        [JsonProperty("orderRefUpdateID")]
        public string OrderRefUpdateID
        {
            get => _orderRefUpdateId;
            set => _orderRefUpdateId = value;
        }

        [JsonProperty("account")]
        public string Account
        {
            get => _account;
            set => _account = value;
        }

        [JsonProperty("exchange")]
        public string Exchange
        {
            get => _exchange;
            set => _exchange = value;
        }

        [JsonProperty("exch_sym")] public string Symbol { get; set; }

        [JsonProperty("orderStatus")]
        public ValratecOrderStatus? OrderStatus
        {
            get => _orderStatus;
            set => _orderStatus = value;
        }

        [JsonProperty("orderState")]
        public ValratecOrderState? OrderState
        {
            get => _orderState;
            set => _orderState = value;
        }

        [JsonProperty("orderQuantity")]
        public double? Quantity
        {
            get => _quantity;
            set => _quantity = value;
        }

        [JsonProperty("orderMinimumQuantity")]
        public double? MinQuantity
        {
            get => _minQuantity;
            set => _minQuantity = value;
        }

        [JsonProperty("orderMaxShowQuantity")]
        public double? MaxShowQuantity
        {
            get => _maxShowQuantity;
            set => _maxShowQuantity = value;
        }

        /// <summary>
        /// orderPrice wins whenever it is present, and price is used only when orderPrice is null.
        /// For example, orderPrice=null with price=10.5 gives 10.5.
        /// </summary>
        [JsonIgnore]
        public double? Price => OrderPrice ?? PriceValue;

        /// <summary>
        /// The ?? picks withLimitPrice first and falls back only when it is null, and the result is
        /// kept only if it is above zero. For example, withLimitPrice=0 with orderWithLimitPrice=12
        /// coalesces to 0, which yields null, because the second key is never consulted.
        /// </summary>
        [JsonIgnore]
        public double? TriggerPrice => (WithLimitPrice ?? OrderWithLimitPrice) is double price && price > 0 ? price : null;

        [JsonProperty("orderSide")]
        public ValratecOrderSide? Side
        {
            get => _side;
            set => _side = value;
        }

        [JsonProperty("orderDuration")]
        public ValratecOrderDuration? TimeInForce
        {
            get => _timeInForce;
            set => _timeInForce = value;
        }

        [JsonProperty("orderType")]
        public ValratecOrderType? OrderType
        {
            get => _orderType;
            set => _orderType = value;
        }

        [JsonProperty("orderExpirationDate")]
        public string OrderExpirationDate
        {
            get => _orderExpirationDate;
            set => _orderExpirationDate = value;
        }

        [JsonProperty("fillTotalQuantity")]
        public double? FillTotalQuantity
        {
            get => _fillTotalQuantity;
            set => _fillTotalQuantity = value;
        }

        [JsonProperty("fillAveragePrice")]
        public double? FillAveragePrice
        {
            get => _fillAveragePrice;
            set => _fillAveragePrice = value;
        }

        [JsonProperty("businessDate")]
        public string BusinessDate
        {
            get => _businessDate;
            set => _businessDate = value;
        }

        [JsonProperty("orderUpdateType")]
        public ValratecOrderUpdateType? OrderUpdateType
        {
            get => _orderUpdateType;
            set => _orderUpdateType = value;
        }

        /// <summary>
        /// The raw value is divided by 1000 before being read as milliseconds, so timeOrderEvent is
        /// handled as microseconds. Integer division drops the sub-millisecond part: 1234567
        /// becomes 1234 ms.
        /// </summary>
        [JsonIgnore]
        public DateTime? OrderEventTime => OrderEventTimestamp == null
            ? null
            : DateTimeOffset.FromUnixTimeMilliseconds(OrderEventTimestamp.Value / 1000).UtcDateTime;

        [JsonProperty("fillQuantity")]
        public double? FillQuantity
        {
            get => _fillQuantity;
            set => _fillQuantity = value;
        }

        [JsonProperty("fillPrice")]
        public double? FillPrice
        {
            get => _fillPrice;
            set => _fillPrice = value;
        }

        /// <summary>
        /// Unlike OrderEventTime, transactionTime is passed straight in as milliseconds with no
        /// scaling.
        /// </summary>
        [JsonIgnore]
        public DateTime? TransactionTime => TransactionTimestamp == null
            ? null
            : DateTimeOffset.FromUnixTimeMilliseconds(TransactionTimestamp.Value).UtcDateTime;

        [JsonProperty("multilegReportType")]
        public string MultilegReportType
        {
            get => _multilegReportType;
            set => _multilegReportType = value;
        }

        [JsonProperty("trader")]
        public string Trader
        {
            get => _trader;
            set => _trader = value;
        }

        /// <summary>
        /// Bound from the nested orderEventReason object. Being a reference type, it stays null
        /// when the key is absent, so check for null before reading Code or Error.
        /// </summary>
        [JsonProperty("orderEventReason")]
        public ValratecOrderError ErrroReason
        {
            get => _errorReason;
            set => _errorReason = value;
        }

        /// <summary>
        /// The attribute lets Newtonsoft use the internal setter during deserialization, and code
        /// inside the assembly can also assign it.
        /// </summary>
        [JsonProperty("strategyId")]
        public long? StrategyId { get; internal set; }

        [JsonProperty("REQUEST_TYPE")]
        public ValratecOrderRequestType? RequestType
        {
            get => _requestType;
            set => _requestType = value;
        }
        /// <summary>
        /// Bound from the uppercase ORDER_ID key, separate from orderRecordID, which backs OrderId.
        /// </summary>
        [JsonProperty("ORDER_ID")]
        public string OrderCancelReplaceId { get; internal set; }

       /// <summary>
       /// Compares prices (through the derived Price and TriggerPrice), quantities, side, time in
       /// force, symbol, fill values and account. Ids, status, state, event type and timestamps are
       /// ignored, so two updates that differ only in orderStatus compare equal. Nullable
       /// comparisons treat two nulls as equal, and null against 5 as unequal.
       /// </summary>
       public bool Equals(ValratecOrderUpdateModel obj)
       {
           return Price == obj.Price && Quantity == obj.Quantity && Side == obj.Side && TimeInForce == obj.TimeInForce &&
           Symbol == obj.Symbol && FillAveragePrice == obj.FillAveragePrice && FillPrice == obj.FillPrice &&
           FillQuantity == obj.FillQuantity && FillTotalQuantity == obj.FillTotalQuantity && TriggerPrice == obj.TriggerPrice &&
           Symbol == obj.Symbol && Account == obj.Account;
       }
    }
    /// <summary>
    /// Code is a non-nullable long, so a missing errorCode reads as 0 and cannot be told apart from
    /// an explicit zero.
    /// </summary>
    internal class ValratecOrderError
    {
        private long _code;
        private string _error;
        [JsonProperty("errorCode")]
        public long Code
        {
            get => _code;
            set => _code = value;
        }

        [JsonProperty("errorText")]
        public string Error
        {
            get => _error;
            set => _error = value;
        }
    }
