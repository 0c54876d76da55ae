/*
 * Supplies a positions-table row that adds nine columns: product code, realized and total MTM, and
 * buy and sell quantity, average price and value. Each is read from the position's AdditionalInfo
 * by a fixed key. ColumnsDefinition builds the column list as the base columns followed by these
 * nine, and GetCellValue answers by column index, so cases 31 to 39 must stay in the same order as
 * the appended definitions. Index 9 is also overridden, and every other index falls through to the
 * base row. Each handled cell returns the raw value together with text formatted by the symbol or
 * the account currency.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace OrdersPanel.Positions.ObroVan
{
    internal class SymphonyPositionTableItem : PositionTableItem
    {
        /// <summary>
        /// Key looked up in AdditionalInfo for the product code cell; the panel's breakeven action
        /// reads the same literal.
        /// </summary>
        internal const string PRODUCT_CODE_NAME = "Product code";
        /// <summary>
        /// Same text as the AdditionalInfo key the panel reads, written there as a literal, to
        /// build its Convert submenu from a comma-separated list.
        /// </summary>
        internal const string SETTING_NAME_CONVERT_TO_POSSIBLE_VALUES = "Convert to possible values";
        internal const string PRODUCT_CODE_NORMAL = "NRML";
        internal const string PRODUCT_CODE_MIS = "MIS";
        internal const string PRODUCT_CODE_CNC = "CNC";
        internal const string NSE_CM = "NSECM";

        /// <summary>
        /// Static definitions shared by every row and appended after the base columns; their order
        /// fixes indices 31 through 39 in GetCellValue. Product code is the only groupable column,
        /// and the two MTM columns request a total.
        /// </summary>
        private static readonly List<TableColumnDefinition> columnsDefinition =
        [
            new TableColumnDefinition(loc.key("Product code"), TableComparingType.Text, 70) { AllowGrouping = true, HeaderToolTip = loc.key("When placing an order, you need to select a product code. These product codes identify the category of the order. For example, you can place the below mentioned product code, CNC – For trading Equity in delivery MIS – For trading Equity & F&O in intraday NRML – For trading F&O, Currency and Commodities for overnight position. Since these positions are not intraday positions, the margin requirements for these will be as per the overnight margins. Also, they will not be squared off by our system at the end of the trading session.") },
            new TableColumnDefinition(loc.key("Realized MTM"), TableComparingType.Numeral, 70) { HeaderToolTip = loc.key("It's realized profit or loss which has been booked by client"), ShowTotal = true },
            new TableColumnDefinition(loc.key("MTM"), TableComparingType.Numeral, 70) { HeaderToolTip = loc.key("It's profit or loss of position"), ShowTotal = true },
            new TableColumnDefinition(loc.key("Buy Quantity"), TableComparingType.Numeral, 70) { HeaderToolTip = loc.key("Total bought quantity") },
            new TableColumnDefinition(loc.key("Buy Average Price"), TableComparingType.Numeral, 70) { HeaderToolTip = loc.key("Average buy price of position") },
            new TableColumnDefinition(loc.key("Buy Value"), TableComparingType.Numeral, 70) { HeaderToolTip = loc.key("Total buy value of position in rupees") },
            new TableColumnDefinition(loc.key("Sell Quantity"), TableComparingType.Numeral, 70) { HeaderToolTip = loc.key("Total sold quantity") },
            new TableColumnDefinition(loc.key("Sell AveragePrice"), TableComparingType.Numeral, 70) { HeaderToolTip = loc.key("Average sell price of position") },
            new TableColumnDefinition(loc.key("Sell Value"), TableComparingType.Numeral, 70) { HeaderToolTip = loc.key("Total sell value of position in rupees") }
        ];

        /// <summary>
        /// Builds a fresh list on each get: base columns first, then the nine extra definitions, so
        /// the extras start right after the last base column.
        /// </summary>
        public override List<TableColumnDefinition> ColumnsDefinition
        {
            get
            {
                var list = new List<TableColumnDefinition>();
                list.AddRange(base.ColumnsDefinition);
                // Hides base columns 14 and 15 by position. The base list must hold at least 16
                // entries or indexing throws ArgumentOutOfRangeException, and a reordered base
                // list would hide different columns.
                list[14].Hidden = true;
                list[15].Hidden = true;
                list.AddRange(columnsDefinition);
                return list;
            }
        }

        /// <summary>
        /// Parameterless constructor used by the panel's AssociatedTableItem, where no position is
        /// attached.
        /// </summary>
        public SymphonyPositionTableItem()
        {
        }

        public SymphonyPositionTableItem(Position position, string timeFormat)
            : base(position, timeFormat)
        {
        }

        /// <summary>
        /// Maps a column index to a (value, text) pair. Handled indices build both here and any
        /// other index is delegated to the base row. When formatted text is requested and a case
        /// left text null, the value's ToString fills it in.
        /// </summary>
        public override (object, string) GetCellValue(int columnIndex, bool RequireFormattedValue = true, bool showUnit = true)
        {
            // Every handled case expects DataObject to be a Position: any other type throws
            // InvalidCastException here, and a null passes the cast but fails on the first member
            // access.
            Position dataObject = (Position)DataObject;
            AdditionalInfoItem additionalInfo = null;
            string text;
            object obj;

            switch (columnIndex)
            {
                case 9:
                    {
                        // Column 9 defaults to the symbol's last price and switches to
                        // LastTradedPrice only for a ClosedPosition.
                        double num = dataObject.Symbol.Last;

                        if (dataObject is ClosedPosition closedPosition)
                        {
                            num = closedPosition.LastTradedPrice;
                        }

                        obj = num;
                        text = dataObject.Symbol.FormatPrice(num);
                        break;
                    }

                case 31:
                    {
                        // A null AdditionalInfo and a missing key both come out as false through
                        // the null-coalescing fallback.
                        var ok = dataObject.AdditionalInfo?.TryGetItem(PRODUCT_CODE_NAME, out additionalInfo) ?? false;
                        if (ok)
                        {
                            obj = additionalInfo.Value;
                            // The as cast gives null for a non-string value; the check after the
                            // switch then fills text from obj.ToString() when formatted text is
                            // required.
                            text = additionalInfo.Value as string;
                        }
                        else
                        {
                            // Unlike the other added columns, a missing product code displays N/A
                            // rather than a blank, while the value still falls back to 0.
                            text = "N/A";
                            obj = 0;
                        }

                        break;
                    }

                case 32:
                    {
                        // Comparing with true treats a null AdditionalInfo, which yields a null
                        // result, the same as a missing key.
                        if (dataObject.AdditionalInfo?.TryGetItem("RealizedMTM", out additionalInfo) == true)
                        {
                            obj = additionalInfo.Value;
                            // The stored value is unboxed as double, so it must be a boxed double;
                            // an int or string under this key throws InvalidCastException. The
                            // same rule holds for every numeric key below.
                            text = dataObject.Account.AccountCurrency.FormatPriceWithCurrency((double)additionalInfo.Value);
                        }
                        else
                        {
                            text = string.Empty;
                            obj = 0;
                        }
                        break;
                    }
                case 33:
                    {
                        if (dataObject.AdditionalInfo?.TryGetItem("RealizedMTM", out additionalInfo) == true)
                        {
                            // Total MTM is realized MTM plus the position's gross PnL, with a
                            // missing GrossPnL counted as 0; for example, RealizedMTM 150 and
                            // GrossPnL -40 give 110. Without a RealizedMTM entry the cell stays
                            // blank even when GrossPnL exists.
                            var val = (double)additionalInfo.Value + (dataObject.GrossPnL?.Value ?? 0);
                            obj = val;
                            text = dataObject.Account.AccountCurrency.FormatPriceWithCurrency(val);
                        }
                        else
                        {
                            text = string.Empty;
                            obj = 0;
                        }
                        break;
                    }
                case 34:
                    {
                        // Quantities and average prices are formatted by the symbol, and total
                        // values in the account currency, as with the sell columns below.
                        if (dataObject.AdditionalInfo?.TryGetItem("BuyQuantity", out additionalInfo) == true)
                        {
                            obj = additionalInfo.Value;
                            text = dataObject.Symbol.FormatQuantity((double)additionalInfo.Value);
                        }
                        else
                        {
                            text = string.Empty;
                            obj = 0;
                        }
                        break;
                    }
                case 35:
                    {
                        if (dataObject.AdditionalInfo?.TryGetItem("BuyAveragePrice", out additionalInfo) == true)
                        {
                            obj = additionalInfo.Value;
                            text = dataObject.Symbol.FormatPrice((double)additionalInfo.Value);
                        }
                        else
                        {
                            text = string.Empty;
                            obj = 0;
                        }
                        break;
                    }
                case 36:
                    {
                        if (dataObject.AdditionalInfo?.TryGetItem("BuyValue", out additionalInfo) == true)
                        {
                            obj = additionalInfo.Value;
                            text = dataObject.Account.AccountCurrency.FormatPriceWithCurrency((double)additionalInfo.Value);
                        }
                        else
                        {
                            text = string.Empty;
                            obj = 0;
                        }
                        break;
                    }
                case 37:
                    {
                        // Sell columns mirror the buy ones, each with its own key and the same
                        // empty-text, zero-value fallback.
                        if (dataObject.AdditionalInfo?.TryGetItem("SellQuantity", out additionalInfo) == true)
                        {
                            obj = additionalInfo.Value;
                            text = dataObject.Symbol.FormatQuantity((double)additionalInfo.Value);
                        }
                        else
                        {
                            text = string.Empty;
                            obj = 0;
                        }
                        break;
                    }
                case 38:
                    {
                        if (dataObject.AdditionalInfo?.TryGetItem("SellAveragePrice", out additionalInfo) == true)
                        {
                            obj = additionalInfo.Value;
                            text = dataObject.Symbol.FormatPrice((double)additionalInfo.Value);
                        }
                        else
                        {
                            text = string.Empty;
                            obj = 0;
                        }
                        break;
                    }
                case 39:
                    {
                        if (dataObject.AdditionalInfo?.TryGetItem("SellValue", out additionalInfo) == true)
                        {
                            obj = additionalInfo.Value;
                            text = dataObject.Account.AccountCurrency.FormatPriceWithCurrency((double)additionalInfo.Value);
                        }
                        else
                        {
                            text = string.Empty;
                            obj = 0;
                        }
                        break;
                    }
                default:
                    // Any other index goes to the base row with showUnit passed as true, whatever
                    // the caller supplied.
                    return base.GetCellValue(columnIndex, RequireFormattedValue, showUnit: true);
            }
            // Runs only for cases handled above. Text can be null here, for instance when the
            // product code value is not a string, and stays null if RequireFormattedValue is
            // false.
            if (RequireFormattedValue && text == null && obj != null)
            {
                text = obj.ToString();
            }

            return (Value: obj, DisplayText: text);
        }
    }
}
