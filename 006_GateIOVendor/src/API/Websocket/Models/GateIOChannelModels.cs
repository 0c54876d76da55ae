/*
 * Data classes that Newtonsoft.Json fills from websocket channel messages. They cover a batch of
 * channel requests, a best bid/ask ticker with one-letter keys, a response header, a futures
 * position with its nested close order, and a futures balance change. The classes hold no logic
 * beyond read-only derived properties. These turn raw epoch numbers into UTC DateTime values, turn
 * contract names into instrument ids through OrderProcessor.GetInstrumentId with the futures type,
 * and turn a signed position size into a Side. Several raw values sit in private properties marked
 * with JsonProperty, so the serializer can set them while callers see only the converted form.
 */
using TradingPlatform.BusinessLayer;
using GateIOVendor.API.Websocket.Models;
using System;
using System.Security.Cryptography;
using System.Linq;
using GateIOVendor.API;

namespace GateIOVendor.API.Websocket.Models
{
    /// <summary>
    /// Wraps an array of channel requests with no JsonProperty attribute, so its JSON key follows
    /// whatever naming the serializer settings apply to the property name.
    /// </summary>
    internal class GateIOChannelRequests
    {
        private GateIOChannelRequest[] _channelRequests;
        public GateIOChannelRequest[] ChannelRequests { get => _channelRequests; set => _channelRequests = value; }
    }

    internal class GateIOBookTicker
    {
        /// <summary>
        /// Timestamp is a public field rather than a property, and Newtonsoft.Json still fills it
        /// because of the attribute.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("t")]
        public long Timestamp;
        /// <summary>
        /// Reads Timestamp as milliseconds since the Unix epoch, unlike the position and asset
        /// classes, which use seconds. A value of 1500 gives 1.5 s past the epoch here, while
        /// FromUnixTimeSeconds would read the same value as 1500 s.
        /// </summary>
        public DateTime Time => DateTimeOffset.FromUnixTimeMilliseconds(Timestamp).UtcDateTime;

        /// <summary>
        /// Kept as the raw symbol text from the message, with no conversion through
        /// OrderProcessor.GetInstrumentId as GateIOFuturesPosition does.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("s")]
        public string InstrumentId { get => _instrumentId; set => _instrumentId = value; }
        private string _instrumentId;

        /// <summary>
        /// The keys "b"/"B" and "a"/"A" differ only in case. Newtonsoft.Json tries an exact-case
        /// match before a case-insensitive one, so lowercase fills the price and uppercase fills
        /// the amount.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("b")]
        public double Bid { get => _bid; set => _bid = value; }
        private double _bid;

        [Newtonsoft.Json.JsonProperty("B")]
        public double BidAmount { get => _bidAmount; set => _bidAmount = value; }
        private double _bidAmount;

        [Newtonsoft.Json.JsonProperty("a")]
        public double Ask { get => _ask; set => _ask = value; }
        private double _ask;

        [Newtonsoft.Json.JsonProperty("A")]
        public double AskAmount { get => _askAmount; set => _askAmount = value; }
        private double _askAmount;
    }

    internal class GateIOChannelResponse
    {
        /// <summary>
        /// Left as a raw number with no DateTime conversion, so any reader has to apply the time
        /// unit itself.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("time")]
        public long Time { get => _time; set => _time = value; }
        private long _time;

        [Newtonsoft.Json.JsonProperty("channel")]
        public string Channel { get => _channel; set => _channel = value; }
        private string _channel;
    }

    /// <summary>
    /// Numeric values arrive in mixed forms. Prices, PnL components and counts are parsed to
    /// numbers, while leverage, margins, value and several PnL figures stay as strings for the
    /// consumer to parse.
    /// </summary>
    internal class GateIOFuturesPosition
    {
        [Newtonsoft.Json.JsonProperty("user")]
        public int UserId { get => _userId; set => _userId = value; }
        private int _userId;

        [Newtonsoft.Json.JsonProperty("contract")]
        public string Contract { get => _contract; set => _contract = value; }
        private string _contract;

        /// <summary>
        /// Signed contract count. Its sign alone decides Side below.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("size")]
        public int Size { get => _size; set => _size = value; }
        private int _size;

        [Newtonsoft.Json.JsonProperty("leverage")]
        public string Leverage { get => _leverage; set => _leverage = value; }
        private string _leverage;

