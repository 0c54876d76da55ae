/*
 * Extends the order result shape with collateral totals and a positions payload; Result prefers
 * positions and falls back to the base lookup when it is null.
 */
namespace Unbroken.WooXVendor
{
    using Newtonsoft.Json;
    using System;

    internal class ClientPositionsData<T>:
        ClientGetOrderBaseData<T>
    {
        [JsonProperty("total_collateral")]
        public Double? TotalCollateral { get; internal set; }

        [JsonProperty("free_collateral")]
        public Double? FreeCollateral { get; internal set; }

        [JsonProperty("positions")]
        internal T Positions;

        public override T Result =>
            this.Positions ??
            base.Result;
    }
}
