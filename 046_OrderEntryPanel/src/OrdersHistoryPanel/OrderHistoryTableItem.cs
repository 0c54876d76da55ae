/*
 * Supplies one row of an order-history table: each item wraps a single OrderHistory record and
 * turns it, column by column, into a raw value for sorting and grouping plus display text. A
 * single static list of column definitions, shared by every row, fixes the column set, and a
 * column's position in that list is the index GetCellValue switches on. GetCellValue reads the
 * record from DataObject, fills in the raw value and, for many columns, custom text; any text
 * still missing falls back to the raw value's ToString. CurrentSymbol and CurrentAccount expose
 * the record's symbol and account read-only.
 */
namespace OrdersHistoryPanel
{
    using System;
    using System.Collections.Generic;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Renderers.Table;

    /// <summary>
    /// Represents the order history table item.
    /// </summary>
    /// <seealso cref="TableItem" />
    internal class OrderHistoryTableItem : TableItem
    {
        /// <summary>
        /// Used as the case label for the "Time" column in GetCellValue, so it must stay equal to
        /// that definition's position in the list (26, the 27th entry).
        /// </summary>
        internal const int TIME_COLUMN_INDEX = 26;

        /// <summary>
        /// Gets or sets the time format.
        /// </summary>
        /// <value>
        /// The time format.
        /// </value>
        public string TimeFormat { get; set; }

