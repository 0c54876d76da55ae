/*
 * Turns one order into a row of the orders table. A static list defines the columns, and
 * GetCellValue maps each column position to a raw value plus display text, reading the live order
 * on every call. The constructor attaches handlers to the order's update event and its symbol's
 * quote event, and both call OnUpdate. Dispose detaches them. CurrentAccount and CurrentSymbol
 * come from the wrapped order.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace OrdersPanel.Orders
{
    public class OrderTableItem : TableItem
    {
        /// <summary>
        /// Position of the Additional parameters column in columnsDefinition and of its matching
        /// case in GetCellValue.
        /// </summary>
        protected const int ADDITIONAL_PARAMETERS_INDEX = 23;
        /// <summary>
        /// Position of the Time column, whose text is built with TimeFormat rather than the
        /// platform date-time formatter.
        /// </summary>
        public const int TIME_COLUMN_INDEX = 29;

        /// <summary>
        /// Format string given to DateTime.ToString for the Time column (case 29), together with
        /// the platform time culture.
        /// </summary>
        public string TimeFormat { get; set; }

        /// <summary>
        /// Leaves DataObject null and attaches no handlers, so Dispose skips detaching.
        /// GetCellValue dereferences the order and needs a populated instance.
        /// </summary>
        public OrderTableItem()
        {
        }

        /// <summary>
        /// Both order and order.Symbol must be non-null, since both are dereferenced to attach
        /// handlers.
        /// </summary>
        public OrderTableItem(IOrder order, string timeFormat)
        {
            this.DataObject = order;
            this.TimeFormat = timeFormat;

            // Any change to the order, or any new quote on its symbol, calls OnUpdate. This lets
            // quote-driven cells such as Current price refresh even when the order itself is
            // unchanged.
            order.Updated += this.Order_Updated;
            order.Symbol.NewQuote += this.Symbol_NewQuote;
        }

        /// <summary>
        /// The quote argument is unused; GetCellValue reads the symbol's current Ask or Bid itself.
        /// </summary>
        private void Symbol_NewQuote(Symbol symbol, Quote quote)
        {
            this.OnUpdate();
        }

        private void Order_Updated(IOrder a)
        {
            this.OnUpdate();
        }

        /// <summary>
        /// Shared by all rows. GetCellValue reads columns by list position (case 0 is Account and
        /// case 31 is Remarks), so a new column must be appended together with a matching case, and
        /// reordering would put values under the wrong headers. MenuIndex is a separate number that
        /// need not follow list position: Exchange sits at position 25 with MenuIndex 350.
        /// </summary>
        private static List<TableColumnDefinition> columnsDefinition = new List<TableColumnDefinition>()
        {
            new TableColumnDefinition(loc.key("Account"), TableComparingType.Text)
                {Width = 70, AllowGrouping = true, HeaderToolTip = loc.key("Account name"), MenuIndex = 100},
            new TableColumnDefinition(loc.key("Symbol"), TableComparingType.Text)
                {Width = 70, AllowGrouping = true, HeaderToolTip = loc.key("Symbol name"), MenuIndex = 200},
            new TableColumnDefinition(loc.key("Description"), TableComparingType.Text)
                {Width = 70, Visible = false, AllowGrouping = true, HeaderToolTip = loc.key("The description of the symbol"), MenuIndex = 300},
            new TableColumnDefinition(loc.key("Symbol type"), TableComparingType.Text)
                {Width = 70, Visible = false, AllowGrouping = true, HeaderToolTip = loc.key("Symbol’s asset class"), MenuIndex = 400},
            new TableColumnDefinition(loc.key("Expiration date"), TableComparingType.DateTime)
                {Width = 70, Visible = false, AllowGrouping = true, HeaderToolTip = loc.key("Expiration date of derivative symbol"), MenuIndex = 500},
            new TableColumnDefinition(loc.key("Strike price"), TableComparingType.Number)
                {Width = 70, Visible = false, HeaderToolTip = loc.key("Option’s strike price"), MenuIndex = 600},
            new TableColumnDefinition(loc.key("Side"), TableComparingType.Text)
                {Width = 70, AllowGrouping = true, HeaderToolTip = loc.key("The direction of the order"), MenuIndex = 700},
            new TableColumnDefinition(loc.key("Order type"), TableComparingType.Text)
                {Width = 70, AllowGrouping = true, HeaderToolTip = loc.key("The type of the order"), MenuIndex = 800},
            new TableColumnDefinition(loc.key("Quantity"), TableComparingType.Number)
                {Width = 70, HeaderToolTip = loc.key("Order’s quantity"), MenuIndex = 900},
            new TableColumnDefinition(loc.key("Qty. filled"), TableComparingType.Number)
                {Width = 70, HeaderToolTip = loc.key("Filled quantity of the order"), MenuIndex = 1000},
            new TableColumnDefinition(loc.key("Qty. remaining"), TableComparingType.Number)
                {Width = 70, HeaderToolTip = loc.key("Remaining quantity of the order"), MenuIndex = 1100},
            new TableColumnDefinition(loc.key("Price"), TableComparingType.Number)
                {Width = 70, HeaderToolTip = loc.key("Order’s price"), MenuIndex = 1200},
            new TableColumnDefinition(loc.key("Trigger price"), TableComparingType.Number)
                {Width = 70, HeaderToolTip = loc.key("Trigger price of the order, applicable for stop, stop-limit... orders"), MenuIndex = 1300},
            new TableColumnDefinition(loc.key("TIF"), TableComparingType.Text)
                {Width = 70, AllowGrouping = true, HeaderToolTip = loc.key("Time in force of the order"), MenuIndex = 1400},
            new TableColumnDefinition(loc.key("Status"), TableComparingType.Text)
                {Width = 70, Visible = false, AllowGrouping = true, HeaderToolTip = loc.key("The status of the order"), MenuIndex = 1500},
            new TableColumnDefinition(loc.key("Original status"), TableComparingType.Text)
                {Width = 70, Visible = false, AllowGrouping = true, HeaderToolTip = loc.key("Original order status from vendor"), MenuIndex = 1600},
            new TableColumnDefinition(loc.key("Current price"), TableComparingType.Number)
                {Width = 70, Visible = false, HeaderToolTip = loc.key("Current price of the symbol."), MenuIndex = 1700},
            new TableColumnDefinition(loc.key("Stop loss"), TableComparingType.Number)
                {Width = 70, HeaderToolTip = loc.key("Stop loss value"), MenuIndex = 1800},
            new TableColumnDefinition(loc.key("Take profit"), TableComparingType.Number)
                {Width = 70, HeaderToolTip = loc.key("Take profit value"), MenuIndex = 1900},            
            new TableColumnDefinition(loc.key("Date/Time"), TableComparingType.DateTime)
                {Width = 70, Visible = false, HeaderToolTip = loc.key("The date/time when order was placed"), MenuIndex = 2000},
            new TableColumnDefinition(loc.key("Order ID"), TableComparingType.Text)
                {Width = 70, Visible = false, HeaderToolTip = loc.key("The ID of the order"), MenuIndex = 2100},
            new TableColumnDefinition(loc.key("Order group ID"), TableComparingType.Text)
                {Width = 70, Visible = false, AllowGrouping = true, HeaderToolTip = loc.key("The ID of group combined orders, applicable in OCO"), MenuIndex = 2200},
            new TableColumnDefinition(loc.key("Connection name"), TableComparingType.Text)
                {Width = 70, AllowGrouping = true, HeaderToolTip = loc.key("The name of connection"), MenuIndex = 2300},  
             new TableColumnDefinition(loc.key("Additional parameters"), TableComparingType.Text)
                { Width = 70, AllowGrouping = false, HeaderToolTip = loc.key("Additional parameters"), MenuIndex = 2400 },
            new TableColumnDefinition(loc.key("Comment"), TableComparingType.Text)
                {Width = 70, AllowGrouping = false, HeaderToolTip = loc.key("Order's comment"), MenuIndex = 2500},
                                new TableColumnDefinition(loc.key("Exchange"), TableComparingType.Text)
                {Width = 70, AllowGrouping = true, HeaderToolTip = loc.key("Exchange name"), Visible = false, MenuIndex = 350},
                 new TableColumnDefinition(loc.key("Average fill price"), TableComparingType.Number)
                {Width = 70, HeaderToolTip = loc.key("Average fill price"), MenuIndex = 2600},
                new TableColumnDefinition(loc.key("Order value"), TableComparingType.Number)
                {Width = 70, Visible = false, HeaderToolTip = loc.key("Intrinsic value of the order"), MenuIndex = 950},
                        new TableColumnDefinition(loc.key("Date"), TableComparingType.DateTime)
                {Width = 70, Visible = false, HeaderToolTip = loc.key("The date when position was opened"), MenuIndex = 2001},
                    new TableColumnDefinition(loc.key("Time"), TableComparingType.DateTime)
                {Width = 70, Visible = false, HeaderToolTip = loc.key("The time when position was opened"), MenuIndex = 2002},
            new TableColumnDefinition(loc.key("Underlier"), TableComparingType.Text)
                {Width = 70, Visible = false, AllowGrouping = true, HeaderToolTip = loc.key("Underlier name"), MenuIndex = 201},
              new TableColumnDefinition(loc.key("Remarks"), TableComparingType.Text)
                {Width = 70, Visible = false, AllowGrouping = false, HeaderToolTip = loc.key("Remarks"), MenuIndex = 2500},
        };

        /// <summary>
        /// Every instance returns the same static list, so a change to one definition affects all
        /// rows.
        /// </summary>
        public override List<TableColumnDefinition> ColumnsDefinition
        {
            get { return columnsDefinition; }
        }

        /// <summary>
        /// Returns a raw value and its display text. Cases that set no text leave formattedValue
        /// null, and when RequireFormattedValue is true they fall back to value.ToString() at the
        /// end. Cases that set string.Empty keep an empty cell, because the fallback checks only
        /// for null. An index outside 0 to 31 returns (null, null).
        /// </summary>
        public override (object, string) GetCellValue(int columnIndex, bool RequireFormattedValue = true, bool showUnit = true)
        {
            IOrder order = (IOrder)this.DataObject;

            string formattedValue = null;
            object value = null;

            switch (columnIndex)
            {
                // The value is the Account object itself. The text is its current name, passed
                // through ProcessAccountName when the privacy settings hide account names.
                case 0:
                    value = order.Account;
                    if (Application.Instance.PrivacySettings.HideAccountName)
                        formattedValue = Application.Instance.PrivacySettings.ProcessAccountName(order.Account.GetCurrentName());
                    else
                        formattedValue = order.Account.GetCurrentName();
                    break;
                case 1:
                    value = order.Symbol.Name;
                    break;
                case 2:
                    value = order.Symbol.Description;
                    break;
                case 3:
                    value = order.Symbol.SymbolType;
                    break;
                case 4:
                    value = order.Symbol.ExpirationDate;

                    // An unset expiration (default DateTime) shows an empty cell. Otherwise the
                    // UTC date is shown in the selected time zone, while value keeps the raw UTC
                    // date.
                    if (order.Symbol.ExpirationDate == default(DateTime))
                        formattedValue = string.Empty;
                    else
                        formattedValue = Core.Instance.TimeUtils.GetFormatedDateTime(Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(order.Symbol.ExpirationDate));
                    break;
                case 5:
                    value = order.Symbol.StrikePrice;
                    // Only a non-option symbol with a zero strike gets an empty cell. Any other
                    // strike, including zero on an option, falls back to its ToString text.
                    if (order.Symbol.SymbolType != SymbolType.Option && order.Symbol.StrikePrice == 0)
                        formattedValue = string.Empty;
                    break;
                case 6:
                    value = order.Side;
                    break;
                case 7:
                    // The value is the type id, while the text comes from OrderType.Format applied
                    // to the whole order.
                    value = order.OrderTypeId;
                    formattedValue = OrderType.Format(order);
                    break;
                case 8:
                    // Quantity carries the side as a sign: a buy of 5 gives 5, and any non-buy
                    // side of 5 gives -5. The next two cases apply the same rule to filled and
                    // remaining quantity. The text may be shown in lots, depending on the symbol
                    // type.
                    double quantity = order.Side == Side.Buy ? order.TotalQuantity : -order.TotalQuantity;
                    value = quantity;
                    formattedValue = order.Symbol.FormatQuantity(quantity, Application.Instance.NeedDisplayQuantityInLots(order.Symbol.SymbolType));
                    break;
                case 9:
                    quantity = order.Side == Side.Buy ? order.FilledQuantity : -order.FilledQuantity;
                    value = quantity;
                    formattedValue = order.Symbol.FormatQuantity(quantity, Application.Instance.NeedDisplayQuantityInLots(order.Symbol.SymbolType));
                    break;
                case 10:
                    quantity = order.Side == Side.Buy ? order.RemainingQuantity : -order.RemainingQuantity;
                    value = quantity;
                    formattedValue = order.Symbol.FormatQuantity(quantity, Application.Instance.NeedDisplayQuantityInLots(order.Symbol.SymbolType));
                    break;
                case 11:
                    value = order.Price;
                    // A NaN or default price shows an empty cell, while value still holds the raw
                    // number. The trigger price below follows the same rule.
                    if (order.Price.IsNanOrDefault())
                        formattedValue = string.Empty;
                    else
                        formattedValue = order.Symbol.FormatPrice(order.Price);
                    break;
                case 12:
                    if (order.TriggerPrice.IsNanOrDefault())
                        formattedValue = string.Empty;
                    else
                        formattedValue = order.Symbol.FormatPrice(order.TriggerPrice);

                    value = order.TriggerPrice;
                    break;
                case 13:
                    // The text combines time in force with the order's expiration time, while the
                    // value is the TimeInForce alone.
                    formattedValue = order.TimeInForce.Format(order.ExpirationTime);
                    value = order.TimeInForce;
                    break;
                // Status and original status have no explicit text and display through the
                // ToString fallback.
                case 14:
                    value = order.Status;
                    break;
                case 15:
                    value = order.OriginalStatus;
                    break;
                case 16:
                    // Buy orders show the Ask and every other side shows the Bid. A NaN quote
                    // gives an empty cell but stays NaN in value.
                    double asksBids = order.Side == Side.Buy ? order.Symbol.Ask : order.Symbol.Bid;
                    if (!double.IsNaN(asksBids))
                        formattedValue = order.Symbol.FormatPrice(asksBids);
                    else
                        formattedValue = string.Empty;
                    value = asksBids;
                    break;
                case 17:
                    // No items gives the column default value and empty text. One item gives the
                    // price of order.StopLoss, with offsets shown in ticks. Several items keep the
                    // default value, and the text lists each item as price:quantity joined by
                    // commas, so two items give "p1:q1, p2:q2".
                    if (order.StopLossItems.Length == 0)
                    {
                        value = GetDefaultValueForColumn(columnIndex);
                        formattedValue = string.Empty;
                    }
                    else if (order.StopLossItems.Length == 1)
                    {
                        var holder = order.StopLoss;
                        value = holder.Price;
                        if (holder.PriceMeasurement == PriceMeasurement.Offset)
                            formattedValue = order.Symbol.FormatOffset(holder.Price, "ticks");
                        else
                            formattedValue = order.Symbol.FormatPrice(holder.Price);
                        // The trailing marker appears only in the single-item case. The multi-item
                        // text carries no trailing flag.
                        if (holder.IsTrailing)
                            formattedValue += " (trailing)";
                    }
                    else
                    {
                        value = GetDefaultValueForColumn(columnIndex);
                        formattedValue = string.Join(", ", order.StopLossItems.Select(x => ((x.PriceMeasurement == PriceMeasurement.Offset ? order.Symbol.FormatOffset(x.Price, "ticks") : order.Symbol.FormatPrice(x.Price)) + ":" + order.Symbol.FormatQuantity(x.Quantity, Application.Instance.NeedDisplayQuantityInLots(order.Symbol.SymbolType)))) );
                    }

                    break;
                case 18:
                    // Same three-way split as the stop loss column, but with no trailing marker.
                    if (order.TakeProfitItems.Length == 0)
                    {
                        value = GetDefaultValueForColumn(columnIndex);
                        formattedValue = string.Empty;
                    }
                    else if (order.TakeProfitItems.Length == 1)
                    {
                        var holder = order.TakeProfit;
                        value = holder.Price;
                        if (holder.PriceMeasurement == PriceMeasurement.Offset)
                            formattedValue = order.Symbol.FormatOffset(holder.Price, "ticks");
                        else
                            formattedValue = order.Symbol.FormatPrice(holder.Price);
                    }
                    else
                    {
                        value = GetDefaultValueForColumn(columnIndex);
                        formattedValue = string.Join(", ", order.TakeProfitItems.Select(x => ((x.PriceMeasurement == PriceMeasurement.Offset ? order.Symbol.FormatOffset(x.Price, "ticks") : order.Symbol.FormatPrice(x.Price)) + ":" + order.Symbol.FormatQuantity(x.Quantity, Application.Instance.NeedDisplayQuantityInLots(order.Symbol.SymbolType)))));
                    }

                    break;
                case 19:

                    // Date/Time shows the last update time. An unset time gives empty text while
                    // value keeps the default DateTime.
                    if (order.LastUpdateTime == default(DateTime))
                        formattedValue = string.Empty;
                    else
                        formattedValue = Core.Instance.TimeUtils.GetFormatedDateTime(Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(order.LastUpdateTime));

                    value = order.LastUpdateTime;

                    break;
                case 20:
                    value = order.Id;
                    break;
                case 21:
                    value = order.GroupId;
                    break;
                case 22:
                    // The lookup result is null-checked, so a null connection gives a null value
                    // and no text.
                    value = Core.Instance.Connections[order.ConnectionId]?.Name;
                    break;
                case 23:

                    // A null AdditionalInfo gives a null value, so the text stays null even after
                    // the fallback.
                    value = order.AdditionalInfo?.ToString();
                    break;
                case 24:
                    value = order.Comment;
                    break;
                case 25:
                    // A missing symbol or exchange yields an empty string instead of null.
                    value = order.Symbol?.Exchange?.ExchangeName ?? string.Empty;
                    break;
                case 26:
                    value = order.AverageFillPrice;
                    // The text uses the symbol's maximum price precision, and is empty when there
                    // is no symbol.
                    formattedValue = order.Symbol?.FormatPriceWithMaxPrecision(order.AverageFillPrice) ?? string.Empty;
                    break;
                case 27:
                    // CalculateValue receives the side, the price from GetExecutionPrice and the
                    // unsigned total quantity. The result is NaN when there is no symbol. The text
                    // is formatted in the quoting currency, with showUnit passed through.
                    double orderValue = this.CurrentSymbol?.CalculateValue(order.Side, order.GetExecutionPrice(), order.TotalQuantity) ?? double.NaN;
                    formattedValue = order.Symbol?.QuotingCurrency?.FormatPriceWithCurrency(orderValue, showUnit);
                    value = orderValue;
                    break;
                case 28:
                    // Unlike case 19, an unset time leaves value null here. Otherwise value is the
                    // time converted to the selected zone, and the text is only its date part.
                    if (order.LastUpdateTime == default(DateTime))
                        formattedValue = string.Empty;
                    else
                    {
                        var dateTime = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(order.LastUpdateTime);
                        value = dateTime;
                        formattedValue = Core.Instance.TimeUtils.GetFormatedDate(dateTime);
                    }
                    break;
                case 29:
                    if (order.LastUpdateTime == default(DateTime))
                        formattedValue = string.Empty;
                    else
                    {
                        var timeOnly = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(order.LastUpdateTime);
                        value = timeOnly;
                        // The text uses TimeFormat with the platform culture, so it follows
                        // whatever format the row currently holds.
                        formattedValue = timeOnly.ToString(TimeFormat, Core.Instance.TimeUtils.CultureInfo);
                    }
                    break;
                case 30:
                    // The Underlier column shows the symbol's Root, and a null or empty root gives
                    // an empty cell.
                    value = order.Symbol.Root;
                    if (string.IsNullOrEmpty(order.Symbol.Root))
                        formattedValue = string.Empty;
                    else
                        formattedValue = order.Symbol.Root;
                    break;
                case 31:
                    value = order.Remarks;
                    break;
            }

            // Runs only when text is requested and no case supplied any. A null value leaves the
            // text null.
            if (RequireFormattedValue && formattedValue == null)
            {
                if (value != null)
                    formattedValue = value.ToString();
            }

            return (value, formattedValue);
        }

        /// <summary>
        /// Detaches the two handlers attached in the constructor, so the order and symbol stop
        /// calling OnUpdate on a disposed row. The null check covers items built with the
        /// parameterless constructor.
        /// </summary>
        public override void Dispose()
        {
            if (this.DataObject != null)
            {
                IOrder order = (IOrder)this.DataObject;
                order.Updated -= this.Order_Updated;
                order.Symbol.NewQuote -= this.Symbol_NewQuote;
            }
            base.Dispose();
        }

        /// <summary>
        /// Account and symbol are read from the wrapped order and are null when there is none. Both
        /// setters ignore assignments.
        /// </summary>
        public override Account CurrentAccount
        {
            get => ((IOrder)this.DataObject)?.Account;
            set { }
        }
        public override Symbol CurrentSymbol
        {
            get => ((IOrder)this.DataObject)?.Symbol;
            set { }
        }
    }
}
