/*
 * Shows one output line of an indicator as a numeric, automatically sorted table column. Each cell
 * looks up the row's current symbol in the shared calculation cache by description, line index and
 * bar offset. The nested settings object lets the user change the offset and tick-size rounding
 * that later lookups use.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Table;
using WatchlistPanel.Indicators;

namespace WatchlistPanel
{
    internal class IndicatorLineColumn : IndicatorColumn
    {
        public int Offset { get; set; }

        internal readonly int LineIndex;
        private readonly string LineName;

        public override bool RoundValue { get; set; } = true;

        /// <summary>
        /// Joins the indicator's short name and the line name, so a short name of "EMA 5" and a
        /// line name of "Main" give "EMA 5: Main".
        /// </summary>
        protected override string Title => this.IndicatorDescription.ShortName + ": " + this.LineName;

        public IndicatorLineColumn(
            string headerKey,
            TradingPlatform.PresentationLayer.Renderers.Table.Table table,
            IndicatorDescription indicatorDescription,
            int LineIndex,
            string lineName,
            IndicatorsCalculationCache cache,
            IndicatorCacheItemsGroup indicatorGroup) : base(headerKey, table, indicatorDescription, cache, indicatorGroup)
        {
            this.SortRule = AdvancedDataGridViewTextBoxColumnSortRule.Automatic;
            this.LineIndex = LineIndex;
            this.LineName = lineName;

            ColumnDefinition = new TableColumnDefinition("Custom", TableComparingType.Double, 70, true, false)
            {
                lsIndicatorColumn = true
            };

            AdditionalSettings = new IndicatorColumnSettings() { Column = this };

            this.UpdateHeaderText();
        }

        public override (object, string) GetCellValue(TableRow row, bool RequireFormattedValue = true, bool showUnit = true, int offset = -1)
        {
            // An offset of -1 means the caller gave none, so the column's own Offset from its
            // settings is used instead.
            if (offset == -1)
                offset = this.Offset; // from settings

            var symbol = ((WatchListTableItem)row.item).CurrentSymbol;
            // Fake symbols get NaN with empty text instead of a cache lookup.
            if (symbol.State == BusinessObjectState.Fake)
                return (double.NaN, string.Empty);

            ValueProvider result = this.calculateionCache.GetLineValue(IndicatorDescription, symbol, LineIndex, RequireFormattedValue, offset, this.RoundValue);
            return (result.Value, result.FormattedValue);
        }

        /// <summary>
        /// Exposes the column's offset, which cannot go below 0, and its tick-size rounding as user
        /// settings; the setter leaves a value unchanged when its item is missing.
        /// </summary>
        private class IndicatorColumnSettings : ICustomizable
        {
            public IndicatorLineColumn Column { get; set; }

            public IList<SettingItem> Settings
            {
                get
                {
                    var settings = new List<SettingItem>();

                    settings.Add(new SettingItemInteger("offset", this.Column.Offset) { Minimum = 0, Text = loc._("Offset") });
                    settings.Add(new SettingItemBoolean("RoundValue", this.Column.RoundValue, 2) { Text = loc._("Round value to tick size") });

                    return settings;
                }
                set
                {
                    if (value.GetItemByPath("offset") is SettingItemInteger offset)
                        this.Column.Offset = (int)offset.Value;

                    if (value.GetItemByPath("RoundValue") is SettingItemBoolean scaleY)
                        this.Column.RoundValue = (bool)scaleY.Value;
                }
            }
        }
    }
}
