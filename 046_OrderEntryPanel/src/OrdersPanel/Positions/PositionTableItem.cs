/*
 * Wraps one Position as a row of the positions table and turns each column index into a pair of
 * raw value and display text. The constructor subscribes to the position's Updated event. For open
 * positions it also subscribes to the symbol's last, quote and day-bar events and to the core
 * order added/removed events. Every one of these handlers only calls the inherited OnUpdate.
 * Dispose removes the handlers and clears DataObject, after which the row can no longer produce
 * cell values. GetCellValue reads live state from the position, its symbol and the core order list
 * on every call instead of caching anything.
 */
namespace OrdersPanel.Positions
{
    using System;
    using System.Collections.Generic;
    using System.Linq;

    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Renderers.Table;

    public partial class PositionTableItem : TableItem
    {
        /// <summary>
        /// These constants must equal the position of the matching entry in columnsDefinition. For
        /// example, "Time" is the 30th entry, so index 29. Inserting a definition earlier in the
        /// list shifts every later index, so these constants and the GetCellValue cases would have
        /// to move with it.
        /// </summary>
        public const int TIME_COLUMN_INDEX = 29;
        public const int CLOSE_COLUMN_INDEX = 33;
        public const int FLATTEN_COLUMN_INDEX = 34;
        public const int CANCEL_BUY_COLUMN_INDEX = 35;
        public const int CANCEL_SELL_COLUMN_INDEX = 36;
        public const int CANCEL_ALL_COLUMN_INDEX = 37;

