/*
 * Turns a TimeAndSalesBusinessObject into a table row. The static list defines sixteen columns,
 * and each column's position in that list is the index GetCellValue switches on. For every cell,
 * GetCellValue returns a raw value, used for comparing by the column's type, and a display string.
 * Prices are formatted by the symbol and optionally cut. Quantities go through the formatted value
 * provider, in lots or not depending on the symbol type. Time is shown in the selected time zone.
 * A missing field yields empty text and the column's default value.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace TimeAndSalesPanel
{
    internal class TimeAndSalesTableItem : TableItem
    {
        #region Static

        public static bool AbbreviateVolumes { get; set; }

        /// <summary>
        /// Every instance returns the same shared static list.
        /// </summary>
        public override List<TableColumnDefinition> ColumnsDefinition => columnsDefinition;

        /// <summary>
        /// Reordering or inserting entries shifts the indexes and must be matched in the
        /// GetCellValue switch. Symbol is marked Hidden and most other columns start with Visible
        /// false; only Time, Last and Size have neither flag. ShowTotal is set on Time, Size, Bid
        /// size and Ask size.
        /// </summary>
        private static readonly List<TableColumnDefinition> columnsDefinition = new()
        {
            new TableColumnDefinition(loc.key("Symbol"), TableComparingType.String, 70, true) { Hidden = true },
            new TableColumnDefinition(loc.key("Time"), TableComparingType.DateTime, 70, true) { ShowTotal = true},
            new TableColumnDefinition(loc.key("Last"), TableComparingType.Number, 70, true),
            new TableColumnDefinition(loc.key("Size"), TableComparingType.Number, 70, true){ ShowTotal = true},
            new TableColumnDefinition(loc.key("Aggressor"), TableComparingType.String, 70, true){ Visible = false},
            new TableColumnDefinition(loc.key("Bid"), TableComparingType.Number, 70, true) { Visible = false},
            new TableColumnDefinition(loc.key("Bid size"), TableComparingType.Number, 70, true) { Visible = false, ShowTotal = true},
            new TableColumnDefinition(loc.key("Ask"), TableComparingType.Number, 70, true) { Visible = false},
            new TableColumnDefinition(loc.key("Ask size"), TableComparingType.Number, 70, true){ Visible = false, ShowTotal = true},
            new TableColumnDefinition(loc.key("Tick direction"), TableComparingType.String, 70, true) { Visible = false},
            new TableColumnDefinition(loc.key("Bid tick direction"), TableComparingType.String, 70, true) { Visible = false},
            new TableColumnDefinition(loc.key("Ask tick direction"), TableComparingType.String, 70, true) { Visible = false},
            new TableColumnDefinition(loc.key("Open Interest"), TableComparingType.Number, 70, true) { Visible = false},
            new TableColumnDefinition(loc.key("Buyer"), TableComparingType.String, 70, true) { Visible = false},
            new TableColumnDefinition(loc.key("Seller"), TableComparingType.String, 70, true) { Visible = false},
            new TableColumnDefinition(loc.key("Trade ID"), TableComparingType.String, 70, true) { Visible = false},
        };
        #endregion Static

        /// <summary>
        /// Starts as the base panel's TIME_FORMAT and is replaced by whatever the full constructor
        /// receives.
        /// </summary>
        public string TimeFormat = TimeAndSales.TIME_FORMAT;
        /// <summary>
        /// When null, prices are never cut.
        /// </summary>
        private readonly TimeAndSalesPanelCutPriceOptions? cutPriceOptions;
        /// <summary>
        /// When null, quantity cells get no formatted text here and fall back to the raw number's
        /// ToString at the end of GetCellValue.
        /// </summary>
        private readonly IFormattedValueProvider? formattedValueProvider;

        public TimeAndSalesTableItem() { }

        public TimeAndSalesTableItem(TimeAndSalesBusinessObject timeAndSales, string TimeFormat, TimeAndSalesPanelCutPriceOptions? cutPriceOptions, IFormattedValueProvider? formattedValueProvider)
        {
            DataObject = timeAndSales;
            this.TimeFormat = TimeFormat;
            this.cutPriceOptions = cutPriceOptions;
            this.formattedValueProvider = formattedValueProvider;
        }

        /// <summary>
        /// The cast requires DataObject to hold a TimeAndSalesBusinessObject, as the full
        /// constructor sets it. Every path ends at the shared fallback before the tuple is
        /// returned.
        /// </summary>
        public override (object?, string?) GetCellValue(int columnIndex, bool RequireFormattedValue = true, bool showUnit = true)
        {
            var timeAndSales = (TimeAndSalesBusinessObject)DataObject;
            string? formattedValue = null;
            object? cellValue = null;

            switch (columnIndex)
            {
                case 0:
                    cellValue = timeAndSales.Symbol.Name;
                    break;

                case 1:
                    // A missing time gives empty text and the default value for the column.
                    if (!timeAndSales.Time.HasValue)
                    {
                        formattedValue = String.Empty;
                        cellValue = GetDefaultValueForColumn(columnIndex);
                    }
                    else
                    {
                        // The conversion affects only the display string; cellValue keeps the
                        // stored value, so sorting does not depend on the selected time zone.
                        var time = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(timeAndSales.Time.Value);

                        cellValue = timeAndSales.Time.Value;
                        formattedValue = time.ToString(TimeFormat, Core.Instance.TimeUtils.CultureInfo);
                    }
                    break;

                case 2:
                    if (timeAndSales.Last.HasValue)
                    {
                        formattedValue = timeAndSales.Symbol?.FormatPrice(timeAndSales.Last.Value);

                        // The property pattern cuts only when options exist, CutPrice is true and
                        // CutDigitsCount is above zero. For example, CutPrice true with a count of
                        // 0 keeps the full formatted price.
                        if (cutPriceOptions is { CutPrice: true, CutDigitsCount: > 0 })
                            formattedValue = timeAndSales.Symbol?.CutPrice(formattedValue, cutPriceOptions.CutDigitsCount);

                        cellValue = timeAndSales.Last.Value;
                    }
                    else
                    {
                        formattedValue = string.Empty;
                        cellValue = GetDefaultValueForColumn(columnIndex);
                    }
                    break;

                case 3:
                    if (timeAndSales.Size.HasValue)
                    {
                        // Lot display is decided from the symbol's type. If the provider is null
                        // this yields null, and the final fallback shows Size.ToString().
                        formattedValue = formattedValueProvider?.FormatQuantity(timeAndSales.Size.Value, 
                            timeAndSales.Symbol, 
                            TradingPlatform.PresentationLayer.Plugins.Application.Instance
                            .NeedDisplayQuantityInLots(timeAndSales.Symbol.SymbolType));
                        cellValue = timeAndSales.Size.Value;
                    }
                    else
                    {
                        formattedValue = string.Empty;
                        cellValue = GetDefaultValueForColumn(columnIndex);
                    }
                    break;

                case 4:
                    if (timeAndSales.AggressorFlag.HasValue)
                    {
                        // The description goes into cellValue, not formattedValue. The string
                        // therefore serves as both the compared value and, through the final
                        // fallback, the displayed text, which fits the column's String comparing
                        // type.
                        cellValue = timeAndSales.AggressorFlag.GetDescription();
                    }
                    else
                    {
                        formattedValue = string.Empty;
                        cellValue = GetDefaultValueForColumn(columnIndex);
                    }
                    break;

                case 5:
                    if (timeAndSales.Bid.HasValue)
                    {
                        formattedValue = timeAndSales.Symbol?.FormatPrice(timeAndSales.Bid.Value);

                        if (cutPriceOptions is { CutPrice: true, CutDigitsCount: > 0 })
                            formattedValue = timeAndSales.Symbol?.CutPrice(formattedValue, cutPriceOptions.CutDigitsCount);

                        cellValue = timeAndSales.Bid.Value;
                    }
                    else
                    {
                        formattedValue = string.Empty;
                        cellValue = GetDefaultValueForColumn(columnIndex);
                    }
                    break;

                case 6:
                    if (timeAndSales.BidSize.HasValue)
                    {
                        // A NaN bid size shows as empty text, but the NaN itself stays as the cell
                        // value.
                        if (double.IsNaN(timeAndSales.BidSize.Value))
                            formattedValue = string.Empty;
                        else
                            formattedValue = formattedValueProvider?.FormatQuantity(timeAndSales.BidSize.Value, 
                                timeAndSales.Symbol, 
                                TradingPlatform.PresentationLayer.Plugins.Application.Instance
                                .NeedDisplayQuantityInLots(timeAndSales.Symbol.SymbolType));

                        cellValue = timeAndSales.BidSize.Value;
                    }
                    else
                    {
                        formattedValue = string.Empty;
                        cellValue = GetDefaultValueForColumn(columnIndex);
                    }
                    break;

                case 7:
                    if (timeAndSales.Ask.HasValue)
                    {
                        formattedValue = timeAndSales.Symbol?.FormatPrice(timeAndSales.Ask.Value);

                        if (cutPriceOptions is { CutPrice: true, CutDigitsCount: > 0 })
                            formattedValue = timeAndSales.Symbol?.CutPrice(formattedValue, cutPriceOptions.CutDigitsCount);

                        cellValue = timeAndSales.Ask.Value;
                    }
                    else
                    {
                        formattedValue = string.Empty;
                        cellValue = GetDefaultValueForColumn(columnIndex);
                    }
                    break;

                case 8:
                    if (timeAndSales.AskSize.HasValue)
                    {
                        // NaN is handled as in the bid size column: the text is empty and the raw
                        // value is kept.
                        if (double.IsNaN(timeAndSales.AskSize.Value))
                            formattedValue = string.Empty;
                        else
                            formattedValue = formattedValueProvider?.FormatQuantity(timeAndSales.AskSize.Value, 
                                timeAndSales.Symbol, 
                                TradingPlatform.PresentationLayer.Plugins.Application.Instance
                                .NeedDisplayQuantityInLots(timeAndSales.Symbol.SymbolType));

                        cellValue = timeAndSales.AskSize.Value;
                    }
                    else
                    {
                        formattedValue = string.Empty;
                        cellValue = GetDefaultValueForColumn(columnIndex);
                    }
                    break;

                case 9:
                    // Unlike most columns, a missing tick direction sets neither value. The result
                    // is (null, null), because the fallback requires a non-null cellValue.
                    if (timeAndSales.TickDirection.HasValue)
                    {
                        formattedValue = timeAndSales.TickDirection.GetDescription();
                        cellValue = timeAndSales.TickDirection.Value;
                    }
                    break;

                case 10:
                    if (timeAndSales.BidTickDirection.HasValue)
                    {
                        formattedValue = timeAndSales.BidTickDirection.GetDescription();
                        cellValue = timeAndSales.BidTickDirection.Value;
                    }
                    break;

                case 11:
                    if (timeAndSales.AskTickDirection.HasValue)
                    {
                        formattedValue = timeAndSales.AskTickDirection.GetDescription();
                        cellValue = timeAndSales.AskTickDirection.Value;
                    }
                    break;

                case 12:
                    if (timeAndSales.OpenInterest.HasValue)
                    {
                        // Open interest is formatted as a quantity with the same lot rule as Size.
                        formattedValue = formattedValueProvider?.FormatQuantity(timeAndSales.OpenInterest.Value, 
                            timeAndSales.Symbol, 
                            TradingPlatform.PresentationLayer.Plugins.Application.Instance
                            .NeedDisplayQuantityInLots(timeAndSales.Symbol.SymbolType));
                        cellValue = timeAndSales.OpenInterest.Value;
                    }
                    else
                    {
                        formattedValue = string.Empty;
                        cellValue = GetDefaultValueForColumn(columnIndex);
                    }
                    break;

                // Buyer, Seller and TradeID are raw strings; rows built from quotes or ticks leave
                // them null and return (null, null).
                case 13:
                    cellValue = timeAndSales.Buyer;
                    break;

                case 14:
                    cellValue = timeAndSales.Seller;
                    break;

                case 15:
                    cellValue = timeAndSales.TradeID;
                    break;
            }

            // The fallback fills the text only when the caller asked for it and no branch set any.
            // An empty string is not null, so missing fields keep their empty text.
            if (RequireFormattedValue && formattedValue == null && cellValue != null)
                formattedValue = cellValue.ToString();

            return (cellValue, formattedValue);
        }
    }
}
