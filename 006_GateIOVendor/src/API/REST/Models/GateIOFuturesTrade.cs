using GateIOVendor.API;
using GateIOVendor.API.Websocket.Models;
using System;

namespace GateIOVendor.API.REST.Models
{
    /// <summary>
    /// Futures trade read from exchange JSON. Identifier and time are kept in private JSON-bound
    /// properties and exposed only through the derived Id and Time.
    /// </summary>
    internal class GateIOFuturesTrade : GateIOMessageBase
    {
        [Newtonsoft.Json.JsonProperty("trade_id")]
        private string trade_id { get => _tradeId; set => _tradeId = value; }
        private string _tradeId;


        [Newtonsoft.Json.JsonProperty("id")]
        private string id { get => _id; set => _id = value; }
        private string _id;

        /// <summary>
        /// Prefers "trade_id" and falls back to "id" when it is null or empty, so one model reads
        /// trades whichever key the payload uses. If both are missing, Id is null.
        /// </summary>
        public string Id => string.IsNullOrEmpty(trade_id) ? id : trade_id;


        [Newtonsoft.Json.JsonProperty("create_time")]
        private long createTime { get => _createTime; set => _createTime = value; }
        private long _createTime;


        /// <summary>
        /// Contract
        /// </summary>
        [Newtonsoft.Json.JsonProperty("contract")]
        public string Contract { get => _contract; set => _contract = value; }
        private string _contract;


        /// <summary>
        /// Order ID
        /// </summary>
        [Newtonsoft.Json.JsonProperty("order_id")]
        public string OrderId { get => _orderId; set => _orderId = value; }
        private string _orderId;


        /// <summary>
        /// Amount<br></br>
        /// Positive => Buy<br></br>
        /// Negative => Sell
        /// </summary>
        [Newtonsoft.Json.JsonProperty("size")]
        public double Amount { get => _amount; set => _amount = value; }
        private double _amount;


        /// <summary>
        /// Price
        /// </summary>
        [Newtonsoft.Json.JsonProperty("price")]
        public double Price { get => _price; set => _price = value; }
        private double _price;


        /// <summary>
        /// How many contracts are closed. When a new position is opened and closed in one same trade, the value is 0.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("close_size")]
        public double CloseAmount { get => _closeAmount; set => _closeAmount = value; }
        private double _closeAmount;


        /// <summary>
        /// Trade role
        /// </summary>
        [Newtonsoft.Json.JsonProperty("role")]
        public GateIOSpotPersonalTradeRole Role { get => _role; set => _role = value; }
        private GateIOSpotPersonalTradeRole _role;


        /// <summary>
        /// Custom text
        /// </summary>
        [Newtonsoft.Json.JsonProperty("text")]
        public string Text { get => _text; set => _text = value; }
        private string _text;


        /// <summary>
        /// Fee deducted
        /// Nullable
        /// </summary>
        [Newtonsoft.Json.JsonProperty("fee")]
        public double? Fee { get => _fee; set => _fee = value; }
        private double? _fee;

        /// <summary>
        /// Point used to deduct fee
        /// </summary>
        [Newtonsoft.Json.JsonProperty("point_fee")]
        public double PointFee { get => _pointFee; set => _pointFee = value; }
        private double _pointFee;


        /// <summary>
        /// create_time is whole seconds since the Unix epoch, e.g. 1700000000 gives a UTC DateTime.
        /// A missing field leaves 0, which maps to 1970-01-01.
        /// </summary>
        public DateTime Time => DateTimeOffset.FromUnixTimeSeconds(createTime).UtcDateTime;

        /// <summary>
        /// Builds the platform instrument id from the futures type and Contract. It is computed on
        /// every read, so it follows any later change to Contract.
        /// </summary>
        public string InstrumentId => OrderProcessor.GetInstrumentId(GateIOInstrumentType.Futures, Contract);
    }
}