        /// <summary>
        /// One static list is shared by every row. A column's index in GetCellValue is its position
        /// in this list, not its MenuIndex. MenuIndex is a separate ordering: "Exchange" has 350
        /// and sits between Description and Symbol type by that value, but it is list index 22.
        /// "State" sets no MenuIndex. New columns are appended at the end and need a matching case
        /// in GetCellValue.
        /// </summary>
        private static readonly List<TableColumnDefinition> columnsDefinition = new List<TableColumnDefinition>
        {
            new TableColumnDefinition(loc.key("Account"), TableComparingType.Alphabetical, 70) { AllowGrouping = true, HeaderToolTip = loc.key("Account name"), MenuIndex = 100, },
            new TableColumnDefinition(loc.key("Symbol"), TableComparingType.Alphabetical, 70) { AllowGrouping = true, HeaderToolTip = loc.key("Symbol name"), MenuIndex = 200, },
            new TableColumnDefinition(loc.key("Description"), TableComparingType.Alphabetical, 70) { Visible = false, AllowGrouping = true, HeaderToolTip = loc.key("The description of the symbol"), MenuIndex = 300, },
            new TableColumnDefinition(loc.key("Symbol type"), TableComparingType.Alphabetical, 70) { Visible = false, AllowGrouping = true, HeaderToolTip = loc.key("Symbol’s asset class"), MenuIndex = 400, },
            new TableColumnDefinition(loc.key("Expiration date"), TableComparingType.Date, 70) { Visible = false, AllowGrouping = true, HeaderToolTip = loc.key("Expiration date of derivative symbol"), MenuIndex = 500, },
            new TableColumnDefinition(loc.key("Strike price"), TableComparingType.Numeric, 70) { Visible = false, HeaderToolTip = loc.key("Option’s strike price"), MenuIndex = 600, },
            new TableColumnDefinition(loc.key("Side"), TableComparingType.Alphabetical, 70) { AllowGrouping = true, HeaderToolTip = loc.key("The direction of the position"), MenuIndex = 700, },
            new TableColumnDefinition(loc.key("Quantity"), TableComparingType.Numeric, 70) { HeaderToolTip = loc.key("Position’s quantity"), MenuIndex = 800, },
            new TableColumnDefinition(loc.key("Open/Average price"), TableComparingType.Numeric, 70) { HeaderToolTip = loc.key("The open/average open price of the position"), MenuIndex = 900, },
            new TableColumnDefinition(loc.key("Current/Last traded price"), TableComparingType.Numeric, 70) { HeaderToolTip = loc.key("Current price of the symbol."), MenuIndex = 1000, },
            new TableColumnDefinition(loc.key("Gross P/L"), TableComparingType.Numeric, 70) { HeaderToolTip = loc.key("Current profit/loss value, before fee/commission applying"), MenuIndex = 1100, },
            new TableColumnDefinition(loc.key("Fee"), TableComparingType.Numeric, 70) { HeaderToolTip = loc.key("Fee value"), MenuIndex = 1200, },
            new TableColumnDefinition(loc.key("Net P/L"), TableComparingType.Numeric, 70) { HeaderToolTip = loc.key("Current profit/loss value that includes fee/commission"), MenuIndex = 1300, },
            new TableColumnDefinition(loc.key("Gross P/L,ticks"), TableComparingType.Numeric, 70) { Visible = false, HeaderToolTip = loc.key("Current profit/loss value, presented in number of price ticks"), MenuIndex = 1400, },
            new TableColumnDefinition(loc.key("Stop loss"), TableComparingType.Numeric, 70) { HeaderToolTip = loc.key("Stop loss value"), MenuIndex = 1500, },
            new TableColumnDefinition(loc.key("Take profit"), TableComparingType.Numeric, 70) { HeaderToolTip = loc.key("Take profit value"), MenuIndex = 1600, },
            new TableColumnDefinition(loc.key("Swaps"), TableComparingType.Alphabetical, 70) { Visible = false, HeaderToolTip = loc.key("Swaps value"), MenuIndex = 1700, },
            new TableColumnDefinition(loc.key("Position value(Open price)"), TableComparingType.Numeric, 70) { Visible = false, HeaderToolTip = loc.key("Intrinsic value of the position, that based on open price"), MenuIndex = 1800, },
            new TableColumnDefinition(loc.key("Position value(Current price)"), TableComparingType.Numeric, 70) { Visible = false, HeaderToolTip = loc.key("Intrinsic value of the position, that based on current price"), MenuIndex = 1900, },
            new TableColumnDefinition(loc.key("Date/Time"), TableComparingType.Date, 70) { Visible = false, HeaderToolTip = loc.key("The date/time when position was opened"), MenuIndex = 2000, },
            new TableColumnDefinition(loc.key("Position ID"), TableComparingType.Alphabetical, 70) { Visible = false, HeaderToolTip = loc.key("The ID of the position"), MenuIndex = 2100, },
            new TableColumnDefinition(loc.key("Connection name"), TableComparingType.Alphabetical, 70) { AllowGrouping = true, HeaderToolTip = loc.key("The name of connection"), MenuIndex = 2200, },
            new TableColumnDefinition(loc.key("Exchange"), TableComparingType.Alphabetical, 70) { AllowGrouping = true, Visible = false, HeaderToolTip = loc.key("Exchange name"), MenuIndex = 350, },
            new TableColumnDefinition(loc.key("Liquidation price"), TableComparingType.Numeric, 70) { AllowGrouping = false, Visible = false, HeaderToolTip = loc.key("Liquidation price"), MenuIndex = 2300, },
            new TableColumnDefinition(loc.key("State"), TableComparingType.Alphabetical, 70) { AllowGrouping = true, HeaderToolTip = loc.key("Open or closed"), },
            new TableColumnDefinition(loc.key("Gross P/L, %"), TableComparingType.Numeric, 70) { HeaderToolTip = loc.key("Current profit/loss percent value, before fee/commission applying"), MenuIndex = 1110, },
            new TableColumnDefinition(loc.key("Net P/L, %"), TableComparingType.Numeric, 70) { HeaderToolTip = loc.key("Current profit/loss percent value that includes fee/commission"), MenuIndex = 1310, },
            new TableColumnDefinition(loc.key("Gross P/L(Qty),ticks"), TableComparingType.Numeric, 70) { Visible = false, HeaderToolTip = loc.key("Current profit/loss value multiplied by the quantity, presented in number of price ticks"), MenuIndex = 1401, },
            new TableColumnDefinition(loc.key("Date"), TableComparingType.Date, 70) { Visible = false, HeaderToolTip = loc.key("The date when position was opened"), MenuIndex = 2001, },
            new TableColumnDefinition(loc.key("Time"), TableComparingType.Date, 70) { Visible = false, HeaderToolTip = loc.key("The time when position was opened"), MenuIndex = 2002, },
            new TableColumnDefinition(loc.key("Underlier"), TableComparingType.Alphabetical, 70) { Visible = false, AllowGrouping = true, HeaderToolTip = loc.key("Underlier name"), MenuIndex = 201, },
            new TableColumnDefinition(loc.key("Buy quantity"), TableComparingType.Alphabetical, 70) { Visible = false, AllowGrouping = false, HeaderToolTip = loc.key("Buy orders quantity"), MenuIndex = 2010, },
            new TableColumnDefinition(loc.key("Sell quantity"), TableComparingType.Alphabetical, 70) { Visible = false, AllowGrouping = false, HeaderToolTip = loc.key("Sell orders quantity"), MenuIndex = 2011, },
            new TableColumnDefinition(loc.key("Close"), TableComparingType.Alphabetical, 70) { Visible = false, AllowGrouping = false, HeaderToolTip = loc.key("Close position"), MenuIndex = 2012, },
            new TableColumnDefinition(loc.key("Flatten"), TableComparingType.Alphabetical, 70) { Visible = false, AllowGrouping = false, HeaderToolTip = loc.key("Flatten"), MenuIndex = 2013, },
            new TableColumnDefinition(loc.key("Cancel buy"), TableComparingType.Alphabetical, 70) { Visible = false, AllowGrouping = false, HeaderToolTip = loc.key("Cancel buy orders"), MenuIndex = 2014, },
            new TableColumnDefinition(loc.key("Cancel sell"), TableComparingType.Alphabetical, 70) { Visible = false, AllowGrouping = false, HeaderToolTip = loc.key("Cancel sell orders"), MenuIndex = 2015, },
            new TableColumnDefinition(loc.key("Cancel all"), TableComparingType.Alphabetical, 70) { Visible = false, AllowGrouping = false, HeaderToolTip = loc.key("Cancel all orders"), MenuIndex = 2016, },
        };

