/*
 * Defines a screener table column for one operand. It holds that operand's values keyed by symbol
 * id and pre-formats each one to text in the constructor. The column's comparison type and sort
 * rule are set from the values' type: Double with numeric sorting, or String with automatic
 * sorting. GetCellValue then returns the stored value and its text for the row's symbol, or NaN
 * with empty text when the symbol has no entry.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace WatchlistPanel.ScreenerWatchlist
{
    using System;
    using System.Collections.Generic;

    class ScreenerOperandValueTableItem : TableColumnCustom
    {
        /// <summary>
        /// Raw values keyed by symbol id; the caller's dictionary is kept by reference.
        /// </summary>
        private readonly IDictionary<string, object> operandValues;
        /// <summary>
        /// Text for each symbol id, built once here so that cell reads need no formatting.
        /// </summary>
        private readonly IDictionary<string, string> operandFormattedValues;
        public string OperandName { get; }

        public ScreenerOperandValueTableItem(Table table, string operand, IDictionary<string, object> operandValues)
            : base(table)
        {
            this.operandFormattedValues = new Dictionary<string, string>();

            // A new GUID in "N" form, 32 hex digits, makes the key unique, so two columns for the
            // same operand name get different keys.
            HeaderKey = $"{operand}:{Guid.NewGuid():N}";
            OperandName = operand;
            this.operandValues = operandValues;

            // The flag is overwritten on every value, so only the last value enumerated decides
            // it: doubles then a string give String, and a string then doubles give Double. With
            // no values, the column is String.
            bool isDouble = false;
            foreach (var operandValueById in operandValues)
            {
                object operandValue = operandValueById.Value;

                if (operandValue is double doubleValue)
                {
                    // Converting to decimal drops binary noise from the double text; a double
                    // outside the decimal range (or NaN) is formatted as a double instead.
                    if (Math.Abs(doubleValue) < (double)decimal.MaxValue)
                    {
                        decimal truncatedDecimalValue = (decimal)doubleValue;
                        operandFormattedValues[operandValueById.Key] = truncatedDecimalValue.ToString();
                    }
                    else
                    {
                        operandFormattedValues[operandValueById.Key] = doubleValue.ToString();
                    }
                    isDouble = true;
                }
                else
                {
                    operandFormattedValues[operandValueById.Key] = operandValueById.Value.ToString();
                    isDouble = false;
                }
            }

            if (isDouble)
            {
                ColumnDefinition.ColumnType = TableComparingType.Double;
                SortRule = AdvancedDataGridViewTextBoxColumnSortRule.Numeric;
            }
            else
            {
                ColumnDefinition.ColumnType = TableComparingType.String;
                SortRule = AdvancedDataGridViewTextBoxColumnSortRule.Automatic;
            }

            // The header shows the bare operand name, not the unique HeaderKey.
            HeaderText = operand;
        }

        public override (object, string) GetCellValue(TableRow row, bool RequireFormattedValue = true, bool showUnit = true, int offset = 0)
        {
            Symbol symbol = ((WatchListTableItem) row!.item)!.CurrentSymbol;

            // A cell has a value only when both dictionaries hold the symbol's id; otherwise it
            // gets NaN and empty text.
            if (this.operandValues.TryGetValue(symbol.Id, out object value) && this.operandFormattedValues.TryGetValue(symbol.Id, out string formatted))
            {
                return (value, formatted);
            }

            return (double.NaN, string.Empty);
        }
    }
}