        [Newtonsoft.Json.JsonProperty("risk_limit")]
        public string RiskLimit { get => _riskLimit; set => _riskLimit = value; }
        private string _riskLimit;

        [Newtonsoft.Json.JsonProperty("leverage_max")]
        public string LeverageMax { get => _leverageMax; set => _leverageMax = value; }
        private string _leverageMax;

        [Newtonsoft.Json.JsonProperty("maintenance_rate")]
        public double MaintenanceRate { get => _maintenanceRate; set => _maintenanceRate = value; }
        private double _maintenanceRate;

        [Newtonsoft.Json.JsonProperty("value")]
        public string Value { get => _value; set => _value = value; }
        private string _value;

        [Newtonsoft.Json.JsonProperty("margin")]
        public string Margin { get => _margin; set => _margin = value; }
        private string _margin;

        [Newtonsoft.Json.JsonProperty("entry_price")]
        public double EntryPrice { get => _entryPrice; set => _entryPrice = value; }
        private double _entryPrice;

        [Newtonsoft.Json.JsonProperty("liq_price")]
        public double LiqPrice { get => _liqPrice; set => _liqPrice = value; }
        private double _liqPrice;

        [Newtonsoft.Json.JsonProperty("mark_price")]
        public double MarkPrice { get => _markPrice; set => _markPrice = value; }
        private double _markPrice;

        [Newtonsoft.Json.JsonProperty("initial_margin")]
        public string InitialMargin { get => _initialMargin; set => _initialMargin = value; }
        private string _initialMargin;

        [Newtonsoft.Json.JsonProperty("maintenance_margin")]
        public string MaintenanceMargin { get => _maintenanceMargin; set => _maintenanceMargin = value; }
        private string _maintenanceMargin;

        [Newtonsoft.Json.JsonProperty("unrealised_pnl")]
        public double UnrealisedPNL { get => _unrealisedPnl; set => _unrealisedPnl = value; }
        private double _unrealisedPnl;

        [Newtonsoft.Json.JsonProperty("realised_pnl")]
        public string RealisedPNL { get => _realisedPnl; set => _realisedPnl = value; }
        private string _realisedPnl;

        [Newtonsoft.Json.JsonProperty("pnl_pnl")]
        public double PNLPNL { get => _pnlPnl; set => _pnlPnl = value; }
        private double _pnlPnl;

        [Newtonsoft.Json.JsonProperty("pnl_fund")]
        public string PNLFund { get => _pnlFund; set => _pnlFund = value; }
        private string _pnlFund;

        [Newtonsoft.Json.JsonProperty("pnl_fee")]
        public double PNLFee { get => _pnlFee; set => _pnlFee = value; }
        private double _pnlFee;

        [Newtonsoft.Json.JsonProperty("history_pnl")]
        public string HistoryPNL { get => _historyPnl; set => _historyPnl = value; }
        private string _historyPnl;

        [Newtonsoft.Json.JsonProperty("last_close_pnl")]
        public string LastClosePNL { get => _lastClosePnl; set => _lastClosePnl = value; }
        private string _lastClosePnl;

        [Newtonsoft.Json.JsonProperty("realised_point")]
        public string RealisedPoint { get => _realisedPoint; set => _realisedPoint = value; }
        private string _realisedPoint;

        [Newtonsoft.Json.JsonProperty("history_point")]
        public string HistoryPoint { get => _historyPoint; set => _historyPoint = value; }
        private string _historyPoint;

        [Newtonsoft.Json.JsonProperty("adl_ranking")]
        public int ADLRanking { get => _adlRanking; set => _adlRanking = value; }
        private int _adlRanking;

        [Newtonsoft.Json.JsonProperty("pending_orders")]
        public int PendingOrders { get => _pendingOrders; set => _pendingOrders = value; }
        private int _pendingOrders;

        /// <summary>
        /// Nested object deserialized into GateIOFuturesCloseOrder. It stays null when the message
        /// omits the key or sends null.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("close_order")]
        public GateIOFuturesCloseOrder CloseOrder { get => _closeOrder; set => _closeOrder = value; }
        private GateIOFuturesCloseOrder _closeOrder;

        [Newtonsoft.Json.JsonProperty("mode")]
        public string Mode { get => _mode; set => _mode = value; }
        private string _mode;

