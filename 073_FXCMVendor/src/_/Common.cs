/*
 * Shared constant names and order-type ids, plus a helper that adds a "range" numeric setting to
 * an order settings list.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using StringTables;

namespace 냎
{
    internal class Common
    {
        /// <summary>
        /// Setting names that sit beside the order-type ids.
        /// </summary>
        public const string RangeName = "Range";
        public const string TrailingOffsetName = "Trailing offset";

        public const string MarketRangeOrderTypeId = "MarketRange";
        public const string RangeEntryOrderTypeId = "RangeEntry";
        public const string TrailingEntryLimitOrderTypeId = "TrailingEntryLimit";
        public const string TrailingEntryStopOrderTypeId = "TrailingEntryStop";
        
        public const string RangeTrailingStopOrderTypeId = "RangeTrailingStop";
        
        /// <summary>
        /// The request parameters are not read. The setting is appended with sort index 100 and
        /// takes values from 0.1 to 100 in steps of 0.1.
        /// </summary>
        public static void AddRangeSetting(OrderRequestParameters _, IList<SettingItem> settings)
        {
            settings.Add(new SettingItemDouble(StringTable.낒낺(), 0.0)
            {
                Text = StringTable.낒낺(),
                SortIndex = 100,
                Minimum = 0.1,
                Maximum = 100.0,
                Increment = 0.1,
                DecimalPlaces = 1,
            });
        }
    }
}
