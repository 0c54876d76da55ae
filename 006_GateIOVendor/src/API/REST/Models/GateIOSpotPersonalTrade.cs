using GateIOVendor.API.REST.Models;
using Newtonsoft.Json;
using System;

namespace GateIOVendor.API.REST.Models
{

    /// <summary>
    /// One of the user's own spot trades, bound by name from the exchange JSON through the
    /// JsonProperty attributes.
    /// </summary>
    class GateIOSpotPersonalTrade : IGateIOTrade
    {
        /// <summary>
        /// Trade ID
        /// </summary>
        private string _id;

        /// <summary>
        /// Trading time
        /// </summary>
        private long _createTime;

        /// <summary>
        /// Trading time, with milliseconds
        /// </summary>
        private string _createTimeMS;

        /// <summary>
        /// Order ID
        /// </summary>
        private string _orderId;

        /// <summary>
        /// Currency pair
        /// </summary>
        private string _symbolName;

        /// <summary>
        /// Trade side
        /// </summary>
        private GateIOSide _side;

        /// <summary>
        /// Trade role
        /// </summary>
        private GateIOSpotPersonalTradeRole _role;

        /// <summary>
        /// Trade amount
        /// </summary>
        private double _amount;

        /// <summary>
        /// Order price
        /// </summary>
        private double _price;

        /// <summary>
        /// Fee deducted
        /// </summary>
        private double? _fee;

        /// <summary>
        /// 	Fee currency unit
        /// </summary>
        private string _feeCurrency;

        /// <summary>
        /// 	Points used for deduction
        /// </summary>
        private double _pointFee;

        /// <summary>
        /// 	GT used for deduction
        /// </summary>
        private double _gT_Fee;

        /// <summary>
        /// Sequence ID
        /// </summary>
        private string _sequenceId;

        /// <summary>
        /// User defined information.
        /// </summary>
        private string _text;




        [JsonProperty("id")]
        public string Id { get => _id; set => _id = value; }

        /// <summary>
        /// Private, so callers read the seconds value only through Time. Newtonsoft still binds it
        /// because the JsonProperty attribute opts a non-public member in.
        /// </summary>
        [JsonProperty("create_time")]
        private long createTime { get => _createTime; set => _createTime = value; }

        /// <summary>
        /// Kept as the raw string. Time is built from create_time, so it loses any milliseconds
        /// this field carries.
        /// </summary>
        [JsonProperty("create_time_ms")]
        public string CreateTimeMS { get => _createTimeMS; set => _createTimeMS = value; }

        [JsonProperty("order_id")]
        public string OrderId { get => _orderId; set => _orderId = value; }

        [JsonProperty("currency_pair")]
        public string SymbolName { get => _symbolName; set => _symbolName = value; }

        [JsonProperty("side")]
        public GateIOSide Side { get => _side; set => _side = value; }

        [JsonProperty("role")]
        public GateIOSpotPersonalTradeRole Role { get => _role; set => _role = value; }

        [JsonProperty("amount")]
        public double Amount { get => _amount; set => _amount = value; }

        [JsonProperty("price")]
        public double Price { get => _price; set => _price = value; }

        /// <summary>
        /// Nullable, so a trade whose JSON has no fee or a null fee reads as null rather than 0.
        /// Callers must handle null.
        /// </summary>
        [JsonProperty("fee")]
        public double? Fee { get => _fee; set => _fee = value; }

        [JsonProperty("fee_currency")]
        public string FeeCurrency { get => _feeCurrency; set => _feeCurrency = value; }

        [JsonProperty("point_fee")]
        public double PointFee { get => _pointFee; set => _pointFee = value; }

        [JsonProperty("gt_fee")]
        public double GT_Fee { get => _gT_Fee; set => _gT_Fee = value; }

        [JsonProperty("sequence_id")]
        public string SequenceId { get => _sequenceId; set => _sequenceId = value; }

        [JsonProperty("text")]
        public string Text { get => _text; set => _text = value; }


        /// <summary>
        /// Whole seconds in UTC. For example, create_time 1700000000 gives 2023-11-14 22:13:20 UTC.
        /// A missing create_time stays 0 and gives the Unix epoch.
        /// </summary>
        public DateTime Time => DateTimeOffset.FromUnixTimeSeconds(createTime).UtcDateTime;
        public string InstrumentId => SymbolName;
    }

}
