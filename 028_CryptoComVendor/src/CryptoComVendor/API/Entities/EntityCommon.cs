/*
 * Maps order JSON to `CryptoComOrder` and derives views from the raw fields. Epoch-millisecond
 * timestamps become UTC `DateTime`s, the execution-instruction string becomes a post-only flag,
 * and status plus filled quantity become a partial-fill flag. `CryptoComMarginOrder` adds nothing
 * except reporting itself as a margin order.
 */
using Newtonsoft.Json;
using CryptoComVendor.API.Enums;
using System;
using CryptoComVendor.API.Objects;

namespace CryptoComVendor.API.Entities
{
    class CryptoComOrder : CryptoComOrderBase
    {
        internal const string PostOnly = "POST_ONLY";

        [JsonProperty("status")]
        public CryptoComOrderStatus? Status { get; set; }

        [JsonProperty("side")]
        public CryptoComSide Side { get; set; }

        [JsonProperty("price")]
        public double Price { get; set; }

        [JsonProperty("trigger_price")]
        public double TriggerPrice { get; set; }

        [JsonProperty("quantity")]
        public double Quantity { get; set; }

        [JsonProperty("order_id")]
        public string Id { get; set; }

        [JsonProperty("client_oid")]
        public string ClientId { get; set; }

        /// <summary>
        /// Raw Unix time in milliseconds. A missing field stays 0, which reads back as 1970-01-01
        /// 00:00:00 UTC, and 1000 gives 00:00:01.
        /// </summary>
        [JsonProperty("create_time")]
        internal long _CreationTimeEpoch;

        public DateTime CreationTimeUTC
        {
            get
            {
                return DateTimeOffset.FromUnixTimeMilliseconds(_CreationTimeEpoch).UtcDateTime;
            }
        }

        [JsonProperty("update_time")]
        internal long _UpdateTimeEpoch;

        public DateTime UpdateTimeUTC
        {
            get
            {
                return DateTimeOffset.FromUnixTimeMilliseconds(_UpdateTimeEpoch).UtcDateTime;
            }
        }

        [JsonProperty("type")]
        public CryptoComOrderType? Type { get; set; }

        [JsonProperty("instrument_name")]
        public string SymbolId { get; set; }

        [JsonProperty("cumulative_quantity")]
        public double CumulativeQuantity { get; set; }

        [JsonProperty("cumulative_value")]
        public double CumulativeValue { get; set; }

        [JsonProperty("avg_price")]
        public double AveragePrice { get; set; }

        [JsonProperty("fee_currency")]
        public string FeeCurrency { get; set; }

        [JsonProperty("time_in_force")]
        public CryptoComTimeInForce? TimeInForce { get; set; }

        [JsonProperty("exec_inst")]
        internal string _OrderInstructions;
        /// <summary>
        /// An exact string match, so any other or combined instruction value reads as not
        /// post-only.
        /// </summary>
        public bool IsPostOnly => _OrderInstructions == PostOnly;

        /// <summary>
        /// True only while the order is active and some quantity has already filled. A fully filled
        /// order with another status returns false.
        /// </summary>
        public bool IsPartialFilled => this.Status == CryptoComOrderStatus.Active && this.CumulativeQuantity > 0;

        internal virtual bool IsMarginOrder => false;
    }

    class CryptoComMarginOrder : CryptoComOrder
    {
        internal override bool IsMarginOrder => true;
    }
}
