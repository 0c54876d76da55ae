/*
 * Supplies one row of a price statistics table, where each row holds the volume analysis figures
 * gathered at a single price. The constructor stores a PriceStatisticInfo in DataObject along with
 * the Symbol used for formatting. ColumnsDefinition declares the table's 22 columns. GetCellValue
 * turns a column index into a raw value and a display string. Both rely on the same order, so
 * column N in the list is served by case N in the switch. When the symbol's volume type is not
 * Base, the trade-count, size, max-trade and filtered columns are shown blank.
 */
using System.Collections.Generic;
using System;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.VolumeAnalysis;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace PriceStatisticPanel
{
    /// <summary>
    /// Each instance is one row. Its cells are computed on demand from DataObject rather than
    /// stored.
    /// </summary>
    class PriceStatisticTableItem : TableItem
    {
        /// <summary>
        /// Used for price and quantity formatting and for the volume-type check. It stays null when
        /// the parameterless constructor is used, and then most cells fall back to the raw value's
        /// ToString.
        /// </summary>
        Symbol symbol;

        /// <summary>
        /// Leaves DataObject and symbol unset. GetCellValue casts DataObject to PriceStatisticInfo
        /// and reads its VolumeAnalysisItem, so those values must be assigned before any cell is
        /// requested.
        /// </summary>
        public PriceStatisticTableItem() : base()
        {

        }

        public PriceStatisticTableItem(PriceStatisticInfo info, Symbol symbol)
        {
            // Stored as object on the base class and cast back to PriceStatisticInfo inside
            // GetCellValue.
            this.DataObject = info;
            this.symbol = symbol;
        }

        /// <summary>
        /// A new list is built on every read. Inserting, removing or reordering an entry shifts
        /// every later index, so the matching cases in GetCellValue must be changed in step. Only
        /// Price, Trades, Volume, Delta and Delta % are visible by default. ShowTotal is enabled
        /// for counts and absolute volumes and disabled for percentages and averages. Summing those
        /// would give meaningless totals. The two max-one-trade columns leave ShowTotal at its
        /// default.
        /// </summary>
        public override List<TableColumnDefinition> ColumnsDefinition
        {
            get
            {
                List<TableColumnDefinition> columns = new()
                {
                    new TableColumnDefinition(loc.key("Price"), TableComparingType.Double, 70, true) { HeaderToolTip = loc.key("Price") },
                    new TableColumnDefinition(loc.key("Trades"), TableComparingType.Int, 70, true) { HeaderToolTip = loc.key("Trades"), ShowTotal = true },
                    new TableColumnDefinition(loc.key("Buy trades"), TableComparingType.Int, 70, true) { Visible = false, HeaderToolTip = loc.key("Buy trades"), ShowTotal = true },
                    new TableColumnDefinition(loc.key("Sell trades"), TableComparingType.Int, 70, true) { Visible = false, HeaderToolTip = loc.key("Sell trades"), ShowTotal = true },
                    new TableColumnDefinition(loc.key("Volume"), TableComparingType.Double, 70, true) { HeaderToolTip = loc.key("Volume"), ShowTotal = true },
                    new TableColumnDefinition(loc.key("Buy volume"), TableComparingType.Double, 70, true) { Visible = false, HeaderToolTip = loc.key("Buy volume"), ShowTotal = true },
                    new TableColumnDefinition(loc.key("Buy volume, %"), TableComparingType.Double, 70, true) { Visible = false, HeaderToolTip = loc.key("Buy volume, %"), ShowTotal = false },
                    new TableColumnDefinition(loc.key("Sell volume"), TableComparingType.Double, 70, true) { Visible = false, HeaderToolTip = loc.key("Sell volume"), ShowTotal = true },
                    new TableColumnDefinition(loc.key("Sell volume, %"), TableComparingType.Double, 70, true) { Visible = false, HeaderToolTip = loc.key("Sell volume, %"), ShowTotal = false },
                    new TableColumnDefinition(loc.key("Delta"), TableComparingType.Double, 70, true) { HeaderToolTip = loc.key("Delta"), ShowTotal = true },
                    new TableColumnDefinition(loc.key("Delta, %"), TableComparingType.Double, 70, true) { HeaderToolTip = loc.key("Delta, %"), ShowTotal = false },
                    new TableColumnDefinition(loc.key("Average size"), TableComparingType.Double, 70, true) { Visible = false, HeaderToolTip = loc.key("Average size"), ShowTotal = false },
                    new TableColumnDefinition(loc.key("Average buy size"), TableComparingType.Double, 70, true) { Visible = false, HeaderToolTip = loc.key("Average buy size"), ShowTotal = false },
                    new TableColumnDefinition(loc.key("Average sell size"), TableComparingType.Double, 70, true) { Visible = false, HeaderToolTip = loc.key("Average sell size"), ShowTotal = false },
                    new TableColumnDefinition(loc.key("Max one trade volume"), TableComparingType.Double, 70, true) { Visible = false, HeaderToolTip = loc.key("Max one trade volume") },
                    new TableColumnDefinition(loc.key("Max one trade volume, %"), TableComparingType.Double, 70, true) { Visible = false, HeaderToolTip = loc.key("Max one trade volume, %") },
                    new TableColumnDefinition(loc.key("Filtered volume"), TableComparingType.Double, 70, true) { Visible = false, HeaderToolTip = loc.key("Filtered volume"), ShowTotal = true },
                    new TableColumnDefinition(loc.key("Filtered volume, %"), TableComparingType.Double, 70, true) { Visible = false, HeaderToolTip = loc.key("Filtered volume, %"), ShowTotal = false },
                    new TableColumnDefinition(loc.key("Filtered buy volume"), TableComparingType.Double, 70, true) { Visible = false, HeaderToolTip = loc.key("Filtered buy volume"), ShowTotal = true },
                    new TableColumnDefinition(loc.key("Filtered buy volume, %"), TableComparingType.Double, 70, true) { Visible = false, HeaderToolTip = loc.key("Filtered buy volume, %"), ShowTotal = false },
                    new TableColumnDefinition(loc.key("Filtered sell volume"), TableComparingType.Double, 70, true) { Visible = false, HeaderToolTip = loc.key("Filtered sell volume"), ShowTotal = true },
                    new TableColumnDefinition(loc.key("Filtered sell volume, %"), TableComparingType.Double, 70, true) { Visible = false, HeaderToolTip = loc.key("Filtered sell volume, %"), ShowTotal = false }
                };

                return columns;
            }
        }

        /// <summary>
        /// Returns the raw value and the display text as a pair. The comparing type declared for
        /// each column applies to the raw value. The display text is null, empty or a formatted
        /// string, depending on the column and the symbol. An index outside 0 to 21 matches no case
        /// and yields (null, null).
        /// </summary>
        public override (object value, string formatted) GetCellValue(int columnIndex, bool RequireFormattedValue = true, bool showUnit = true)
        {
            PriceStatisticInfo info = (PriceStatisticInfo)this.DataObject;
            // Read by every case except the price column, so it must be present whenever those
            // columns are requested.
            VolumeAnalysisItem volumeAnalysisItem = info.VolumeAnalysisItem;

            string value = null;
            object valueObject = null;

            // This is false when symbol is null, so without a symbol nothing is blanked. It is
            // true only for a known symbol whose VolumeType differs from SymbolVolumeType.Base.
            bool notVolumeType = symbol is not null && symbol.VolumeType != SymbolVolumeType.Base;

            switch (columnIndex)
            {
                // With a null symbol the ?. leaves value null, and the fallback after the switch
                // shows the raw price's ToString instead.
                case 0:
                    {
                        valueObject = info.Price;
                        value = symbol?.FormatPrice(info.Price);
                        break;
                    }
                // Trade counts get no formatter. Value stays null unless blanked, so the fallback
                // prints the number as-is, for example a count of 42 becomes "42".
                case 1:
                    {
                        valueObject = volumeAnalysisItem.Trades;
                        if (notVolumeType)
                            value = string.Empty;
                        break;
                    }
                case 2:
                    {
                        valueObject = volumeAnalysisItem.BuyTrades;
                        if (notVolumeType)
                            value = string.Empty;
                        break;
                    }
                case 3:
                    {
                        valueObject = volumeAnalysisItem.SellTrades;
                        if (notVolumeType)
                            value = string.Empty;
                        break;
                    }
                // Total, buy, sell volume and delta are always formatted and never blanked,
                // whatever the volume type.
                case 4:
                    {
                        valueObject = volumeAnalysisItem.Volume;
                        value = symbol?.FormatQuantity(volumeAnalysisItem.Volume);
                        break;
                    }
                case 5:
                    {
                        valueObject = volumeAnalysisItem.BuyVolume;
                        value = symbol?.FormatQuantity(volumeAnalysisItem.BuyVolume);
                        break;
                    }
                // Percent columns go through FormatPercent, which does not use the symbol, so they
                // show text even when symbol is null.
                case 6:
                    {
                        valueObject = volumeAnalysisItem.BuyVolumePercent;
                        value = FormatPercent(volumeAnalysisItem.BuyVolumePercent);
                        break;
                    }
                case 7:
                    {
                        valueObject = volumeAnalysisItem.SellVolume;
                        value = symbol?.FormatQuantity(volumeAnalysisItem.SellVolume);
                        break;
                    }
                case 8:
                    {
                        valueObject = volumeAnalysisItem.SellVolumePercent;
                        value = FormatPercent(volumeAnalysisItem.SellVolumePercent);
                        break;
                    }
                case 9:
                    {
                        // Delta goes through FormatQuantity like the other volumes, so a negative
                        // delta keeps whatever sign formatting the symbol applies.
                        valueObject = volumeAnalysisItem.Delta;
                        value = symbol?.FormatQuantity(volumeAnalysisItem.Delta);
                        break;
                    }
                case 10:
                    {
                        valueObject = volumeAnalysisItem.DeltaPercent;
                        value = FormatPercent(volumeAnalysisItem.DeltaPercent);
                        break;
                    }
                // From here to the last case, the formatted text is computed first and then
                // replaced with an empty string when notVolumeType is true. The raw value is still
                // returned, so only the display goes blank.
                case 11:
                    {
                        valueObject = volumeAnalysisItem.AverageSize;
                        value = symbol?.FormatQuantity(volumeAnalysisItem.AverageSize);
                        if (notVolumeType)
                            value = string.Empty;
                        break;
                    }
                case 12:
                    {
                        valueObject = volumeAnalysisItem.AverageBuySize;
                        value = symbol?.FormatQuantity(volumeAnalysisItem.AverageBuySize);
                        if (notVolumeType)
                            value = string.Empty;
                        break;
                    }
                case 13:
                    {
                        valueObject = volumeAnalysisItem.AverageSellSize;
                        value = symbol?.FormatQuantity(volumeAnalysisItem.AverageSellSize);
                        if (notVolumeType)
                            value = string.Empty;
                        break;
                    }
                case 14:
                    {
                        valueObject = volumeAnalysisItem.MaxOneTradeVolume;
                        value = symbol?.FormatQuantity(volumeAnalysisItem.MaxOneTradeVolume);
                        if (notVolumeType)
                            value = string.Empty;
                        break;
                    }
                case 15:
                    {
                        // Unlike the buy, sell and delta percentages in cases 6, 8 and 10, this
                        // percentage and the filtered percentages below are also blanked for
                        // non-Base volume types.
                        valueObject = volumeAnalysisItem.MaxOneTradeVolumePercent;
                        value = FormatPercent(volumeAnalysisItem.MaxOneTradeVolumePercent);
                        if (notVolumeType)
                            value = string.Empty;
                        break;
                    }
                case 16:
                    {
                        // The filtered columns come from the FilteredTotal, FilteredBuy and
                        // FilteredSell members of the same VolumeAnalysisItem as the unfiltered
                        // ones, and follow the same pairing of absolute volume then percentage.
                        valueObject = volumeAnalysisItem.FilteredTotalVolume;
                        value = symbol?.FormatQuantity(volumeAnalysisItem.FilteredTotalVolume);
                        if (notVolumeType)
                            value = string.Empty;
                        break;
                    }
                case 17:
                    {
                        valueObject = volumeAnalysisItem.FilteredTotalVolumePercent;
                        value = FormatPercent(volumeAnalysisItem.FilteredTotalVolumePercent);
                        if (notVolumeType)
                            value = string.Empty;
                        break;
                    }
                case 18:
                    {
                        valueObject = volumeAnalysisItem.FilteredBuyVolume;
                        value = symbol?.FormatQuantity(volumeAnalysisItem.FilteredBuyVolume);
                        if (notVolumeType)
                            value = string.Empty;
                        break;
                    }
                case 19:
                    {
                        valueObject = volumeAnalysisItem.FilteredBuyVolumePercent;
                        value = FormatPercent(volumeAnalysisItem.FilteredBuyVolumePercent);
                        if (notVolumeType)
                            value = string.Empty;
                        break;
                    }
                case 20:
                    {
                        valueObject = volumeAnalysisItem.FilteredSellVolume;
                        value = symbol?.FormatQuantity(volumeAnalysisItem.FilteredSellVolume);
                        if (notVolumeType)
                            value = string.Empty;
                        break;
                    }
                case 21:
                    {
                        valueObject = volumeAnalysisItem.FilteredSellVolumePercent;
                        value = FormatPercent(volumeAnalysisItem.FilteredSellVolumePercent);
                        if (notVolumeType)
                            value = string.Empty;
                        break;
                    }
            }
            // An empty string is not null, so cells blanked above stay blank and are not refilled
            // from the raw value. The fallback only fills cells left null, such as trade counts or
            // any column with a null symbol. When RequireFormattedValue is false, a null value is
            // returned unchanged. Most cases still compute their text, because the switch does not
            // check that flag.
            if (RequireFormattedValue && value == null && valueObject != null)
                value = valueObject.ToString();

            return new(valueObject, value);
        }

        /// <summary>
        /// Rounds to two decimals with Math.Round's default midpoint handling, which rounds to
        /// even. It then uses double.ToString with the current culture, so 33.3333 becomes "33.33"
        /// and the decimal separator follows the culture. No percent sign is added, and the input's
        /// scale is passed through unchanged.
        /// </summary>
        private string FormatPercent(double percentValue)
        {
            return Math.Round(percentValue, 2).ToString();
        }
    }
}
