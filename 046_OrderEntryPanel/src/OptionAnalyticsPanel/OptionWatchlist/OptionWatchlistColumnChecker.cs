/*
 * Maps the option watchlist table's column roles to fixed column ids and marks the roles this
 * table lacks with NO_COLUMN_ID.
 */
using OptionAnalyticsPanel.AdditionalScreens;

namespace OptionAnalyticsPanel.OptionWatchlist
{
    internal class OptionWatchlistColumnChecker : TestAndRealTableColumnChecker
    {
        public override int PlaceColumnId => 48;

        public override int QuantityColumnId => 8;

        public override int SideColumnId => 7;

        public override int StrikeColumnId => 6;

        public override int GroupColumnId => 49;
        /// <summary>
        /// Each role from here down has no column in this table.
        /// </summary>
        public override int AnalyzeColumnId => NO_COLUMN_ID;

        public override int OpenPriceColumnId => NO_COLUMN_ID;

        public override int OrderTypeColumnId => NO_COLUMN_ID;

        public override int RemoveColumnId => NO_COLUMN_ID;

        public override int TriggerPriceColumnId => NO_COLUMN_ID;
    }
}