        /// <summary>
        /// Always derived from the wrapped position, and the setter discards any assigned value.
        /// The null-conditional makes it return null once Dispose has cleared DataObject.
        /// </summary>
        public override Account CurrentAccount
        {
            get => ((Position)this.DataObject)?.Account;
            set { }
        }

        /// <summary>
        /// Like CurrentAccount, this is read from the position and cannot be overwritten. It is
        /// null after Dispose.
        /// </summary>
        public override Symbol CurrentSymbol
        {
            get => ((Position)this.DataObject)?.Symbol;
            set { }
        }

        /// <summary>
        /// Used only by the "Time" column (TIME_COLUMN_INDEX) as a custom DateTime format string.
        /// If it is null, DateTime.ToString falls back to the general format.
        /// </summary>
        public string TimeFormat { get; set; }

        /// <summary>
        /// Leaves DataObject unset and subscribes to nothing. GetCellValue cannot be used on such
        /// an instance until a Position is assigned to DataObject.
        /// </summary>
        public PositionTableItem()
        {
        }

        public PositionTableItem(Position position, string timeFormat)
        {
            this.DataObject = position;
            this.TimeFormat = timeFormat;
            // Subscribed for every position, closed ones included, so a change pushed through the
            // position itself always refreshes the row.
            position.Updated += this.Position_Updated;

            // Closed positions stop here. They never follow market data or order changes, so their
            // price and P/L cells change only through Updated.
            if (position is ClosedPosition)
            {
                return;
            }

            // Current price, P/L and position value depend on these market-data events, so each
            // new last, quote or day bar triggers a refresh.
            position.Symbol.NewLast += this.Symbol_NewLast;
            position.Symbol.NewQuote += this.Symbol_NewQuote;
            position.Symbol.NewDayBar += this.Symbol_NewDayBar;

            // These are global events raised for every order. OnOrderUpdate filters them down to
            // orders that belong to this position.
            Core.Instance.OrderAdded += this.OnOrderUpdate;
            Core.Instance.OrderRemoved += this.OnOrderUpdate;
        }

