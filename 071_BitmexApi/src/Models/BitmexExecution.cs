/*
 * Extends the order model with the fields of one execution report, so an execution carries both
 * the order's state and the fill that produced it: last fill price and quantity, fee rate and fee
 * paid, notional values, cost and settlement currency.
 */
using Newtonsoft.Json;
using System;

namespace Bitmex.Api.Models
{
    public class BitmexExecution : BitmexOrder
    {
        [JsonProperty(PropertyName = "execID")]
        public String ExecutionId { get; private set; }

        [JsonProperty(PropertyName = "execType")]
        public BitmexExecutionType ExecutionType { get; private set; }

        [JsonProperty(PropertyName = "lastPx")]
        public Double? FillPrice { get; private set; }

        [JsonProperty(PropertyName = "lastQty")]
        public Double? FillQuantity { get; private set; }

        [JsonProperty(PropertyName = "commission")]
        public Double? FeeRate { get; private set; }

        /// <summary>
        /// Fee paid and cost are whole numbers, unlike the floating fee rate; each stays null when
        /// the payload omits it.
        /// </summary>
        [JsonProperty(PropertyName = "execComm")]
        public Int64? FeePaid { get; private set; }

        [JsonProperty(PropertyName = "homeNotional")]
        public Double? HomeNotional { get; private set; }

        [JsonProperty(PropertyName = "foreignNotional")]
        public Double? ForeignNotional { get; private set; }

        [JsonProperty(PropertyName = "execCost")]
        public Int64? Cost { get; private set; }

        [JsonProperty(PropertyName = "settlCurrency")]
        public String SettlementCurrency { get; private set; }
    }
}
