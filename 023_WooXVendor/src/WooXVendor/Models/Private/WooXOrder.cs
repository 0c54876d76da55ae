/*
 * Describes one order deserialized by Newtonsoft. The internal created and updated timestamp
 * fields are bound through JsonProperty even though they are not public, and CreatedTime,
 * UpdatedTime and Time convert them on read. Time prefers the update time and falls back to the
 * creation time, so an order with no update time still reports when it was created.
 */
#nullable enable
using Newtonsoft.Json;
using System;

namespace WooXVendor.Models.Private
{
    internal class WooXOrder : WooXOrderBase, IWooXOrder
    {
        /// <summary>
        /// JsonProperty makes Newtonsoft populate this internal field; the raw number is kept here
        /// and converted only when CreatedTime is read.
        /// </summary>
        [JsonProperty("created_time")]
        internal double? createdTime;

        [JsonProperty("updated_time")]
        internal double? updatedTime;

        [JsonProperty("client_order_id")]
        public string ClientOrderId
        {
            get => clientOrderId;
            set => clientOrderId = value;
        }

        /// <summary>
        /// null! only silences the nullable warning; the field holds null until deserialization or
        /// the setter assigns it.
        /// </summary>
        private string clientOrderId = null!;

        [JsonProperty("order_id")]
        public string OrderId
        {
            get => orderId;
            set => orderId = value;
        }

        private string orderId = null!;

        [JsonProperty("order_tag")]
        public string OrderTag
        {
            get => orderTag;
            set => orderTag = value;
        }

        private string orderTag = null!;

        [JsonProperty("average_executed_price")]
        public double? AveragePrice
        {
            get => averagePrice;
            set => averagePrice = value;
        }

        private double? averagePrice;

        [JsonProperty("amount")]
        public double? Amount
        {
            get => amount;
            set => amount = value;
        }

        private double? amount;

        [JsonProperty("executed")]
        public double? Executed
        {
            get => executed;
            set => executed = value;
        }

        private double? executed;

        [JsonProperty("total_fee")]
        public double? TotalFee
        {
            get => totalFee;
            set => totalFee = value;
        }

        private double? totalFee;

        [JsonProperty("fee_asset")]
        public string FeeAsset
        {
            get => feeAsset;
            set => feeAsset = value;
        }

        /// <summary>
        /// Has no initializer, so it stays null when fee_asset is missing from the JSON.
        /// </summary>
        private string feeAsset;

        [JsonProperty("realized_pnl")]
        public double? RealizedPnl
        {
            get => realizedPnl;
            set => realizedPnl = value;
        }

        private double? realizedPnl;

        [JsonProperty("reduce_only")]
        public bool IsReduceOnly
        {
            get => isReduceOnly;
            set => isReduceOnly = value;
        }

        /// <summary>
        /// Reads as false when reduce_only is absent, because it is a non-nullable bool.
        /// </summary>
        private bool isReduceOnly;

        public DateTime? CreatedTime => TimeConverter.FromTimestamp(createdTime);

        public DateTime? UpdatedTime => TimeConverter.FromTimestamp(updatedTime);

        public DateTime? Time => UpdatedTime ?? CreatedTime;
    }
}
