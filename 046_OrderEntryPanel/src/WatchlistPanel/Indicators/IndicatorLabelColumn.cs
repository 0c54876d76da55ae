/*
 * Defines a watchlist column that shows one named label of an indicator for each row's symbol. The
 * constructor chooses the column's sort rule and comparison type from the label's ComparingType,
 * stores the label's id and name, and sets the header to the indicator's short name and the label
 * name. GetCellValue looks up the symbol's value in the shared calculation cache by indicator,
 * symbol and label id. It returns an empty result for deleted symbols.
 */
using System;

using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace WatchlistPanel.Indicators
{
    class IndicatorLabelColumn : IndicatorColumn
    {
        /// <summary>
        /// The key passed to the cache for lookups; the LabelName field serves only in the header.
        /// </summary>
        internal string LabelId;
        private string LabelName;

        protected override string Title
        {
            // A short name "MA" and a label name "Fast" give the header "MA: Fast".
            get => this.IndicatorDescription.ShortName + ": " + this.LabelName;
        }

        public IndicatorLabelColumn(string headerKey, string labelId, string labelName, ComparingType comparingType, Table table, IndicatorDescription indicatorDescription, IndicatorsCalculationCache cache, IndicatorCacheItemsGroup indicatorGroup)
            : base(headerKey, table, indicatorDescription, cache, indicatorGroup)
        {
            // String and Default sort as text, and Integer and Double sort numerically. BigInteger
            // maps to the table's Number type, and DateAndTime uses the NumericNoFunc rule. A
            // value not listed here leaves SortRule and ColumnDefinition as the base set them.
            switch (comparingType)
            {
                case ComparingType.String:
                case ComparingType.Default:
                    SortRule = AdvancedDataGridViewTextBoxColumnSortRule.Automatic;
                    ColumnDefinition = new TableColumnDefinition("Custom", TableComparingType.String, 70, true, false) { lsIndicatorColumn = true };
                    break;
                case ComparingType.Integer:
                    SortRule = AdvancedDataGridViewTextBoxColumnSortRule.Numeric;
                    ColumnDefinition = new TableColumnDefinition("Custom", TableComparingType.Integer, 70, true, false) { lsIndicatorColumn = true };
                    break;
                case ComparingType.Double:
                    SortRule = AdvancedDataGridViewTextBoxColumnSortRule.Numeric;
                    ColumnDefinition = new TableColumnDefinition("Custom", TableComparingType.Double, 70, true, false) { lsIndicatorColumn = true };
                    break;
                case ComparingType.BigInteger:
                    SortRule = AdvancedDataGridViewTextBoxColumnSortRule.Numeric;
                    ColumnDefinition = new TableColumnDefinition("Custom", TableComparingType.Number, 70, true, false) { lsIndicatorColumn = true };
                    break;
                case ComparingType.DateAndTime:
                    SortRule = AdvancedDataGridViewTextBoxColumnSortRule.NumericNoFunc;
                    ColumnDefinition = new TableColumnDefinition("Custom", TableComparingType.DateAndTime, 70, true, false) { lsIndicatorColumn = true };
                    break;
            }

            LabelId = labelId;
            LabelName = labelName;

            // This runs after LabelName is assigned, because Title reads it; calling it earlier
            // would give a header ending in ": ".
            UpdateHeaderText();
        }

        public override (object, string) GetCellValue(TableRow row, bool RequireFormattedValue = true, bool showUnit = true, int offset = -1)
        {
            // An offset of -1 means the caller gave none, so the column's own Offset property is
            // used.
            if (offset == -1)
                offset = Offset;
            var symbol = ((WatchListTableItem)row.item).CurrentSymbol;

            // A deleted symbol gets a placeholder object and empty text, and no cache lookup is
            // made for it.
            if (symbol.State == BusinessObjectState.Deleted)
            {
                return (new object(), string.Empty);
            }

            // The cache supplies both the raw value, used for sorting, and the text shown in the
            // cell.
            var valueProvider = this.calculateionCache.GetLabelValue(IndicatorDescription, symbol, LabelId);

            return (valueProvider.Value, valueProvider.FormattedValue);
        }
    }
}