        /// <summary>
        /// Refreshes only when the order has the same connection id and its PositionId equals this
        /// position's Id. Orders on other positions, including orders on the same symbol, are
        /// ignored here.
        /// </summary>
        private void OnOrderUpdate(Order order)
        {
            var position = this.DataObject as Position;
            if (position != null && position.ConnectionId == order.ConnectionId && position.Id == order.PositionId)
            {
                this.OnUpdate();
            }
        }

        /// <summary>
        /// All four handlers discard their arguments and simply request a row update. Which event
        /// fired makes no difference to what gets redrawn.
        /// </summary>
        private void Symbol_NewLast(Symbol symbol, Last last) => this.OnUpdate();

        private void Symbol_NewQuote(Symbol symbol, Quote quote) => this.OnUpdate();

        private void Symbol_NewDayBar(Symbol symbol, DayBar dayBar) => this.OnUpdate();

        private void Position_Updated(Position position) => this.OnUpdate();

        /// <summary>
        /// Removes everything the constructor added and then clears DataObject. The symbol handlers
        /// are removed even for closed positions that never added them, and removing a delegate
        /// that was never added leaves a plain event unchanged.
        /// </summary>
        public override void Dispose()
        {
            if (this.DataObject is Position position)
            {
                position.Symbol.NewLast -= this.Symbol_NewLast;
                position.Symbol.NewQuote -= this.Symbol_NewQuote;
                position.Symbol.NewDayBar -= this.Symbol_NewDayBar;
                position.Updated -= this.Position_Updated;
                // Clearing DataObject is what makes CurrentAccount and CurrentSymbol return null.
                // It also makes the block above skip on a second Dispose, so position handlers are
                // not removed twice.
                this.DataObject = null;
            }

            // This runs outside the type check, so the core handlers are removed even when
            // DataObject is already null or was never a Position.
            Core.Instance.OrderAdded -= this.OnOrderUpdate;
            Core.Instance.OrderRemoved -= this.OnOrderUpdate;

            base.Dispose();
        }

        /// <summary>
        /// Every row returns the same static list instance, so any change to it affects all rows.
        /// </summary>
        public override List<TableColumnDefinition> ColumnsDefinition => columnsDefinition;

