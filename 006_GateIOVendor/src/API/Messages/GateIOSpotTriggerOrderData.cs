/*
 * Holds one spot trigger order record for Json.NET to fill, with each property bound to a JSON key
 * by JsonProperty and no logic of its own. Most values, including prices, amounts, rules and
 * times, are kept as the raw strings received, so numeric or time handling falls to the code that
 * reads the object.
 */
namespace GateIOVendor.API.Messages
{
    using System;
    using Newtonsoft.Json;

    internal class GateIOSpotTriggerOrderData
    {
        private string symbolName;

        /// <summary>
        /// Several C# names differ from their JSON keys: market feeds SymbolName and uid feeds
        /// UserId.
        /// </summary>
        [JsonProperty("market")]
        public string SymbolName { get => symbolName; set => symbolName = value; }

        private string userId;

        /// <summary>
        /// The user id is a string here, unlike the int user id of the order stream record, so
        /// comparing the two needs a conversion.
        /// </summary>
        [JsonProperty("uid")]
        public string UserId { get => userId; set => userId = value; }

        private string id;

        [JsonProperty("id")]
        public string Id { get => id; set => id = value; }

        private string currencyType;

        [JsonProperty("currency_type")]
        public string CurrencyType { get => currencyType; set => currencyType = value; }

        private string exchangeType;

        [JsonProperty("exchange_type")]
        public string ExchangeType { get => exchangeType; set => exchangeType = value; }

        private string reason;

        [JsonProperty("reason")]
        public string Reason { get => reason; set => reason = value; }

        private string errMsg;

        [JsonProperty("err_msg")]
        public string ErrMsg { get => errMsg; set => errMsg = value; }

        /// <summary>
        /// FiredOrderId and TriggerExpiration are the only integer fields; a missing key leaves
        /// them at zero, indistinguishable from an explicit zero.
        /// </summary>
        private Int32 firedOrderId;

        [JsonProperty("fired_order_id")]
        public Int32 FiredOrderId { get => firedOrderId; set => firedOrderId = value; }

        /// <summary>
        /// Both Boolean fields default to false when their keys are absent.
        /// </summary>
        private Boolean instantCancel;

        [JsonProperty("instant_cancel")]
        public Boolean InstantCancel { get => instantCancel; set => instantCancel = value; }

        /// <summary>
        /// Trigger and stop prices stay as text, so no rounding happens on deserialization and
        /// numeric comparison needs parsing first.
        /// </summary>
        private string triggerPrice;

        [JsonProperty("trigger_price")]
        public string TriggerPrice { get => triggerPrice; set => triggerPrice = value; }

        private string triggerRule;

        [JsonProperty("trigger_rule")]
        public string TriggerRule { get => triggerRule; set => triggerRule = value; }

        private Int32 triggerExpiration;

        [JsonProperty("trigger_expiration")]
        public Int32 TriggerExpiration { get => triggerExpiration; set => triggerExpiration = value; }

        private string price;

        [JsonProperty("price")]
        public string Price { get => price; set => price = value; }

        private string amount;

        [JsonProperty("amount")]
        public string Amount { get => amount; set => amount = value; }

        private string source;

        [JsonProperty("source")]
        public string Source { get => source; set => source = value; }

        private string orderType;

        /// <summary>
        /// The property keeps the lowercase name order_type, matching its JSON key, unlike the
        /// PascalCase names around it.
        /// </summary>
        [JsonProperty("order_type")]
        public string order_type { get => orderType; set => orderType = value; }

        private string side;

        [JsonProperty("side")]
        public string Side { get => side; set => side = value; }

        private string engineType;

        [JsonProperty("engine_type")]
        public string EngineType { get => engineType; set => engineType = value; }

        private Boolean isStopOrder;

        [JsonProperty("is_stop_order")]
        public Boolean IsStopOrder { get => isStopOrder; set => isStopOrder = value; }

        private string stopTriggerPrice;

        [JsonProperty("stop_trigger_price")]
        public string StopTriggerPrice { get => stopTriggerPrice; set => stopTriggerPrice = value; }

        private string stopTriggerRule;

        [JsonProperty("stop_trigger_rule")]
        public string StopTriggerRule { get => stopTriggerRule; set => stopTriggerRule = value; }

        private string stopPrice;

        [JsonProperty("stop_price")]
        public string StopPrice { get => stopPrice; set => stopPrice = value; }

        /// <summary>
        /// Ctime and Ftime are stored as text whose format is not interpreted here.
        /// </summary>
        private string ctime;

        [JsonProperty("ctime")]
        public string Ctime { get => ctime; set => ctime = value; }

        private string ftime;

        [JsonProperty("ftime")]
        public string Ftime { get => ftime; set => ftime = value; }
    }
}
