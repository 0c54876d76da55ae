/*
 * Holds one order execution or fee event from a stream message, mapping camelCase keys onto
 * nullable numbers and strings so absent values stay null. The raw timestamp is kept as an integer
 * and converted only when Time is read.
 */
namespace Unbroken.WooXVendor
{
    using System;

    using Newtonsoft.Json;

    internal class ClientGetOrderTradingFeeData:
        ClientStreamData,
        IClientTradeData,
        IClientOrderFeeData
    {
        [JsonProperty("avgPrice")]
        public Double? AveragePrice { get; set; }

        /// <summary>
        /// Maps totalExecutedQuantity, which is a different key from the executedQuantity read into
        /// ExecutedQuantity below.
        /// </summary>
        [JsonProperty("totalExecutedQuantity")]
        public Double? Executed { get; set; }

        [JsonProperty("executedPrice")]
        public Double? ExecutedPrice { get; set; }

        [JsonProperty("executedQuantity")]
        public Double? ExecutedQuantity { get; set; }

        [JsonProperty("orderTag")]
        public String OrderTag { get; set; }

        [JsonProperty("timestamp")]
        internal Int64? Timestamp;

        /// <summary>
        /// Computed on each read through the ToDateTime extension; a null Timestamp is passed to it
        /// unchanged.
        /// </summary>
        public DateTime? Time => Timestamp.ToDateTime();

        [JsonProperty("reason")]
        public String Reason { get; set; }

        [JsonProperty("totalFee")]
        public Double? TotalFee { get; set; }

        [JsonProperty("fee")]
        public Double? Fee { get; set; }

        [JsonProperty("feeAsset")]
        public String FeeAsset { get; set; }

        [JsonProperty("tradeId")]
        public String TradeId { get; set; }

        /// <summary>
        /// Not nullable, so a missing key reads as false.
        /// </summary>
        [JsonProperty("reduceOnly")]
        public Boolean IsReduceOnly { get; set; }

        [JsonProperty("clientOrderId")]
        public String ClientOrderId { get; set; }

        [JsonProperty("orderId")]
        public String OrderId { get; set; }
    }
}
