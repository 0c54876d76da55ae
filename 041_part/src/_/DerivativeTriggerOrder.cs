/*
 * Describes a derivative trigger order as read by Newtonsoft.Json: symbol, contract code, trigger
 * type and price, order price and price type, volume, direction, offset, order id and status each
 * come straight from a snake_case JSON key. The three timestamps arrive as nullable millisecond
 * fields for "created_at", "canceled_at" and "update_time" and are exposed as DateTime values
 * built by passing each field to HuobiConverter.낿. EventType has no JSON attribute and a
 * non-public setter, so Newtonsoft's default settings leave it null and only code in this assembly
 * can assign it.
 */
namespace 낰
{
    using 낣;
    using HuobiGlobalFullVendor.API;
    using Newtonsoft.Json;
    using System;

    internal class DerivativeTriggerOrder
    {
        private string symbol;
        private string contractCode;
        private HoubiGlobalDirevativeTriggerOrderType type;
        private double volume;
        private HoubiGlobalDirevativeTriggerTransactionType orderType;
        private HoubiGlobalSide side;
        private HoubiGlobalDirevativeOrderOffset offset;
        private string orderId;
        private double triggerPrice;
        private double price;
        private HoubiGlobalDirevativeOrderPriceType orderPriceType;
        /// <summary>
        /// These raw fields are public and attributed, so JSON writes them directly; a null means
        /// the key was missing or null, and the DateTime properties below recompute from them on
        /// every read.
        /// </summary>
        [JsonProperty("created_at")]
        public long? CreatedAtMs;
        [JsonProperty("canceled_at")]
        public long? CanceledAtMs;
        private HoubiGlobalDirevativeTriggerOrderStatus status;
        [JsonProperty("update_time")]
        public long? UpdateTimeMs;
        private HoubiGlobalDirevativeTriggerEventType? eventType;

        public DerivativeTriggerOrder()
        {
        }

        [JsonProperty("symbol")]
        public string Symbol
        {
            get => 
                this.symbol;
            set => 
                this.symbol = value;
        }

        [JsonProperty("contract_code")]
        public string ContractCode
        {
            get => 
                this.contractCode;
            set => 
                this.contractCode = value;
        }

        [JsonProperty("trigger_type")]
        public HoubiGlobalDirevativeTriggerOrderType Type
        {
            get => 
                this.type;
            set => 
                this.type = value;
        }

        [JsonProperty("volume")]
        public double Volume
        {
            get => 
                this.volume;
            set => 
                this.volume = value;
        }

        [JsonProperty("order_type")]
        public HoubiGlobalDirevativeTriggerTransactionType OrderType
        {
            get => 
                this.orderType;
            set => 
                this.orderType = value;
        }

        [JsonProperty("direction")]
        public HoubiGlobalSide Side
        {
            get => 
                this.side;
            set => 
                this.side = value;
        }

        [JsonProperty("offset")]
        public HoubiGlobalDirevativeOrderOffset Offset
        {
            get => 
                this.offset;
            set => 
                this.offset = value;
        }

        [JsonProperty("order_id_str")]
        public string OrderId
        {
            get => 
                this.orderId;
            set => 
                this.orderId = value;
        }

        [JsonProperty("trigger_price")]
        public double TriggerPrice
        {
            get => 
                this.triggerPrice;
            set => 
                this.triggerPrice = value;
        }

        [JsonProperty("order_price")]
        public double Price
        {
            get => 
                this.price;
            set => 
                this.price = value;
        }

        [JsonProperty("order_price_type")]
        public HoubiGlobalDirevativeOrderPriceType OrderPriceType
        {
            get => 
                this.orderPriceType;
            set => 
                this.orderPriceType = value;
        }

        /// <summary>
        /// Unlike CanceledTime and UpdateTime this is non-nullable: when the conversion result is
        /// null, GetValueOrDefault turns it into DateTime.MinValue instead of passing the null on.
        /// </summary>
        public DateTime CreateTime =>
            HuobiConverter.낿(this.CreatedAtMs).GetValueOrDefault();

        /// <summary>
        /// Kept nullable so callers can tell an order with no cancel time apart from one that has a
        /// real timestamp.
        /// </summary>
        public DateTime? CanceledTime =>
            HuobiConverter.낿(this.CanceledAtMs);

        [JsonProperty("status")]
        public HoubiGlobalDirevativeTriggerOrderStatus Status
        {
            get => 
                this.status;
            set => 
                this.status = value;
        }

        public DateTime? UpdateTime =>
            HuobiConverter.낿(this.UpdateTimeMs);

        public HoubiGlobalDirevativeTriggerEventType? EventType
        {
            get => 
                this.eventType;
            internal set => 
                this.eventType = value;
        }
    }
}
