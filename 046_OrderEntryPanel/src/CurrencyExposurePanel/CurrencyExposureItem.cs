/*
 * Presents one currency exposure as a table row with three columns: the asset, its exposure amount
 * and its gross P/L. The column list is shared static data. Each cell reads the current values
 * from the attached exposure object and formats the numbers through that asset's price formatting.
 */
using System.Collections.Generic;
using TradingPlatform.PresentationLayer.Renderers.Table;
using TradingPlatform.BusinessLayer;

namespace CurrencyExposurePanel
{
    internal sealed class CurrencyExposureItem : TableItem
    {
        private static readonly List<TableColumnDefinition> columnsDefinition = new List<TableColumnDefinition>
        {
            new TableColumnDefinition(loc.key("Currency"), TableComparingType.Text, 70, true, false),
            new TableColumnDefinition(loc.key("Currency value"), TableComparingType.Double, 70, true, false) {HeaderToolTip = loc.key("Intrinsic value of particular currency")},
            new TableColumnDefinition(loc.key("Gross P/L"), TableComparingType.Double, 70, true, false) {HeaderToolTip = loc.key("Current profit/loss value, before fee/commission applying")},
        };

        public override List<TableColumnDefinition> ColumnsDefinition => columnsDefinition;

        /// <summary>
        /// Row without an exposure object; its ColumnsDefinition is still available.
        /// </summary>
        public CurrencyExposureItem()
        {
        }

        public CurrencyExposureItem(CurrencyExposureDataObject currencyExposureDataObject)
        {
            this.DataObject = currencyExposureDataObject;
        }

        public override (object, string) GetCellValue(int columnIndex, bool RequireFormattedValue = true, bool showUnit = true)
        {
            var currencyExposure = (CurrencyExposureDataObject)this.DataObject;

            string formatted = null;
            object val = null;

            switch (columnIndex)
            {
                case 0:
                    val = currencyExposure.Currency;
                    break;
                case 1:
                    formatted = currencyExposure.Currency.FormatPrice(currencyExposure.Amount);
                    val = currencyExposure.Amount;
                    break;
                case 2:
                    val = currencyExposure.GrossPl;
                    formatted = currencyExposure.Currency.FormatPrice(currencyExposure.GrossPl);
                    break;
            }

            // Column 0 has no formatted text, so the asset's ToString is used instead; an index
            // outside 0 to 2 returns (null, null).
            if (RequireFormattedValue && formatted == null && val != null)
                formatted = val.ToString();

            return (val, formatted);
        }
    }
}