        [Newtonsoft.Json.JsonProperty("cross_leverage_limit")]
        public string CrossLeverageLimit { get => _crossLeverageLimit; set => _crossLeverageLimit = value; }
        private string _crossLeverageLimit;

        /// <summary>
        /// Private so callers use only the converted OpenTime. The attribute still lets the
        /// serializer set it.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("open_time")]
        private long openTime { get => _openTime; set => _openTime = value; }
        private long _openTime;
        /// <summary>
        /// Reads openTime as whole seconds since the Unix epoch and returns it as UTC.
        /// </summary>
        public DateTime OpenTime => DateTimeOffset.FromUnixTimeSeconds(openTime).UtcDateTime;

        /// <summary>
        /// Combines the futures instrument type with the contract name, so the id matches the one
        /// built the same way for REST futures trades.
        /// </summary>
        public string InstrumentId => OrderProcessor.GetInstrumentId(GateIOInstrumentType.Futures, Contract);

        /// <summary>
        /// Only a strictly positive size maps to Buy. For example, 5 gives Buy, -3 gives Sell, and
        /// 0 also falls through to Sell.
        /// </summary>
        public Side Side => Size > 0 ? Side.Buy : Side.Sell;
    }
}

namespace GateIOVendor.API.Websocket.Models
{
    /// <summary>
    /// Public, unlike the surrounding internal classes, because it is exposed through the public
    /// CloseOrder property type.
    /// </summary>
    public class GateIOFuturesCloseOrder
    {
        /// <summary>
        /// Order ID
        /// </summary>
        [Newtonsoft.Json.JsonProperty("id")]
        public int Id
        {
            get => _id;
            set => _id = value;
        }
        private int _id;

        /// <summary>
        /// Order Price
        /// </summary>
        [Newtonsoft.Json.JsonProperty("price")]
        public string Price
        {
            // Price is kept as the string received, not parsed to a number.
            get => _price;
            set => _price = value;
        }
        private string _price;

        /// <summary>
        /// Whether the order was made from liquidation
        /// </summary>
        [Newtonsoft.Json.JsonProperty("is_liq")]
        public bool IsLiq
        {
            get => _isLiq;
            set => _isLiq = value;
        }
        private bool _isLiq;
    }
}
namespace GateIOVendor.API.Websocket.Models
{
    /// <summary>
    /// Private raw timestamps in seconds and in milliseconds are both read. Only the seconds value
    /// feeds the public Time property.
    /// </summary>
    internal class GateIOFuturesAssetChannelData
    {
        [Newtonsoft.Json.JsonProperty("timestamp")]
        private long _time { get => _timestamp; set => _timestamp = value; }
        private long _timestamp;


        [Newtonsoft.Json.JsonProperty("timestamp_ms")]
        private long _timeMs { get => _timestampMs; set => _timestampMs = value; }
        private long _timestampMs;

        [Newtonsoft.Json.JsonProperty("user")]
        public string UserId { get => _userId; set => _userId = value; }
        private string _userId;

        [Newtonsoft.Json.JsonProperty("currency")]
        public string Asset { get => _asset; set => _asset = value; }
        private string _asset;

        [Newtonsoft.Json.JsonProperty("change")]
        public double Change { get => _change; set => _change = value; }
        private double _change;

        [Newtonsoft.Json.JsonProperty("total")]
        public double Total { get => _total; set => _total = value; }
        private double _total;

        /// <summary>
        /// The key is capitalised, unlike its siblings. Newtonsoft.Json's case-insensitive fallback
        /// still lets a lowercase "available" fill this property when no exact match exists.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("Available")]
        public double Available { get => _available; set => _available = value; }
        private double _available;

        [Newtonsoft.Json.JsonProperty("freeze")]
        public double Freeze { get => _freeze; set => _freeze = value; }
        private double _freeze;

        [Newtonsoft.Json.JsonProperty("freeze_change")]
        public double FreezeChange { get => _freezeChange; set => _freezeChange = value; }
        private double _freezeChange;

        [Newtonsoft.Json.JsonProperty("change_type")]
        public string ChangeType { get => _changeType; set => _changeType = value; }
        private string _changeType;

        /// <summary>
        /// Converts the seconds timestamp, read through the private _time property, to UTC. The
        /// millisecond value is not exposed by any member shown.
        /// </summary>
        public DateTime Time => DateTimeOffset.FromUnixTimeSeconds(_time).UtcDateTime;
    }
}
