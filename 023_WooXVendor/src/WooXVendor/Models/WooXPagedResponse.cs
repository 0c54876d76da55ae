/*
 * Wraps a paged response: Rows holds the payload of type T, Meta holds the paging counters, and
 * Result exposes Rows through IWooXResponse. WooXPageMeta turns those counters into a capped
 * completion percentage. WooXPositionBase holds the shared position fields. From the signed
 * holding it derives an unsigned quantity and a side, and it builds an id that keeps long and
 * short legs of one symbol apart.
 */
#nullable enable
using System;
using Newtonsoft.Json;
using WooXVendor.API;
using WooXVendor.Models.Private;

namespace WooXVendor.Models
{
    internal class WooXPagedResponse<T> : IWooXResponse<T>
    {
        private T rows;
        private WooXPageMeta meta;
        private string error;

        /// <summary>
        ///     {"meta":{"total":4,"records_per_page":100,"current_page":1},"rows":[...]}
        /// </summary>
        [JsonProperty("rows")]
        public T Rows
        {
            get { return rows; }
            set { rows = value; }
        }

        [JsonProperty("meta")]
        public WooXPageMeta Meta
        {
            get { return meta; }
            set { meta = value; }
        }

        /// <summary>
        /// Returns the same object as Rows, so callers using the response interface see the page
        /// payload directly.
        /// </summary>
        public T Result => Rows;

        /// <summary>
        /// Has no JsonProperty, so Newtonsoft binds it by its own property name, which its default
        /// matching does case-insensitively.
        /// </summary>
        public string Error
        {
            get { return error; }
            set { error = value; }
        }
    }

    internal class WooXPageMeta
    {
        /// <summary>
        /// These are non-nullable ints, so any counter missing from meta reads as 0.
        /// </summary>
        private int total;
        private int recordsPerPage;
        private int currentPage;

        [JsonProperty("total")]
        public int Total
        {
            get { return total; }
            set { total = value; }
        }

        [JsonProperty("records_per_page")]
        public int RecordsPerPage
        {
            get { return recordsPerPage; }
            set { recordsPerPage = value; }
        }

        [JsonProperty("current_page")]
        public int CurrentPage
        {
            get { return currentPage; }
            set { currentPage = value; }
        }

        public float ProgressPercent
        {
            // A Total of 0 returns 0 before the division, so an empty result set never divides by
            // zero.
            get
            {
                /* {"meta":{"total":4,"records_per_page":100,"current_page":1},"rows":[...]} */
                if (Total == 0)
                    return 0;

                // Integer arithmetic drops fractions before the float return: with a total of 250
                // and 100 per page, page 1 gives 40, page 2 gives 80, and page 3 gives 120.
                int progress_percent = ((CurrentPage * RecordsPerPage) * 100) / Total;
                // A later page can overshoot, as the sample meta does: 1 * 100 * 100 / 4 is 2500,
                // which is cut back to 100.
                if (progress_percent > 100)
                    progress_percent = 100;

                return progress_percent;
            }
        }
    }

    /// <summary>
    /// Holding is signed and drives Quantity, Side and IsOpened.
    /// </summary>
    internal abstract class WooXPositionBase
    {
        private string symbol;
        private double? holding;
        private double? pendingLongQty;
        private double? pendingShortQty;
        private double? averageOpenPrice;
        private double? settlePrice;
        private double? markPrice;
        private string marginMode;
        private WooXPositionSide? positionSide;

        [JsonProperty("symbol")]
        public string Symbol
        {
            get { return symbol; }
            set { symbol = value; }
        }

        [JsonProperty("holding")]
        public double? Holding
        {
            get { return holding; }
            set { holding = value; }
        }

        /// <summary>
        /// Strips the sign of Holding, so a holding of -2.5 gives 2.5, and null stays null.
        /// </summary>
        public double? Quantity => Holding == null ? null : Math.Abs(Holding.Value);

        [JsonProperty("pendingLongQty")]
        public double? PendingLongQty
        {
            get { return pendingLongQty; }
            set { pendingLongQty = value; }
        }

        [JsonProperty("pendingShortQty")]
        public double? PendingShortQty
        {
            get { return pendingShortQty; }
            set { pendingShortQty = value; }
        }

        [JsonProperty("averageOpenPrice")]
        public double? AverageOpenPrice
        {
            get { return averageOpenPrice; }
            set { averageOpenPrice = value; }
        }

        [JsonProperty("settlePrice")]
        public double? SettlePrice
        {
            get { return settlePrice; }
            set { settlePrice = value; }
        }

        [JsonProperty("markPrice")]
        public double? MarkPrice
        {
            get { return markPrice; }
            set { markPrice = value; }
        }

        [JsonProperty("marginMode")]
        public string MarginMode
        {
            get { return marginMode; }
            set { marginMode = value; }
        }

        [JsonProperty("positionSide")]
        public WooXPositionSide? PositionSide
        {
            get { return positionSide; }
            set { positionSide = value; }
        }

        /// <summary>
        /// Computed on every read from Symbol and PositionSide, so it changes if either is
        /// reassigned.
        /// </summary>
        public string Id => BuildId(Symbol, PositionSide);

        /// <summary>
        /// A null or Both side returns the bare symbol. Long appends StringTable's long suffix, and
        /// Short or any other value appends its short suffix.
        /// </summary>
        internal static string BuildId(string symbol, WooXPositionSide? side)
        {
            if (side is null or WooXPositionSide.Both)
                return symbol;

            if (side == WooXPositionSide.Long)
                return symbol + StringTable.LongPositionSuffix();

            return symbol + StringTable.ShortPositionSuffix();
        }

        public bool IsOpened => Holding != 0;

        /// <summary>
        /// A positive holding maps to BUY and a negative one to SELL, so 3 gives BUY and -3 gives
        /// SELL; null gives null.
        /// </summary>
        public WooXSide? Side => (Holding == null) ? null : (Holding.Value > 0 ? WooXSide.BUY : WooXSide.SELL);
    }
}
