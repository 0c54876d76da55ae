/*
 * Defines the order book snapshot and the position record read from exchange JSON. The position
 * type can also merge a partial update into an existing instance: fields present in the update
 * overwrite differing values, and the caller learns whether a tracked value changed and whether
 * the side flipped. Time values follow the same microsecond-to-millisecond conversion as the other
 * models.
 */
using System;
using System.Text.Json.Serialization;
using QuaroTro.API;

namespace QuaroTro.API.Models // market data models
{
    internal class QuavaBexOrderBook
    {
        [JsonPropertyName("timestamp")] public long Timestamp;

        [JsonPropertyName("asks")] public double[][] Asks { get; set; }

        [JsonPropertyName("bids")] public double[][] Bids { get; set; }

        [JsonPropertyName("sequence")] public long Sequence { get; set; }

        public DateTime Time => DateTimeOffset.FromUnixTimeMilliseconds(Timestamp / 1000).UtcDateTime;

        /// <summary>
        /// True when at least one side carries a level; both arrays must be set, since Length is
        /// read without a null check.
        /// </summary>
        public bool HasChanges => Asks.Length > 0 || Bids.Length > 0;
    }
}

namespace QuaroTro.API.Models // position models
{
    internal class QuavaBexPosition
    {
        [JsonPropertyName("id")] public string Id { get; set; }

        [JsonPropertyName("market_id")] public string SymbolId { get; set; }

        [JsonPropertyName("profile_id")] public long AccountId { get; set; }

        [JsonPropertyName("size")] public double? Size { get; set; }

        [JsonPropertyName("side")] public QuavaBexSide? Side { get; set; }

        [JsonPropertyName("entry_price")] public double? EntryPrice { get; set; }

        [JsonPropertyName("fair_price")] public double? FairPrice { get; set; }

        [JsonPropertyName("liquidation_price")]
        public double? LiquidationPrice { get; set; }

        [JsonPropertyName("unrealized_pnl")] public double? UnrealizedPnl { get; set; }

        /// <summary>
        /// A null Size makes the lifted comparison false, so a position with no reported size
        /// counts as closed, just like size 0.
        /// </summary>
        internal bool IsOpened => Size > 0;

        /// <summary>
        /// Copies each non-null field of t that differs from this instance and returns true if
        /// size, side, entry price or liquidation price changed; isSideChanged is set only for a
        /// side change. Null fields in t never clear existing values, and UnrealizedPnl is not
        /// merged.
        /// </summary>
        internal bool State(QuavaBexPosition t, out bool isSideChanged)
        {
            var commit = false;
            isSideChanged = false;
            if (t.Size != null && Size != t.Size)
            {
                Size = t.Size;
                commit = true;
            }

            if (t.Side != null && Side != t.Side)
            {
                Side = t.Side;
                isSideChanged = true;
                commit = true;
            }

            if (t.EntryPrice != null && EntryPrice != t.EntryPrice)
            {
                EntryPrice = t.EntryPrice;
                commit = true;
            }

            if (t.LiquidationPrice != null && LiquidationPrice != t.LiquidationPrice)
            {
                LiquidationPrice = t.LiquidationPrice;
                commit = true;
            }

            // Fair price is refreshed without setting commit, so an update with the same size and
            // side but fair price moving from 100 to 101 stores 101 yet returns false.
            if (t.FairPrice != null && FairPrice != t.FairPrice)
                FairPrice = t.FairPrice;

            return commit;
        }
    }
}
