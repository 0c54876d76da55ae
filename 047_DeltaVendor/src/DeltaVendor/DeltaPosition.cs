/*
 * Holds one position read from JSON and merges later partial updates into it. Update copies each
 * non-null size, entry price, liquidation price and margin from an incoming entry. It also reports
 * whether the size or either price changed, and separately whether the size change flipped the
 * side. Side and IsOpened are recomputed from Size on every read.
 */
using DeltaVendor.API.Models;
using System.Text.Json.Serialization;

namespace DeltaVendor
{
    internal class DeltaPosition
    {
        [JsonPropertyName("created_at")]
        public DateTime CreatedAt;

        [JsonPropertyName("product_id")]
        public DeltaIdentifier ProductId { get; set; }

        [JsonPropertyName("user_id")]
        public DeltaIdentifier UserId { get; set; }

        [JsonPropertyName("commission")]
        public double? Commission { get; set; }

        [JsonPropertyName("entry_price")]
        public double? EntryPrice { get; set; }

        [JsonPropertyName("size")]
        public double? Size { get; set; }

        [JsonPropertyName("liquidation_price")]
        public double? LiquidationPrice { get; set; }

        [JsonPropertyName("margin")]
        public double? Margin { get; set; }

        [JsonPropertyName("margin_mode")]
        public string MarginMode { get; set; }

        [JsonPropertyName("timestamp")]
        public long? Timestamp;

        public DateTime OpenTime
        {
            get
            {
                // A present timestamp wins even when CreatedAt is also set; CreatedAt is used only
                // when no timestamp came in.
                if (Timestamp.HasValue == true)
                {
                    return DeltaConverter.FromTimestamp(Timestamp.Value);
                }
                else
                {
                    return CreatedAt;
                }
            }
        }

        [JsonPropertyName("product_symbol")] // BTCUSD
        public string ProductSymbol { get; set; }

        public string Id => ProductSymbol; // 임시로 ProductSymbol이 Id인것처럼
        /// <summary>
        /// A null Size also counts as opened, because a lifted != against null yields true.
        /// </summary>
        public bool IsOpened => Size != 0;
        /// <summary>
        /// Zero and null both map to Sell, since neither is greater than 0; for example -1.5 or 0
        /// gives Sell and 0.01 gives Buy.
        /// </summary>
        public DeltaSide Side => Size > 0 ? DeltaSide.Buy : DeltaSide.Sell;

        internal bool Update(DeltaPosition entry, out bool sideDirty)
        {
            bool isDirty = false;
            sideDirty = false;

            if (entry.Size is not null)
            {
                if (Size != entry.Size)
                {
                    // Side must be read before Size is overwritten. Going from 2 to -1 reads Buy
                    // here and Sell afterwards, so sideDirty becomes true. Going from 2 to 3 stays
                    // Buy and leaves it false, while 2 to 0 sets it because 0 reads as Sell.
                    var preSide = Side;
                    Size = entry.Size;

                    sideDirty = preSide != Side;

                    isDirty = true;
                }
            }

            if (entry.EntryPrice is not null)
            {
                if (EntryPrice != entry.EntryPrice)
                {
                    EntryPrice = entry.EntryPrice;
                    isDirty = true;
                }
            }

            if (entry.LiquidationPrice is not null)
            {
                if (LiquidationPrice != entry.LiquidationPrice)
                {
                    LiquidationPrice = entry.LiquidationPrice;
                    isDirty = true;
                }
            }

            if (entry.Margin is not null)
            {
                if (Margin != entry.Margin)
                {
                    Margin = entry.Margin;
                }
            }

            return isDirty;
        }
    }
}