        /// <summary>
        /// Static, so every row shares one set of definitions. The list position is the column
        /// index GetCellValue receives, while MenuIndex only orders entries in the column menu; for
        /// example "Exchange" sits at position 19 but has MenuIndex 350, so it is listed between
        /// "Description" (300) and "Symbol type" (400). A new column must be appended here and
        /// given a matching case in GetCellValue, or its cells stay empty.
        /// </summary>
        private static List<TableColumnDefinition> columnsDefinition = new List<TableColumnDefinition>()
        {
            new TableColumnDefinition(loc.key("Account"), TableComparingType.String, 70) { AllowGrouping = true, HeaderToolTip = loc.key("Account name"), MenuIndex = 100},
            new TableColumnDefinition(loc.key("Symbol"), TableComparingType.String, 70) { AllowGrouping = true, HeaderToolTip = loc.key("Symbol name"), MenuIndex = 200},
            new TableColumnDefinition(loc.key("Description"), TableComparingType.String, 70) { Visible = false, AllowGrouping = true, HeaderToolTip = loc.key("The description of the symbol"), MenuIndex = 300 },
            new TableColumnDefinition(loc.key("Symbol type"), TableComparingType.String, 70) { Visible = false, AllowGrouping = true, HeaderToolTip = loc.key("Symbol’s asset class"), MenuIndex = 400},
            new TableColumnDefinition(loc.key("Expiration date"), TableComparingType.DateTime, 70) { Visible = false, AllowGrouping = true, HeaderToolTip = loc.key("Expiration date of derivative symbol"), MenuIndex = 500},
            new TableColumnDefinition(loc.key("Strike price"), TableComparingType.Double, 70) { Visible = false, HeaderToolTip = loc.key("Option’s strike price"), MenuIndex = 600},
            new TableColumnDefinition(loc.key("Side"), TableComparingType.String, 70) { AllowGrouping = true, HeaderToolTip = loc.key("The direction of the order"), MenuIndex = 700},
            new TableColumnDefinition(loc.key("Order type"), TableComparingType.String, 70) { AllowGrouping = true, HeaderToolTip = loc.key("The type of the order"), MenuIndex = 800},
            new TableColumnDefinition(loc.key("Quantity"), TableComparingType.Double, 70) { HeaderToolTip = loc.key("Order’s quantity"), MenuIndex = 900},
            new TableColumnDefinition(loc.key("Price"), TableComparingType.Double, 70) { HeaderToolTip = loc.key("Order’s price"), MenuIndex = 1000},
            new TableColumnDefinition(loc.key("Trigger price"), TableComparingType.Double, 70) { HeaderToolTip = loc.key("Trigger price of the order, applicable for stop, stop-limit... orders"), MenuIndex = 1100},
            new TableColumnDefinition(loc.key("TIF"), TableComparingType.String, 70) { AllowGrouping = true, HeaderToolTip = loc.key("Time in force of the order"), MenuIndex = 1200},
            new TableColumnDefinition(loc.key("Status"), TableComparingType.String, 70) { AllowGrouping = true, HeaderToolTip = loc.key("The status of the order"), MenuIndex = 1300},
            new TableColumnDefinition(loc.key("Date/Time"), TableComparingType.DateTime, 70) { Visible = false, HeaderToolTip = loc.key("The date/time when order was placed"), MenuIndex = 1400},
            new TableColumnDefinition(loc.key("Order ID"), TableComparingType.String, 70) { Visible = false, HeaderToolTip = loc.key("The ID of the order"), MenuIndex = 1500},
            new TableColumnDefinition(loc.key("Order group ID"), TableComparingType.String, 70) { Visible = false, AllowGrouping = true, HeaderToolTip = loc.key("The ID of group combined orders, applicable in OCO"), MenuIndex = 1600},
            new TableColumnDefinition(loc.key("Connection name"), TableComparingType.String, 70) { AllowGrouping = true, HeaderToolTip = loc.key("The name of connection"), MenuIndex = 1700},
            new TableColumnDefinition(loc.key("Original status"), TableComparingType.String, 70) { Visible = false, AllowGrouping = true, HeaderToolTip = loc.key("Original order status from vendor"), MenuIndex = 1800},
            new TableColumnDefinition(loc.key("Additional parameters"), TableComparingType.String, 70) { AllowGrouping = false, HeaderToolTip = loc.key("Additional parameters"), MenuIndex = 1900},
            new TableColumnDefinition(loc.key("Exchange"), TableComparingType.String, 70) { AllowGrouping = true, Visible = false, HeaderToolTip = loc.key("Exchange name"), MenuIndex = 350 },
            new TableColumnDefinition(loc.key("Comment"), TableComparingType.String, 70) { AllowGrouping = false, HeaderToolTip = loc.key("Order's comment"), MenuIndex = 2500},
            new TableColumnDefinition(loc.key("Average fill price"), TableComparingType.Double, 70) {HeaderToolTip = loc.key("Average fill price"), MenuIndex = 2600},
            new TableColumnDefinition(loc.key("Order value"), TableComparingType.Double, 70) {Visible = false, HeaderToolTip = loc.key("Intrinsic value of the order"), MenuIndex = 950},
            new TableColumnDefinition(loc.key("Qty. filled"), TableComparingType.Double, 70) { Visible = false, HeaderToolTip = loc.key("Filled quantity of the order"), MenuIndex = 910},
            new TableColumnDefinition(loc.key("Qty. remaining"), TableComparingType.Double, 70) { Visible = false, HeaderToolTip = loc.key("Remaining quantity of the order"), MenuIndex = 920},
            new TableColumnDefinition(loc.key("Date"), TableComparingType.DateTime, 70) { Visible = false, HeaderToolTip = loc.key("The date when order was placed"), MenuIndex = 1401},
            new TableColumnDefinition(loc.key("Time"), TableComparingType.DateTime, 70) { Visible = false, HeaderToolTip = loc.key("The time when order was placed"), MenuIndex = 1402},
            new TableColumnDefinition(loc.key("Underlier"), TableComparingType.String, 70) { Visible = false, AllowGrouping = true, HeaderToolTip = loc.key("Underlier name"), MenuIndex = 201},
        };

        /// <summary>
        /// Initializes a new instance of the <see cref="OrderHistoryTableItem"/> class.
        /// </summary>
        public OrderHistoryTableItem()
        {

        }

        /// <summary>
        /// Initializes a new instance of the <see cref="OrderHistoryTableItem"/> class.
        /// </summary>
        /// <param name="orderHistory">The order history.</param>
        /// <param name="timeFormat">Time format for "Time" column</param>
        public OrderHistoryTableItem(OrderHistory orderHistory, string timeFormat)
        {
            // GetCellValue and both Current* properties cast DataObject back to OrderHistory, so
            // it must hold one.
            this.DataObject = orderHistory;
            // Read only by the "Time" column, where it is passed straight to DateTime.ToString.
            this.TimeFormat = timeFormat;
        }

