/*
 * Shows a list of trades handed in from outside as a table, instead of the panel's usual trade
 * source, and defines how one trade becomes one table row. TradesPanelExternalSource takes an
 * IList<Trade> from the "PARAMETER" plugin argument, keeps it in a field, and rebuilds the table
 * from it once: it clears the rows, feeds each trade to the inherited Instance_TradeAdded, then
 * regroups and resorts. TradesTableItem wraps one Trade and declares 26 columns. GetCellValue
 * returns a raw value for sorting and a display string for each column, chosen by the column's
 * position in ColumnsDefinition.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Misc;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Windows;
using TradingPlatform.PresentationLayer.Plugins.Windows.Eventing;
using TradingPlatform.PresentationLayer.Plugins.Windows.Internal;
using TradingPlatform.PresentationLayer.Renderers.GridView.Toolbar;
using TradingPlatform.PresentationLayer.Renderers.Table;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;

namespace TradesPanel
{
    /// <summary>
    /// Panel variant with its toolbar turned off whose rows come only from the list passed to
    /// Populate, not from a live feed.
    /// </summary>
    public sealed class TradesPanelExternalSource : TradesPanel
    {
        /// <summary>
        /// Trades waiting to be shown, set by Populate and cleared by PopulateTable as soon as it
        /// reads them. A null value means there is nothing pending, and the table is then emptied.
        /// </summary>
        private IList<Trade> tradesFromExternalSource;

        /// <summary>
        /// Returning null gives this panel no top toolbar, which matches the toolbar hiding done in
        /// Initialize.
        /// </summary>
        protected override ToolBarRenderer TopToolBar => null;

        /// <summary>
        /// Registration data for the panel, with a localized "Trades" title and a panel window
        /// whose browser is used on demand.
        /// </summary>
        public static PluginInfo GetInfo()
        {
            return new PluginInfo()
            {
                Name = nameof(TradesPanelExternalSource),
                Title = loc.key("Trades"),
                HelpURL = "https://help.example/portfolio-panels/trades",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Panel)
                {
                    BrowserUsageType = BrowserUsageType.OnDemand
                }
            };
        }

        public override void Initialize()
        {
            base.Initialize();
            // The toolbar hiding must come after base.Initialize, because the inherited setup is
            // what creates toolBarRenderer.
            toolBarRenderer.Visible = false;
            ShowToolBar = false;


        }

        /// <summary>
        /// Runs the inherited populate first, then swaps in the external trades and redraws the
        /// table. If args is null, or its "PARAMETER" entry is missing or is not an
        /// IList&lt;Trade&gt;, the table and the pending field are left unchanged.
        /// </summary>
        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            if (args != null)
            {
                // The "as" cast yields null for any other type, so a wrong kind of parameter is
                // ignored without an error.
                var externalTrades = args.GetParam("PARAMETER") as IList<Trade>;

                if (externalTrades != null)
                {
                    this.tradesFromExternalSource = externalTrades;
                    this.PopulateTable();
                }
            }
        }

        /// <summary>
        /// Rebuilds every row from the pending external list. forceReload is not used, so each call
        /// behaves the same whatever the caller passes.
        /// </summary>
        protected override void PopulateTable(bool forceReload = false)
        {
            try
            {
                if (this.tradesFromExternalSource == null)
                {
                    table.ClearAll();
                    return;
                }

                // Group state is saved before ClearAll wipes the rows, so that Regroup can later
                // restore the grouping on the new rows.
                table.SaveGroupsState();

                // Drawing is suspended while rows are cleared and re-added one at a time, and it
                // is resumed just before the final resort.
                table.SuspendDrawing = true;
                table.ClearAll();

                var trades = this.tradesFromExternalSource;

                // The list is used up by this call. Any later PopulateTable call without a new
                // Populate takes the null branch and leaves the table empty.
                this.tradesFromExternalSource = null;

                // The inherited CheckTradesAmount may return a different list, and only that
                // result is added to the table.
                trades = CheckTradesAmount(trades);

                foreach (var trade in trades)
                {
                    Instance_TradeAdded(trade);
                }

                // Regroup runs after all rows are added, so the saved group state applies to the
                // full set of trades.
                table.Regroup();

                table.SuspendDrawing = false;
                table.Resort();
            }
            catch (Exception ex)
            {
                // Any exception is logged and not rethrown, so a failed rebuild leaves the panel
                // open with whatever rows were added before the failure.
                Core.Instance.Loggers.Log(ex);
            }
        }
    }

    /// <summary>
    /// Table row for a single Trade held in DataObject. The TimeFormat set here is used only by the
    /// Time column.
    /// </summary>
    internal class TradesTableItem : TableItem
    {
        /// <summary>
        /// Matches the Time column's place in ColumnsDefinition (position 24) and the case 24 in
        /// GetCellValue, so it must change if columns are inserted before it.
        /// </summary>
        public static int TIME_COLUMN_INDEX = 24;
        public string TimeFormat { get; set; }

        public TradesTableItem() { }
        public TradesTableItem(Trade trade, string timeFormat)
        {
            DataObject = trade;
            this.TimeFormat = timeFormat;
        }

        /// <summary>
        /// A column's index is its position in this list, and GetCellValue's switch depends on that
        /// order. MenuIndex values do not follow the list: Exchange at 450 sits between Description
        /// (400) and Symbol type (500), and Date and Time (201, 202) follow Date/Time (200). A new
        /// list is built on every read.
        /// </summary>
        public override List<TableColumnDefinition> ColumnsDefinition =>
            new List<TableColumnDefinition>
            {
                new TableColumnDefinition(loc.key("Account"), TableComparingType.Text, 70, autoSize:true, autoFill:false) {AllowGrouping = true, HeaderToolTip = loc.key("Account name"), MenuIndex = 100,},
                new TableColumnDefinition(loc.key("Date/Time"), TableComparingType.Time, 70, autoSize:true, autoFill:false) {HeaderToolTip = loc.key("The date/time when trade was executed"),MenuIndex = 200 ,},



                new TableColumnDefinition(loc.key("Symbol"), TableComparingType.Text, 70, autoSize:true, autoFill:false){AllowGrouping = true, HeaderToolTip = loc.key("Symbol name"),MenuIndex = 300},
                new TableColumnDefinition(loc.key("Description"), TableComparingType.Text, 70, autoSize:true, autoFill:false){Visible = false, AllowGrouping = true, HeaderToolTip = loc.key("The description of the symbol"),MenuIndex = 400},
                new TableColumnDefinition(loc.key("Symbol type"), TableComparingType.Text, 70, autoSize:true, autoFill:false){Visible = false, AllowGrouping = true, HeaderToolTip = loc.key("Symbol’s asset class"),MenuIndex = 500},
                new TableColumnDefinition(loc.key("Expiration date"), TableComparingType.Time, 70, autoSize:true, autoFill:false){Visible = false, AllowGrouping = true, HeaderToolTip = loc.key("Expiration date of derivative symbol"),MenuIndex = 600},
                new TableColumnDefinition(loc.key("Strike price"), TableComparingType.Numeric, 70, autoSize:true, autoFill:false){Visible = false, HeaderToolTip = loc.key("Option’s strike price"),MenuIndex = 700},

                new TableColumnDefinition(loc.key("Side"), TableComparingType.Text, 70, autoSize:true, autoFill:false){AllowGrouping = true, HeaderToolTip = loc.key("The direction of the trade"),MenuIndex = 800},
                new TableColumnDefinition(loc.key("Order type"), TableComparingType.Text, 70, autoSize:true, autoFill:false){AllowGrouping = true, HeaderToolTip = loc.key("The type of the order"),MenuIndex = 900},

                new TableColumnDefinition(loc.key("Quantity"), TableComparingType.Numeric, 70, autoSize:true, autoFill:false){HeaderToolTip = loc.key("Trade’s quantity"),MenuIndex = 1000},
                new TableColumnDefinition(loc.key("Price"), TableComparingType.Numeric, 70, autoSize:true, autoFill:false){HeaderToolTip = loc.key("Trade’s price"), MenuIndex = 1100,},
                new TableColumnDefinition(loc.key("Gross P/L"), TableComparingType.Numeric, 70, autoSize:true, autoFill:false){HeaderToolTip = loc.key("Trade’s profit/loss value, without fee/commission applying"),MenuIndex = 1200},
                new TableColumnDefinition(loc.key("Fee"), TableComparingType.Numeric, 70, autoSize:true, autoFill:false){HeaderToolTip = loc.key("Fee value"),MenuIndex = 1300},
                new TableColumnDefinition(loc.key("Net P/L"), TableComparingType.Numeric, 70, autoSize:true, autoFill:false){HeaderToolTip = loc.key("Trade’s profit/loss value that includes fee/commission"),MenuIndex = 1400},
                new TableColumnDefinition(loc.key("Trade value"), TableComparingType.Numeric, 70, autoSize:true, autoFill:false){Visible = false, HeaderToolTip = loc.key("Intrinsic value of the trade"),MenuIndex = 1500},

                new TableColumnDefinition(loc.key("Trade ID"), TableComparingType.Text, 70, autoSize:true, autoFill:false){Visible = false, HeaderToolTip = loc.key("ID of the trade"),MenuIndex = 1600},
                new TableColumnDefinition(loc.key("Order ID"), TableComparingType.Text, 70, autoSize:true, autoFill:false){Visible = false, HeaderToolTip = loc.key("ID of the order"),MenuIndex = 1700},
                new TableColumnDefinition(loc.key("Position ID"), TableComparingType.Text, 70, autoSize:true, autoFill:false){Visible = false, HeaderToolTip = loc.key("ID of the position"),MenuIndex = 1800},
                new TableColumnDefinition(loc.key("Connection name"), TableComparingType.Text, 70, autoSize:true, autoFill:false){ AllowGrouping = true, HeaderToolTip = loc.key("The name of connection"), MenuIndex = 1900},
                new TableColumnDefinition(loc.key("Comment"), TableComparingType.Text, 70, autoSize:true, autoFill:false){Visible = false, AllowGrouping = false, HeaderToolTip = loc.key("Trade's comment"), MenuIndex = 2000},

                new TableColumnDefinition(loc.key("Exchange"), TableComparingType.Text, 70, autoSize:true, autoFill:false){AllowGrouping = true, Visible = false, HeaderToolTip = loc.key("Exchange name"), MenuIndex = 450},
                new TableColumnDefinition(loc.key("Gross P/L,ticks"), TableComparingType.Numeric, 70, autoSize:true, autoFill:false){Visible = false, HeaderToolTip = loc.key("Current profit/loss value, presented in number of price ticks"), MenuIndex = 1450},
                new TableColumnDefinition(loc.key("Gross P/L(Qty),ticks"), TableComparingType.Numeric, 70, autoSize:true, autoFill:false){Visible = false, HeaderToolTip = loc.key("Current profit/loss value multiplied by the quantity, presented in number of price ticks"), MenuIndex = 1455},
                new TableColumnDefinition(loc.key("Date"), TableComparingType.Time, 70, autoSize:true, autoFill:false) {Visible = false, HeaderToolTip = loc.key("The date when trade was executed"),MenuIndex = 201 },
                new TableColumnDefinition(loc.key("Time"), TableComparingType.Time, 70, autoSize:true, autoFill:false) {Visible = false, HeaderToolTip = loc.key("The time when trade was executed"),MenuIndex = 202 },
                new TableColumnDefinition(loc.key("Underlier"), TableComparingType.Text, 70, autoSize:true, autoFill:false){Visible = false, AllowGrouping = true, HeaderToolTip = loc.key("Underlier name"),MenuIndex = 301},
            };


        /// <summary>
        /// Returns the column's raw value, used for sorting, together with its display text. Each
        /// case expects DataObject to be a Trade, and most of them dereference it without a null
        /// check. A column index with no case returns (null, null).
        /// </summary>
        public override (object value, string formatted) GetCellValue(int columnIndex, bool RequireFormattedValue = true, bool showUnit = true)
        {
            var trade = (DataObject as Trade);

            string formattedValue = null;
            object value = null;

            switch (columnIndex)
            {
                case 0:     //Account
                    value = trade.Account;
                    // With account hiding turned on, the raw value stays the Account object and
                    // only the displayed name goes through ProcessAccountName.
                    if (Application.Instance.PrivacySettings.HideAccountName)
                        formattedValue = Application.Instance.PrivacySettings.ProcessAccountName(trade.Account.GetCurrentName());
                    else
                        formattedValue = trade.Account.GetCurrentName();
                    break;
                case 1:     //Date/Time
                    // An unset DateTime is shown as blank, but the raw value still carries the
                    // default DateTime for sorting.
                    if (trade.DateTime == default)
                        formattedValue = string.Empty;
                    else
                        formattedValue = Core.Instance.TimeUtils.GetFormatedDateTime(Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(trade.DateTime));
                    value = trade.DateTime;
                    break;

                case 2:     //Symbol
                    value = (DataObject as Trade).Symbol.Name;
                    break;
                case 3:     //Description
                    value = (DataObject as Trade).Symbol.Description;
                    break;
                case 4:     //Symbol Type
                    value = (DataObject as Trade).Symbol.SymbolType;
                    break;
                case 5:     //Symbol ExpirationDate
                    if ((DataObject as Trade).Symbol.ExpirationDate == default)
                        formattedValue = string.Empty;
                    else
                        formattedValue = Core.Instance.TimeUtils.GetFormatedDateTime((Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone((DataObject as Trade).Symbol.ExpirationDate)));
                    // The raw value is only the date part, while the displayed text is the full
                    // converted date/time, so sorting ignores the time of day.
                    value = (DataObject as Trade).Symbol.ExpirationDate.Date;
                    break;
                case 6:     //Symbol StrikePrice
                    // A strike of 0 is shown blank. Any other strike has no formatted text here
                    // and is shown through the value.ToString fallback at the end.
                    if ((DataObject as Trade).Symbol.StrikePrice == 0)
                        formattedValue = string.Empty;
                    value = (DataObject as Trade).Symbol.StrikePrice;
                    break;


                case 7:     //Side
                    value = (DataObject as Trade).Side;
                    break;
                case 8:     //Order type
                    value = trade.OrderTypeId;
                    // An empty order type id is shown blank. Otherwise OrderType.Format formats it
                    // using the trade's connection.
                    formattedValue = string.IsNullOrEmpty(trade.OrderTypeId) ? string.Empty : OrderType.Format(trade.OrderTypeId, trade.ConnectionId);
                    break;


                case 9:     //Quantity
                    // Quantity is signed by side: a Buy of 3 becomes 3, and any other side of 3
                    // becomes -3. The signed number is used for both the value and the formatted
                    // text.
                    var quantity = (DataObject as Trade).Side == Side.Buy ? trade.Quantity : -trade.Quantity;
                    value = quantity;
                    formattedValue = (DataObject as Trade).Symbol.FormatQuantity(quantity, Application.Instance.NeedDisplayQuantityInLots((DataObject as Trade).Symbol.SymbolType));
                    break;
                case 10:    //Price
                    value = trade.Price;
                    formattedValue = (DataObject as Trade).Symbol.FormatPrice(trade.Price);
                    break;
                case 11:    //GrossPnl
                    // A missing or NaN P/L is shown blank, and GetDefaultValueForColumn supplies
                    // its sort value. Fee (12) and Net P/L (13) use the same pattern.
                    if (trade.GrossPnl is null || double.IsNaN(trade.GrossPnl.Value))
                    {
                        formattedValue = string.Empty;
                        value = GetDefaultValueForColumn(columnIndex);
                    }
                    else
                    {
                        formattedValue = trade.GrossPnl.Format(showUnit);
                        value = trade.GrossPnl.Value;
                    }
                    break;
                case 12:    //Fee
                    if (trade.Fee is null || double.IsNaN(trade.Fee.Value))
                    {
                        formattedValue = string.Empty;
                        value = GetDefaultValueForColumn(columnIndex);
                    }
                    else
                    {
                        formattedValue = trade.Fee.Format(showUnit);
                        value = trade.Fee.Value;
                    }
                    break;
                case 13:    //NetPnl
                    if (trade.NetPnl is null || double.IsNaN(trade.NetPnl.Value))
                    {
                        formattedValue = string.Empty;
                        value = GetDefaultValueForColumn(columnIndex);
                    }
                    else
                    {
                        formattedValue = trade.NetPnl.Format(showUnit);
                        value = trade.NetPnl.Value;
                    }
                    break;
                case 14:    //TradeValue
                    double tradeValue = (DataObject as Trade).Symbol.CalculateValue((DataObject as Trade).Side, trade.Price, trade.Quantity);
                    // If the symbol has no quoting currency, the value is formatted with maximum
                    // price precision and no currency unit.
                    formattedValue = (DataObject as Trade).Symbol.QuotingCurrency?.FormatPriceWithCurrency(tradeValue, showUnit) ??
                                     tradeValue.FormatPriceWithMaxPrecision();
                    value = tradeValue;
                    break;

                case 15:    //TradeId
                    value = (DataObject as Trade).Id;
                    break;
                case 16:    //OrderId
                    value = trade.OrderId;
                    break;
                case 17:    //PositionId
                    value = trade.PositionId;
                    break;
                case 18:    //Connection
                    // Looks up the connection by the trade's ConnectionId with the Connections
                    // indexer, and uses its Name.
                    value = Core.Instance.Connections[(DataObject as Trade).ConnectionId].Name;
                    break;
                case 19:     //Comment
                    value = (DataObject as Trade).Comment;
                    break;

                case 20:    //Exchange
                    value = (DataObject as Trade).Symbol?.Exchange?.ExchangeName ?? string.Empty;
                    break;
                case 21:
                    // Blank if there is no gross P/L or symbol, or if the symbol's LotSize is NaN.
                    // A NaN price gives a NaN tick count.
                    if (trade.GrossPnl is null || (DataObject as Trade).Symbol is null || double.IsNaN((DataObject as Trade).Symbol.LotSize))
                    {
                        formattedValue = string.Empty;
                        value = GetDefaultValueForColumn(columnIndex);
                    }
                    else
                    {
                        // Ticks per unit of quantity: with a gross P/L of 50, a tick cost of 12.5
                        // and a quantity of 2, the result is 50 / 12.5 / 2 = 2 ticks.
                        double ticksCount = !double.IsNaN(trade.Price) ? (trade.GrossPnl.Value / (DataObject as Trade).Symbol.GetTickCost(trade.Price)) / trade.Quantity : double.NaN;

                        value = ticksCount;
                        formattedValue = showUnit ? (DataObject as Trade).Symbol.FormatOffset(ticksCount, "ticks") : (DataObject as Trade).Symbol.FormatOffset(ticksCount, string.Empty);
                    }
                    break;
                case 22:
                    if (trade.GrossPnl is null || (DataObject as Trade).Symbol is null || double.IsNaN((DataObject as Trade).Symbol.LotSize))
                    {
                        formattedValue = string.Empty;
                        value = GetDefaultValueForColumn(columnIndex);
                    }
                    else
                    {
                        // Same as column 21 but without dividing by quantity: 50 / 12.5 = 4 ticks.
                        double ticksCount = !double.IsNaN(trade.Price) ? (trade.GrossPnl.Value / (DataObject as Trade).Symbol.GetTickCost(trade.Price)) : double.NaN;

                        value = ticksCount;
                        formattedValue = showUnit ? (DataObject as Trade).Symbol.FormatOffset(ticksCount, "ticks") : (DataObject as Trade).Symbol.FormatOffset(ticksCount, string.Empty);
                    }
                    break;
                case 23:     //Date
                    if (trade.DateTime == default)
                        formattedValue = string.Empty;
                    else
                        formattedValue = Core.Instance.TimeUtils.GetFormatedDate(Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(trade.DateTime));
                    value = trade.DateTime;
                    break;
                case 24:     //Time
                    if (trade.DateTime == default)
                        formattedValue = string.Empty;
                    else
                    {
                        var tradeDateTime = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(trade.DateTime);
                        // The time text uses TimeFormat with the platform culture. A null
                        // TimeFormat falls back to the general DateTime format.
                        formattedValue = tradeDateTime.ToString(this.TimeFormat, Core.Instance.TimeUtils.CultureInfo);
                    }
                    value = trade.DateTime;
                    break;
                case 25:    //Underlier
                    // The raw value is Symbol.Root, and a null or empty root is shown blank.
                    value = (DataObject as Trade).Symbol.Root;
                    if (string.IsNullOrEmpty((DataObject as Trade).Symbol.Root))
                        formattedValue = string.Empty;
                    else
                        formattedValue = ((DataObject as Trade).Symbol.Root);
                    break;
            }

            // Columns that set only a value, such as Symbol or Trade ID, get their text from
            // value.ToString. No text is produced when RequireFormattedValue is false or the value
            // is null.
            if (RequireFormattedValue && formattedValue is null && value != null)
                formattedValue = value.ToString();

            return (value, formattedValue);
        }

        /// <summary>
        /// Null when DataObject is not a Trade.
        /// </summary>
        public override Symbol CurrentSymbol => (DataObject as Trade)?.Symbol;
    }
}
