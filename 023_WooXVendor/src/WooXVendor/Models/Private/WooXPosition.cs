/*
 * Adds an estimated liquidation price and a raw timestamp to the shared position fields;
 * Newtonsoft binds the timestamp to an internal field, and Time converts it on each read.
 */
#nullable enable
using System;
using Newtonsoft.Json;
using WooXVendor.API;

namespace WooXVendor.Models.Private
{
    internal class WooXPosition : WooXPositionBase, IWooXPosition
    {
        [JsonProperty("timestamp")]
        internal double? timestamp;

        [JsonProperty("estLiqPrice")]
        public double? EstLiqPrice
        {
            get => estLiqPrice;
            set => estLiqPrice = value;
        }

        private double? estLiqPrice;
        
        public DateTime? Time => TimeConverter.FromTimestamp(timestamp);
    }
}
