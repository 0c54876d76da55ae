/*
 * Holds one executed trade. The JSON executed_price, executed_quantity and side fields are exposed
 * as Price, Qty and Side, the same names WooXMarketTrade uses. Time converts executed_timestamp,
 * which Newtonsoft binds to an internal field through JsonProperty.
 */
#nullable enable
using System;
using Newtonsoft.Json;
using WooXVendor.API;

namespace WooXVendor.Models.Private
{
    internal class WooXUserTrade : WooXSymbolMessage, IWooXTrade
    {
        [JsonProperty("executed_timestamp")]
        internal double? executedTimestamp;

        [JsonProperty("executed_price")]
        public double? Price
        {
            get => executedPrice;
            set => executedPrice = value;
        }

        private double? executedPrice;

        [JsonProperty("executed_quantity")]
        public double? Qty
        {
            get => executedQuantity;
            set => executedQuantity = value;
        }

        private double? executedQuantity;

        [JsonProperty("side")]
        public WooXSide? Side
        {
            get => side;
            set => side = value;
        }

        private WooXSide? side;

        public DateTime? Time => TimeConverter.FromTimestamp(executedTimestamp);
    }
}
