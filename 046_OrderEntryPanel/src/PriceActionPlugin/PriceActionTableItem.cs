/*
 * Adapts a PatternResult to a row of the results table. ColumnsDefinition lists ten columns, and
 * GetCellValue returns, for a column index, both a raw value and the text to show. Keep is a
 * row-level flag held on the item rather than in the result. Dates are shown in the user's
 * selected time zone, a zero Age and the Empty result's DateTime.MinValue appear as blank cells,
 * and Probability gets a percent sign.
 */
using System;
using System.Collections.Generic;
using PriceActionPlugin.Patterns;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Table;
using static TradingPlatform.PresentationLayer.Renderers.Table.Table;

namespace PriceActionPlugin
{
    internal class PriceActionTableItem : TableItem
    {
        /// <summary>
        /// Backs column 0; it lives on the item, not on the PatternResult.
        /// </summary>
        public bool Keep { get; set; }

        /// <summary>
        /// Column order must match the case indices in GetCellValue, from 0 for Keep through 9 for
        /// Probability.
        /// </summary>
        public override List<TableColumnDefinition> ColumnsDefinition => new List<TableColumnDefinition>
        {
            new TableColumnDefinition("Keep".key(),TableComparingType.Text),
            new TableColumnDefinition("Symbol".key(),TableComparingType.Text),
            new TableColumnDefinition("Timeframe".key(),TableComparingType.Text),
            new TableColumnDefinition("Pattern type".key(),TableComparingType.Text),
            new TableColumnDefinition("Date/time".key(),TableComparingType.DateTime),
            new TableColumnDefinition("Control points".key(),TableComparingType.Numeric),
            new TableColumnDefinition("Action type".key(),TableComparingType.Text),
            new TableColumnDefinition("Pattern length".key(),TableComparingType.Numeric),
            new TableColumnDefinition("Age".key(),TableComparingType.Numeric),
            new TableColumnDefinition("Probability".key(),TableComparingType.Text), 
        };

        private PatternResult PatternResult;

        /// <summary>
        /// Used when initializing the table; leaves PatternResult null.
        /// </summary>
        public PriceActionTableItem() {}
        public PriceActionTableItem(PatternResult patternResult)
        {
            this.PatternResult = patternResult;
            // DataObject also points at the result, exposing it through the TableItem base.
            DataObject = patternResult;
        }

        public override (object value, string formatted) GetCellValue(int columnIndex, bool RequireFormattedValue = true, bool showUnit = true)
        {
            string formattedText = null;
            object obj = null;

            switch (columnIndex)
            {
                case 0: 
                    obj = Keep; 
                    break;
                case 1: 
                    // Null-conditional, so a missing result or instrument yields a null value and
                    // no text.
                    obj = PatternResult?.Instrument?.Name; 
                    break;
                case 2: 
                    obj = PatternResult.period.ToString();
                    break;
                case 3: 
                    obj = PatternResult.PatternType.GetDescription();
                    break;
                case 4:
                    // DateTime.MinValue, the default, comes from PatternResult.Empty and shows as
                    // an empty cell.
                    if (PatternResult.DateTime == default)
                    {
                        formattedText = string.Empty;
                    }
                    else
                    {
                        // The stored time is treated as UTC and converted to the user's chosen
                        // time zone before formatting, while obj keeps the unconverted DateTime.
                        var localTime = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(PatternResult.DateTime);
                        formattedText = localTime.ToShortDateString();
                    }
                    obj = PatternResult.DateTime;
                    break;
                case 5: 
                    obj = PatternResult.ControlPoints;
                    break;
                case 6: 
                    obj = PatternResult.ActionType.GetDescription();
                    break;
                case 7: 
                    obj = PatternResult.PatternLength;
                    break;
                case 8: 
                    obj = PatternResult.Age;
                    // Age 0 shows blank, while the raw value stays 0.
                    if(PatternResult.Age == 0)
                        formattedText = string.Empty;
                    break;
                case 9: 
                    obj = PatternResult.Probability;
                    // E.g. a Probability of 75 shows as 75%.
                    formattedText = PatternResult.Probability.ToString() + '%';
                    break;


            }
            // Fallback text is obj.ToString() only when formatting is requested and no case set
            // text. An empty string set above counts as set, so blank cells stay blank, and Keep
            // falls back to True or False.
            if (RequireFormattedValue && formattedText == null && obj != null)
            {
                formattedText = obj.ToString();
            }
            return (obj, formattedText);
        }
    }
}