        /// <summary>
        /// Returns (v, str). v is the raw value for the column, and str is the display text. The
        /// cast means DataObject must hold a Position, so the method must not be called after
        /// Dispose. An unknown column index leaves both null. A case that sets str to string.Empty
        /// blocks the ToString fallback at the end, giving a blank cell while keeping a typed v.
        /// showUnit only affects the cases that pass it on to a formatter.
        /// </summary>
        public override (object, string) GetCellValue(int columnIndex, bool RequireFormattedValue = true, bool showUnit = true)
        {
            var position = (Position)this.DataObject;

            string str = null;
            object v = null;

            switch (columnIndex)
            {
                case 0:
                    v = position.Account;
                    // With account-name hiding on, the display text is the privacy-processed name.
                    // v stays the Account object either way.
                    if (Application.Instance.PrivacySettings.HideAccountName)
                    {
                        str = Application.Instance.PrivacySettings.ProcessAccountName(position.Account.GetCurrentName());
                    }
                    else
                    {
                        str = position.Account.GetCurrentName();
                    }

                    break;
                case 1:
                    v = position.Symbol.Name;
                    break;
                case 2:
                    v = position.Symbol.Description;
                    break;
                case 3:
                    v = position.Symbol.SymbolType;
                    break;
                case 4:
                    // A default DateTime means the symbol has no expiration, so the cell is blank.
                    // v is still set to the date part of the default value, so sorting keeps
                    // working.
                    if (position.Symbol.ExpirationDate == default)
                    {
                        str = string.Empty;
                    }
                    else
                    {
                        str = Core.Instance.TimeUtils.GetFormatedDate(Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(position.Symbol.ExpirationDate));
                    }

                    v = position.Symbol.ExpirationDate.Date;
                    break;
                case 5:
                    // A strike of 0 is shown blank while v stays 0. Non-zero strikes leave str
                    // null and get the unformatted v.ToString() fallback when formatted text is
                    // required.
                    if (position.Symbol.StrikePrice == 0)
                    {
                        str = string.Empty;
                    }

                    v = position.Symbol.StrikePrice;
                    break;
                case 6:
                    // For a closed position both v and str stay null, so the Side cell is empty.
                    if (!(position is ClosedPosition))
                    {
                        str = position.Side == Side.Buy ? loc._("Long") : loc._("Short");
                        v = position.Side;
                    }

                    break;
                case 7:
                    {
                        // Sign encodes direction. A sell position of quantity 5 yields v = -5, and
                        // a buy position of 5 yields +5, so sorting groups longs and shorts.
                        var value = position.Side == Side.Buy ? position.Quantity : -position.Quantity;
                        v = value;
                        str = position.Symbol.FormatQuantity(value, Application.Instance.NeedDisplayQuantityInLots(position.Symbol.SymbolType));
                    }

                    break;
                case 8:
                    v = position.OpenPrice;
                    str = position.Symbol.FormatPriceWithMaxPrecision(position.OpenPrice);
                    break;
                case 9:
                    {
                        double currentPrice = position.CurrentPrice;
                        // A closed position has no live current price, so the last traded price
                        // recorded on it is shown instead.
                        if (position is ClosedPosition closedPosition)
                        {
                            currentPrice = closedPosition.LastTradedPrice;
                        }

                        v = currentPrice;
                        str = position.Symbol.FormatPrice(currentPrice);
                    }

                    break;
                case 10:
                    // A position without P/L yields a blank cell. v is the column default from the
                    // base class rather than null, so the sort comparison still gets a value.
                    if (position.GrossPnL == null)
                    {
                        str = string.Empty;
                        v = this.GetDefaultValueForColumn(columnIndex);
                    }
                    else
                    {
                        str = position.GrossPnL.FormatValue(showUnit);
                        v = position.GrossPnL.Value;
                    }

                    break;
                case 11:
                    if (position.Fee == null)
                    {
                        str = string.Empty;
                        v = this.GetDefaultValueForColumn(columnIndex);
                    }
                    else
                    {
                        str = position.Fee.FormatValue(showUnit);
                        v = position.Fee.Value;
                    }

                    break;
                case 12:
                    if (position.NetPnL == null)
                    {
                        str = string.Empty;
                        v = this.GetDefaultValueForColumn(columnIndex);
                    }
                    else
                    {
                        str = position.NetPnL.FormatValue(showUnit);
                        v = position.NetPnL.Value;
                    }

                    break;
                case 13:
                    // This column shows GrossPnLTicks but uses GrossPnL being null as the signal
                    // that no P/L is available. showUnit only decides whether the "ticks" suffix
                    // is passed to FormatOffset.
                    if (position.GrossPnL == null)
                    {
                        str = string.Empty;
                        v = this.GetDefaultValueForColumn(columnIndex);
                    }
                    else
                    {
                        var value = position.GrossPnLTicks;
                        v = value;
                        str = showUnit
                            ? position.Symbol.FormatOffset(value, "ticks")
                            : position.Symbol.FormatOffset(value, string.Empty);
                    }

                    break;
                case 14:

                    // Stop loss shows its order's TriggerPrice, whereas take profit below uses the
                    // order's Price.
                    var stopLoss = position.StopLoss;
                    if (stopLoss != null)
                    {
                        v = stopLoss.TriggerPrice;
                        str = position.Symbol.FormatPrice(stopLoss.TriggerPrice);
                    }
                    else
                    {
                        str = string.Empty;
                        v = this.GetDefaultValueForColumn(columnIndex);
                    }

                    break;
                case 15:

                    var takeProfit = position.TakeProfit;
                    if (takeProfit != null)
                    {
                        v = takeProfit.Price;
                        str = position.Symbol.FormatPrice(takeProfit.Price);
                    }
                    else
                    {
                        str = string.Empty;
                        v = this.GetDefaultValueForColumn(columnIndex);
                    }

                    break;
                case 16:
                    if (position.Swaps == null)
                    {
                        str = string.Empty;
                        v = this.GetDefaultValueForColumn(columnIndex);
                    }
                    else
                    {
                        // Swaps.Format() takes no showUnit argument, so this column formats the
                        // same regardless of the unit flag.
                        str = position.Swaps.Format();
                        v = position.Swaps.Value;
                    }

                    break;
                case 17:
                    {
                        // Math.Abs makes the value non-negative whatever the side, so a result of
                        // -1500 becomes 1500. NaN is passed through unchanged and handed to the
                        // currency formatter.
                        var value = position.Symbol.CalculateValue(position.Side, position.OpenPrice, position.Quantity);
                        if (!double.IsNaN(value))
                        {
                            value = Math.Abs(value);
                        }

                        str = position.Symbol.QuotingCurrency.FormatPriceWithCurrency(value, showUnit);
                        v = value;
                        break;
                    }

                case 18:
                    {
                        // This uses position.CurrentPrice directly, unlike the Current/Last traded
                        // price column, which substitutes LastTradedPrice for closed positions.
                        var value = position.Symbol.CalculateValue(position.Side, position.CurrentPrice, position.Quantity);
                        if (!double.IsNaN(value))
                        {
                            value = Math.Abs(value);
                        }

                        str = position.Symbol.QuotingCurrency.FormatPriceWithCurrency(value, showUnit);
                        v = value;
                        break;
                    }

                case 19:
                    // A default OpenTime is treated as unknown. Otherwise the UTC time is
                    // converted to the selected time zone before formatting. The Date and Time
                    // columns follow the same rule.
                    if (position.OpenTime == default)
                    {
                        str = string.Empty;
                        v = this.GetDefaultValueForColumn(columnIndex);
                    }
                    else
                    {
                        var value = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(position.OpenTime);
                        v = value;
                        str = Core.Instance.TimeUtils.GetFormatedDateTime(value);
                    }

                    break;
                case 20:
                    v = position.Id;
                    break;
                case 21:
                    // The connection is looked up by the position's ConnectionId, and only its
                    // name is shown.
                    v = Core.Instance.Connections[position.ConnectionId].Name;
                    break;
                case 22:
                    // Unlike the other cases, this one tolerates a missing symbol or exchange and
                    // yields an empty string.
                    v = position.Symbol?.Exchange?.ExchangeName ?? string.Empty;
                    break;
                case 23:
                    // A NaN liquidation price leaves both v and str null, so the cell is empty.
                    if (!double.IsNaN(position.LiquidationPrice))
                    {
                        v = position.LiquidationPrice;
                        str = position.Symbol.FormatPriceWithMaxPrecision(position.LiquidationPrice);
                    }

                    break;
                case 24:
                    // v holds the localized label. str is filled from v by the fallback at the
                    // end.
                    v = position is ClosedPosition ? loc._("Closed") : loc._("Open");
                    break;
                case 25:
                    // Both a null P/L object and a NaN percent produce a blank cell with the
                    // column default.
                    if (position.GrossPnL == null || double.IsNaN(position.GrossPnL.ValuePercent))
                    {
                        str = string.Empty;
                        v = this.GetDefaultValueForColumn(columnIndex);
                    }
                    else
                    {
                        str = position.GrossPnL.FormatPercent();
                        v = position.GrossPnL.ValuePercent;
                    }

                    break;
                case 26:
                    if (position.NetPnL == null || double.IsNaN(position.NetPnL.ValuePercent))
                    {
                        str = string.Empty;
                        v = this.GetDefaultValueForColumn(columnIndex);
                    }
                    else
                    {
                        str = position.NetPnL.FormatPercent();
                        v = position.NetPnL.ValuePercent;
                    }

                    break;
                case 27:
                    if (position.GrossPnL == null)
                    {
                        str = string.Empty;
                        v = this.GetDefaultValueForColumn(columnIndex);
                    }
                    else
                    {
                        // Ticks are multiplied by the stored Quantity, not by the signed quantity
                        // from the Quantity column. For example, 4 ticks × quantity 3 gives 12.
                        var value = position.GrossPnLTicks * position.Quantity;
                        v = value;
                        str = showUnit
                            ? position.Symbol.FormatOffset(value, "ticks")
                            : position.Symbol.FormatOffset(value, string.Empty);
                    }

                    break;
                case 28:
                    if (position.OpenTime == default)
                    {
                        str = string.Empty;
                        v = this.GetDefaultValueForColumn(columnIndex);
                    }
                    else
                    {
                        var value = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(position.OpenTime);
                        v = value;
                        str = Core.Instance.TimeUtils.GetFormatedDate(value);
                    }

                    break;
                case 29:
                    if (position.OpenTime == default)
                    {
                        str = string.Empty;
                        v = this.GetDefaultValueForColumn(columnIndex);
                    }
                    else
                    {
                        var value = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(position.OpenTime);
                        v = value;
                        // Only this column uses TimeFormat, applied with the culture from
                        // TimeUtils.
                        str = value.ToString(this.TimeFormat, Core.Instance.TimeUtils.CultureInfo);
                    }

                    break;
                case 30:
                    v = position.Symbol.Root;
                    // v may be null or empty here. str is forced to string.Empty in that case so
                    // the fallback does not run.
                    if (string.IsNullOrEmpty(position.Symbol.Root))
                    {
                        str = string.Empty;
                    }
                    else
                    {
                        str = position.Symbol.Root;
                    }

                    break;
                case 31:
                    {
                        // Sums the unfilled remainder of every buy order in Core on this symbol,
                        // across all accounts and connections. For example, buys of 10 with 4
                        // filled and 5 with 0 filled give 6 + 5 = 11.
                        var value = Core.Instance.Orders.Where(o => o.Side == Side.Buy && o.Symbol.Equals(position.Symbol)).Sum(o => o.TotalQuantity - o.FilledQuantity);
                        v = value;
                        str = position.Symbol.FormatQuantity(value, Application.Instance.NeedDisplayQuantityInLots(position.Symbol.SymbolType));
                    }

                    break;
                case 32:
                    {
                        // Same sum for sell orders, negated to match the sign convention of the
                        // Quantity column. The same example would give -11.
                        var value = -Core.Instance.Orders.Where(o => o.Side == Side.Sell && o.Symbol.Equals(position.Symbol)).Sum(o => o.TotalQuantity - o.FilledQuantity);
                        v = value;
                        str = position.Symbol.FormatQuantity(value, Application.Instance.NeedDisplayQuantityInLots(position.Symbol.SymbolType));
                    }

                    break;
                case 33:
                    // Cases 33 to 37 return fixed, non-localized button labels, one for each
                    // action column constant. str comes from the fallback.
                    v = "Close";
                    break;
                case 34:
                    v = "Flat";
                    break;
                case 35:
                    v = "X Buys";
                    break;
                case 36:
                    v = "X Sells";
                    break;
                case 37:
                    v = "X All";
                    break;
            }

            // Any case that left str null gets v.ToString() when formatted text is requested. A
            // null v keeps str null.
            if (RequireFormattedValue && str == null && v != null)
            {
                str = v.ToString();
            }

            return (v, str);
        }
    }
}
