/*
 * Describes one spot order record from a WebSocket order stream for Json.NET to fill. Each
 * property is bound to one snake_case JSON key through JsonProperty, and the class does no
 * parsing, validation or conversion of its own. Callers read the filled object; two computed
 * members at the end expose the pair name under an instrument-id name and give a read-only view of
 * the update time.
 */
namespace GateIOVendor.API.Messages
{
    using System;
    using TradingPlatform.BusinessLayer;
    using Newtonsoft.Json;
    using global::GateIOVendor.API;
    using global::GateIOVendor.API.Websocket.Models;
    using global::GateIOVendor.API.REST.Models;

    /// <summary>
    /// Plain mutable holder: every property has a public getter and all but the update time have
    /// public setters, so any holder of an instance can overwrite fields after deserialization.
    /// </summary>
    internal class GateIOSpotOrderStreamPayloadData
    {
        private string id;
        [JsonProperty("id")]
        public string Id { get => id; set => id = value; }

        private string text;
        [JsonProperty("text")]
        public string Text { get => text; set => text = value; }

        /// <summary>
        /// The creation time arrives as text here and again as a millisecond long under
        /// create_time_ms; both are kept and nothing checks that they agree.
        /// </summary>
        private string createTime;
        [JsonProperty("create_time")]
        public string CreateTime { get => createTime; set => createTime = value; }

        private long updateTimeValue;
        /// <summary>
        /// JsonProperty lets Json.NET set this private property during deserialization; without the
        /// attribute the value would stay zero, because nothing else in the class assigns it.
        /// </summary>
        [JsonProperty("update_time")]
        private long updateTime { get => updateTimeValue; set => updateTimeValue = value; }

        private string symbolName;
        [JsonProperty("currency_pair")]
        public string SymbolName { get => symbolName; set => symbolName = value; }

        private string type;
        [JsonProperty("type")]
        public string Type { get => type; set => type = value; }

        private string account;
        [JsonProperty("account")]
        public string Account { get => account; set => account = value; }

        private GateIOSide side;
        [JsonProperty("side")]
        public GateIOSide Side { get => side; set => side = value; }

        /// <summary>
        /// Amount, price, filled total and average deal price are doubles, while the remaining
        /// amount and all fee fields stay strings, so arithmetic mixing them needs the strings
        /// parsed first.
        /// </summary>
        private double amount;
        [JsonProperty("amount")]
        public double Amount { get => amount; set => amount = value; }

        private double price;
        [JsonProperty("price")]
        public double Price { get => price; set => price = value; }

        private GateIOOrderTimeInForce timeInForce;
        [JsonProperty("time_in_force")]
        public GateIOOrderTimeInForce TimeInForce { get => timeInForce; set => timeInForce = value; }

        private string left;
        [JsonProperty("left")]
        public string Left { get => left; set => left = value; }

        private double filledTotal;
        [JsonProperty("filled_total")]
        public double FilledTotal { get => filledTotal; set => filledTotal = value; }

        private double avgDealPrice;
        [JsonProperty("avg_deal_price")]
        public double AVGDealPrice { get => avgDealPrice; set => avgDealPrice = value; }

        private string fee;
        [JsonProperty("fee")]
        public string Fee { get => fee; set => fee = value; }

        private string feeCurrency;
        [JsonProperty("fee_currency")]
        public string FeeCurrency { get => feeCurrency; set => feeCurrency = value; }

        private string pointFee;
        [JsonProperty("point_fee")]
        public string PointFee { get => pointFee; set => pointFee = value; }

        private string gtFee;
        [JsonProperty("gt_fee")]
        public string GTFee { get => gtFee; set => gtFee = value; }

        private string rebatedFee;
        [JsonProperty("rebated_fee")]
        public string RebatedFee { get => rebatedFee; set => rebatedFee = value; }
        
        private string rebatedFeeCurrency;
        [JsonProperty("rebated_fee_currency")]
        public string RebatedFeeCurrency { get => rebatedFeeCurrency; set => rebatedFeeCurrency = value; }

        private long createTimeMS;
        [JsonProperty("create_time_ms")]
        public long CreateTimeMS { get => createTimeMS; set => createTimeMS = value; }

        private long updateTimeMS;
        [JsonProperty("update_time_ms")]
        public long UpdateTimeMS { get => updateTimeMS; set => updateTimeMS = value; }

        /// <summary>
        /// Declared as int, so a user value outside Int32 range makes Json.NET raise an error
        /// instead of wrapping.
        /// </summary>
        private int userId;
        [JsonProperty("user")]
        public int UserId { get => userId; set => userId = value; }

        private GateIOSpotOrderWebSocketResponseEvent orderEvent;
        [JsonProperty("event")]
        public GateIOSpotOrderWebSocketResponseEvent Event { get => orderEvent; set => orderEvent = value; }

        private int stpId;
        [JsonProperty("stp_id")]
        public int STP_Id { get => stpId; set => stpId = value; }

        private string stpAct;
        [JsonProperty("stp_act")]
        public string STP_Act { get => stpAct; set => stpAct = value; }

        private GateIOSpotOrderWebSocketResponseFinishAs finishAs;
        [JsonProperty("finish_as")]
        public GateIOSpotOrderWebSocketResponseFinishAs FinishAs { get => finishAs; set => finishAs = value; }

        private string bizInfo;
        [JsonProperty("biz_info")]
        public string BIZ_Info { get => bizInfo; set => bizInfo = value; }

        private string amendText;
        [JsonProperty("amend_text")]
        public string AmendText { get => amendText; set => amendText = value; }

        /// <summary>
        /// Alias of SymbolName, so the instrument id is the currency pair text as received, or null
        /// when the key is absent.
        /// </summary>
        public string GateIOInstrumentId => SymbolName;
        /// <summary>
        /// Read-only outlet for the private update_time value; zero when the message lacks that
        /// key.
        /// </summary>
        public long UpdateTime => updateTime;
    }
}