        /// <summary>
        /// Gets the columns definition.
        /// </summary>
        /// <value>
        /// The columns definition.
        /// </value>
        public override List<TableColumnDefinition> ColumnsDefinition { get => columnsDefinition; }

        /// <summary>
        /// Gets the cell value with optional unit display
        /// </summary>
        /// <param name="columnIndex">Index of the column</param>
        /// <param name="RequireFormattedValue">Whether to return formatted value</param>
        /// <param name="showUnit">Whether to show currency unit in formatted value</param>
        /// <returns>Tuple containing both raw value and formatted string</returns>
        public override (object, string) GetCellValue(int columnIndex, bool RequireFormattedValue = true, bool showUnit = true)
        {
            // The parameterless constructor leaves DataObject unset, so this cast and the member
            // accesses below need the other constructor, or DataObject set afterwards.
            OrderHistory orderHistory = (OrderHistory)this.DataObject;
            string formattedValue = null;
            object rawValue = null;

            // An index with no case leaves both values null, so the row returns (null, null).
            switch (columnIndex)
            {
                case 0:
                    rawValue = orderHistory.Account;
                    // With the privacy option on, the name passes through ProcessAccountName for
                    // display, while the raw value stays the Account object for sorting and
                    // grouping.
                    if (Application.Instance.PrivacySettings.HideAccountName)
                    {
                        formattedValue = Application.Instance.PrivacySettings.ProcessAccountName(orderHistory.Account.GetCurrentName());
                    }
                    else
                    {
                        formattedValue = orderHistory.Account.GetCurrentName();
                    }
                    break;
                case 1:
                    rawValue = orderHistory.Symbol.Name;
                    break;
                case 2:
                    rawValue = orderHistory.Symbol.Description;
                    break;
                case 3:
                    rawValue = orderHistory.Symbol.SymbolType;
                    break;
                case 4:
                    // A default DateTime marks a symbol with no expiration; the cell then shows
                    // empty text and, through the check below, a null raw value, so the fallback
                    // at the end cannot turn it into text.
                    if (orderHistory.Symbol.ExpirationDate == default(DateTime))
                    {
                        formattedValue = string.Empty;
                    }
                    else
                    {
                        // The stored time is treated as UTC and converted to the user's selected
                        // time zone before formatting.
                        formattedValue = Core.Instance.TimeUtils.GetFormatedDateTime(Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(orderHistory.Symbol.ExpirationDate));
                    }

                    if (orderHistory.Symbol.ExpirationDate != default(DateTime))
                    {
                        rawValue = orderHistory.Symbol.ExpirationDate;
                    }
                    break;
                case 5:
                    // The strike is blanked only when the symbol is not an option and the strike
                    // is 0; an option with strike 0 gets no text here, so the fallback shows "0".
                    if (orderHistory.Symbol.SymbolType != SymbolType.Options && orderHistory.Symbol.StrikePrice == 0)
                    {
                        formattedValue = string.Empty;
                    }

                    rawValue = orderHistory.Symbol.StrikePrice;
                    break;
                case 6:
                    rawValue = orderHistory.Side;
                    break;
                case 7:
                    rawValue = orderHistory.OrderTypeId;
                    // Formatting takes the whole record rather than just the type id, while the
                    // raw value stays the id.
                    formattedValue = OrderType.Format(orderHistory);
                    break;
                case 8:
                    // Sells are stored as negative quantities, so a sell of 5 gives raw -5 and
                    // buys and sells sort apart. Column 23 (filled) and column 24 (remaining)
                    // apply the same sign rule.
                    double orderQuantityValue = orderHistory.Side == Side.Buy ? orderHistory.TotalQuantity : -orderHistory.TotalQuantity;
                    rawValue = orderQuantityValue;
                    // A zero quantity shows as empty text, but the raw value stays 0.
                    if (orderQuantityValue == 0)
                    {
                        formattedValue = string.Empty;
                    }
                    else
                    {
                        // Whether quantity is shown in lots depends on the symbol type, as decided
                        // by the application.
                        formattedValue = orderHistory.Symbol.FormatQuantity(orderQuantityValue, Application.Instance.NeedDisplayQuantityInLots(orderHistory.Symbol.SymbolType), false);
                    }
                    break;
                case 9:
                    // A NaN or default price shows as empty text, but the raw value is kept, so
                    // such rows still sort as numbers.
                    if (orderHistory.Price.IsNanOrDefault())
                    {
                        formattedValue = string.Empty;
                    }
                    else
                    {
                        formattedValue = orderHistory.Symbol.FormatPrice(orderHistory.Price);
                    }
                    rawValue = orderHistory.Price;
                    break;
                case 10:
                    if (orderHistory.TriggerPrice.IsNanOrDefault())
                    {
                        formattedValue = string.Empty;
                    }
                    else
                    {
                        formattedValue = orderHistory.Symbol.FormatPrice(orderHistory.TriggerPrice);
                    }
                    rawValue = orderHistory.TriggerPrice;
                    break;
                case 11:
                    // The expiration time is passed along so that time-in-force values that need a
                    // date can show it.
                    formattedValue = orderHistory.TimeInForce.Format(orderHistory.ExpirationTime);
                    rawValue = orderHistory.TimeInForce;
                    break;
                case 12:
                    rawValue = orderHistory.Status;
                    // Shows the status's description text, while the raw value stays the enum for
                    // sorting and grouping.
                    formattedValue = orderHistory.Status.GetDescription();
                    break;
                case 13:
                    // Columns 13, 25 and 26 all derive from LastUpdateTime: 13 shows full date and
                    // time, 25 the date, 26 the time in TimeFormat. Each keeps the DateTime as raw
                    // value, so all three sort by time, not text.
                    if (orderHistory.LastUpdateTime == default(DateTime))
                    {
                        formattedValue = string.Empty;
                    }
                    else
                    {
                        formattedValue = Core.Instance.TimeUtils.GetFormatedDateTime(Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(orderHistory.LastUpdateTime));
                    }

                    if (orderHistory.LastUpdateTime != default(DateTime))
                    {
                        rawValue = orderHistory.LastUpdateTime;
                    }
                    break;
                case 14:
                    rawValue = orderHistory.Id;
                    break;
                case 15:
                    rawValue = orderHistory.GroupId;
                    break;
                case 16:
                    // Looks the connection up by the record's ConnectionId in the core connection
                    // collection and shows its name.
                    rawValue = Core.Instance.Connections[orderHistory.ConnectionId].Name;
                    break;
                case 17:
                    rawValue = orderHistory.OriginalStatus;
                    break;
                case 18:
                    // When AdditionalInfo is null the raw value is null, so the cell stays without
                    // text even after the fallback.
                    rawValue = orderHistory.AdditionalInfo?.ToString();
                    break;
                case 19:
                    // A missing symbol or exchange yields an empty string instead of null.
                    rawValue = orderHistory.Symbol?.Exchange?.ExchangeName ?? string.Empty;
                    break;
                case 20:
                    rawValue = orderHistory.Comment;
                    break;
                case 21:
                    rawValue = orderHistory.AverageFillPrice;
                    // Uses maximum price precision, since an average of several fills can carry
                    // more decimals than the symbol's tick; a null symbol gives empty text.
                    formattedValue = orderHistory.Symbol?.FormatPriceWithMaxPrecision(orderHistory.AverageFillPrice) ?? string.Empty;
                    break;
                case 22:
                    if (orderHistory.Symbol != null)
                    {
                        // Order value comes from the symbol's own calculation, using the side, the
                        // execution price the record reports and the unsigned total quantity.
                        double orderValue = orderHistory.Symbol.CalculateValue(
                            orderHistory.Side,
                            orderHistory.GetExecutionPrice(),
                            orderHistory.TotalQuantity);
                        // showUnit decides whether the currency unit appears in the text; without
                        // a quoting currency the text is "N/A" while the raw value is still the
                        // number.
                        formattedValue = orderHistory.Symbol.QuotingCurrency?.FormatPriceWithCurrency(orderValue, showUnit) ?? "N/A";
                        rawValue = orderValue;
                    }
                    else
                    {
                        // Without a symbol the raw value is NaN rather than null, so the column's
                        // Double comparison still receives a number.
                        formattedValue = "N/A";
                        rawValue = double.NaN;
                    }
                    break;
                case 23:
                    double filledQuantity = orderHistory.Side == Side.Buy ? orderHistory.FilledQuantity : -orderHistory.FilledQuantity;
                    rawValue = filledQuantity;
                    formattedValue = orderHistory.Symbol.FormatQuantity(filledQuantity, Application.Instance.NeedDisplayQuantityInLots(orderHistory.Symbol.SymbolType), false);
                    break;
                case 24:
                    double remainingQuantity = orderHistory.Side == Side.Buy ? orderHistory.RemainingQuantity : -orderHistory.RemainingQuantity;
                    rawValue = remainingQuantity;
                    formattedValue = orderHistory.Symbol.FormatQuantity(remainingQuantity, Application.Instance.NeedDisplayQuantityInLots(orderHistory.Symbol.SymbolType), false);
                    break;
                case 25:
                    if (orderHistory.LastUpdateTime == default(DateTime))
                    {
                        formattedValue = string.Empty;
                    }
                    else
                    {
                        formattedValue = Core.Instance.TimeUtils.GetFormatedDate(Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(orderHistory.LastUpdateTime));
                    }

                    if (orderHistory.LastUpdateTime != default(DateTime))
                    {
                        rawValue = orderHistory.LastUpdateTime;
                    }
                    break;
                case TIME_COLUMN_INDEX:
                    if (orderHistory.LastUpdateTime == default(DateTime))
                    {
                        formattedValue = string.Empty;
                    }
                    else
                    {
                        var convertedTime = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(orderHistory.LastUpdateTime);
                        // Formats with the time utilities' culture, so names and separators inside
                        // TimeFormat follow that culture rather than the thread's.
                        formattedValue = convertedTime.ToString(this.TimeFormat, Core.Instance.TimeUtils.CultureInfo);
                    }

                    if (orderHistory.LastUpdateTime != default(DateTime))
                    {
                        rawValue = orderHistory.LastUpdateTime;
                    }
                    break;
                case 27:
                    rawValue = orderHistory.Symbol.Root;
                    // A null or empty root shows as empty text; a null root also leaves the raw
                    // value null.
                    formattedValue = string.IsNullOrEmpty(orderHistory.Symbol.Root) ? string.Empty : orderHistory.Symbol.Root;
                    break;
            }

            // Any column that set no text gets the raw value's ToString, but only when formatted
            // output is requested; with RequireFormattedValue false such columns return null text.
            if (RequireFormattedValue && formattedValue == null && rawValue != null)
            {
                formattedValue = rawValue.ToString();
            }

            // Callers receive both parts together: the raw value for comparison and grouping, the
            // text for display.
            return (rawValue, formattedValue);

        }
        /// <summary>
        /// Gets or sets the current symbol.
        /// </summary>
        /// <value>
        /// The current symbol.
        /// </value>
        public override Symbol CurrentSymbol
        {
            // Derived on every read from the wrapped record; a missing record gives null instead
            // of an exception.
            get => ((OrderHistory)this.DataObject)?.Symbol;
            // The empty setter discards assignments, so the row's symbol can only change by
            // replacing DataObject.
            set
            {
            }
        }

        /// <summary>
        /// Gets or sets the current account.
        /// </summary>
        /// <value>
        /// The current account.
        /// </value>
        public override Account CurrentAccount
        {
            // Like CurrentSymbol, read from the record each time, with the empty setter below
            // discarding assignments.
            get => ((OrderHistory)this.DataObject)?.Account;
            set
            {
            }
        }
    }
}
