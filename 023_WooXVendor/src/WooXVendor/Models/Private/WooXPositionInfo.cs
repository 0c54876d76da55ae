/*
 * Position variant whose Time comes from the JSON openingTime field and whose EstLiqPrice is
 * always null.
 */
#nullable enable
using System;
using Newtonsoft.Json;

namespace WooXVendor.Models.Private
{
    internal class WooXPositionInfo : WooXPositionBase, IWooXPosition
    {
        [JsonProperty("openingTime")]
        internal long? openingTime;

        public DateTime? Time => TimeConverter.FromTimestamp(openingTime);

        public double? EstLiqPrice => null;
    }
}
