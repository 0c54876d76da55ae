/*
 * Supplies the rows of a watchlist table, one per trading symbol. A fixed static list of 53 column
 * definitions is paired with GetCellValue, which maps a column's index to a raw value plus display
 * text, built from the row's symbol, an optional spot symbol, cached position data, the user's
 * comment or the shared alert count. PopulateSymbol resolves the symbol through Core, looks up a
 * spot symbol for futures, and hooks trade, quote, day bar and mark events, each of which just
 * calls OnUpdate. Dispose unhooks those events. Recalculate refreshes the position quantity and
 * PnL on its own schedule. A static handler, attached once in the static constructor, rebuilds a
 * per-symbol count of active alert monitors that is shared by every row.
 */
namespace WatchlistPanel
{
    using System;
    using System.Collections.Generic;
    using System.Linq;

    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions.Models;
    using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;
    using TradingPlatform.PresentationLayer.Plugins.WatchlistPanel;
    using TradingPlatform.PresentationLayer.Renderers.Table;

    /// <summary>
    /// Represents a row inside a table.
    /// </summary>
    /// <seealso cref="TradingPlatform.PresentationLayer.Renderers.Table.TableItem" />
    /// <seealso cref="IComment" />
    internal class WatchListTableItem : TableItem, IComment
    {
        /// <summary>
        /// The column symbol index position.
        /// </summary>
        internal const int SYMBOL_COLUMN_INDEX = 0;

        /// <summary>
        /// The column comment index position.
        /// </summary>
        internal const int COMMENT_COLUMN_INDEX = 26;

        /// <summary>
        /// The button 1 column index value
        /// </summary>
        internal const int ACTION1_COLUMN_INDEX = 30;

        /// <summary>
        /// The button 2 column index value
        /// </summary>
        internal const int ACTION2_COLUMN_INDEX = 31;

        /// <summary>
        /// The button 3 column index value
        /// </summary>
        internal const int ACTION3_COLUMN_INDEX = 32;

        /// <summary>
        /// The active alert monitor column index position.
        /// </summary>
        internal const int ACTIVE_ALERT_MONITOR_COLUMN_INDEX = 52;

        /// <summary>
        /// The abbreviate volumes
        /// </summary>
        public static bool AbbreviateVolumes;

        /// <summary>
        /// The columns definition.
        /// </summary>
        private static readonly List<TableColumnDefinition> columnsDefinition = new ()
        {
            new (loc.key("Symbol"), TableComparingType.Text)
            {
                // Each entry's position in this list is the column index that GetCellValue
                // switches on, so Symbol is 0 and Active alerts, the last of the 53 entries, is
                // 52. The index constants above must match these positions. MenuIndex only orders
                // the column menu, which is why later entries use values such as 950 or 1310 that
                // slot them between earlier columns.
                HeaderToolTip = loc.key("Symbol name"),
                Width = 150,
                MenuIndex = 100
            },
            new (loc.key("Description"), TableComparingType.Text)
            {
                Visible = false,
                HeaderToolTip = loc.key("The description of the symbol"),
                MenuIndex = 200
            },
            new (loc.key("Symbol type"), TableComparingType.Text)
            {
                Visible = false,
                AllowGrouping = true,
                HeaderToolTip = loc.key("Symbol’s asset class"),
                MenuIndex = 300
            },
            new (loc.key("Expiration date"), TableComparingType.DateTime)
            {
                Visible = false,
                AllowGrouping = true,
                HeaderToolTip = loc.key("Expiration date of derivative symbol"),
                MenuIndex = 400
            },
            new (loc.key("Strike price"), TableComparingType.Numeric)
            {
                Visible = false,
                HeaderToolTip = loc.key("Option’s strike price"),
                MenuIndex = 500
            },
            new (loc.key("Exchange"), TableComparingType.Text)
            {
                Visible = false,
                AllowGrouping = true,
                HeaderToolTip = loc.key("The exchange of the symbol"),
                MenuIndex = 600
            },
            new (loc.key("Last"), TableComparingType.Numeric)
            {
                HeaderToolTip = loc.key("The last tradable price"),
                MenuIndex = 700
            },
            new (loc.key("Last size"), TableComparingType.Numeric)
            {
                Visible = false,
                HeaderToolTip = loc.key("The last tradable size"),
                MenuIndex = 800
            },
            new (loc.key("Last date/time"), TableComparingType.DateTime)
            {
                Visible = false,
                HeaderToolTip = loc.key(" Date/Time of the last trade"),
                MenuIndex = 900
            },
            new (loc.key("Bid"), TableComparingType.Numeric)
            {
                HeaderToolTip = loc.key("Current bid price"),
                MenuIndex = 1000
            },
            new (loc.key("Bid size"), TableComparingType.Numeric)
            {
                Visible = false,
                HeaderToolTip = loc.key("Current bid size"),
                MenuIndex = 1100
            },
            new (loc.key("Ask"), TableComparingType.Numeric)
            {
                HeaderToolTip = loc.key("Current ask price"),
                MenuIndex = 1200
            },
            new (loc.key("Ask size"), TableComparingType.Numeric)
            {
                Visible = false,
                HeaderToolTip = loc.key("Current ask size"),
                MenuIndex = 1300
            },
            new (loc.key("Spread"), TableComparingType.Numeric)
            {
                Visible = false,
                HeaderToolTip = loc.key("The current difference between ask and bid prices"),
                MenuIndex = 1400
            },
            new (loc.key("Spread, %"), TableComparingType.Numeric)
            {
                Visible = false,
                HeaderToolTip = loc.key("The percentage value of spread"),
                MenuIndex = 1500
            },
            new (loc.key("Change"), TableComparingType.Numeric)
            {
                Visible = false,
                HeaderToolTip = loc.key("The difference between current price and previous close/settlement price"),
                MenuIndex = 1600
            },
            new (loc.key("Change, %"), TableComparingType.Numeric)
            {
                HeaderToolTip = loc.key("The percentage value of difference between current price and previous close/settlement price"),
                MenuIndex = 1700
            },
            new (loc.key("Open"), TableComparingType.Numeric)
            {
                Visible = false,
                HeaderToolTip = loc.key("Current day open price"),
                MenuIndex = 1800
            },
            new (loc.key("High"), TableComparingType.Numeric)
            {
                Visible = false,
                HeaderToolTip = loc.key("Current day high price"),
                MenuIndex = 1900
            },
            new (loc.key("Low"), TableComparingType.Numeric)
            {
                Visible = false,
                HeaderToolTip = loc.key("Current day low price"),
                MenuIndex = 2000
            },
            new (loc.key("Prev. close"), TableComparingType.Numeric)
            {
                Visible = false,
                HeaderToolTip = loc.key("Previous day close price"),
                MenuIndex = 2100
            },
            new (loc.key("Prev. settlement"), TableComparingType.Numeric)
            {
                Visible = false,
                HeaderToolTip = loc.key("Previous day settlement price, applicable for derivatives"),
                MenuIndex = 2200
            },
            new (loc.key("Volume"), TableComparingType.Numeric)
            {
                HeaderToolTip = loc.key("Current day total volume"),
                MenuIndex = 2300
            },
            new (loc.key("Open interest"), TableComparingType.Numeric)
            {
                Visible = false,
                AllowGrouping = false,
                HeaderToolTip = loc.key("Open interest"),
                MenuIndex = 2400
            },
            new (loc.key("Trades"), TableComparingType.Long)
            {
                Visible = false,
                HeaderToolTip = loc.key("Current day number of trades"),
                MenuIndex = 2500
            },
            new (loc.key("Ticks"), TableComparingType.Numeric)
            {
                Visible = false,
                HeaderToolTip = loc.key("Current day number of price changes, applicable for asset classes that do not have real volume"),
                MenuIndex = 2600
            },
            new (loc.key("Comment"), TableComparingType.Text)
            {
                Visible = false,
                AllowGrouping = true,
                HeaderToolTip = loc.key("User’s comment"),
                MenuIndex = 2700
            },
            new (loc.key("Connection name"), TableComparingType.Text)
            {
                Visible = false,
                AllowGrouping = true,
                HeaderToolTip = loc.key("The name of symbol’s connection"),
                MenuIndex = 2800
            },
            new (loc.key("Last time"), TableComparingType.DateTime)
            {
                Visible = false,
                HeaderToolTip = loc.key("Time of the last trade"),
                MenuIndex = 950
            },
            new (loc.key("Update time"), TableComparingType.DateTime)
            {
                Visible = false,
                HeaderToolTip = loc.key("Time of the price update"),
                MenuIndex = 975
            },
            new (loc.key("Action 1"), TableComparingType.Text)
            {
                Visible = true,
                HeaderToolTip = loc.key(""),
                MenuIndex = 2800
            },
            new (loc.key("Action 2"), TableComparingType.Text)
            {
                Visible = false,
                HeaderToolTip = loc.key(""),
                MenuIndex = 2900
            },
            new (loc.key("Action 3"), TableComparingType.Text)
            {
                Visible = false,
                HeaderToolTip = loc.key(""),
                MenuIndex = 3000
            },
            new (loc.key("Average Traded Price"), TableComparingType.Numeric)
            {
                Visible = false,
                HeaderToolTip = loc.key("Average Traded Price"),
                MenuIndex = 2450
            },
            new (loc.key("Underlier"), TableComparingType.Text)
            {
                Visible = false,
                AllowGrouping = true,
                HeaderToolTip = loc.key("Underlier name"),
                MenuIndex = 3100
            },
            new (loc.key("Underlier price"), TableComparingType.Numeric)
            {
                Visible = false,
                HeaderToolTip = loc.key("Underlier price"),
                MenuIndex = 3200
            },
            new (loc.key("Cost of carry"), TableComparingType.Numeric)
            {
                Visible = false,
                HeaderToolTip = loc.key("Cost of carry"),
                MenuIndex = 3300
            },
            new(loc.key("Position Qty."), TableComparingType.Numeric)
            {
                Visible = false,
                HeaderToolTip = loc.key("Position quantity"),
                MenuIndex = 3400
            },
            new(loc.key("Position PnL"), TableComparingType.Numeric)
            {
                Visible = false,
                HeaderToolTip = loc.key("Position profit and loss"),
                MenuIndex = 3500
            },
            new (loc.key("Mark"), TableComparingType.Numeric)
            {
                Visible = false,
                HeaderToolTip = loc.key("Current mark price"),
                MenuIndex = 1310
            },
            new (loc.key("Mark size"), TableComparingType.Numeric)
            {
                Visible = false,
                HeaderToolTip = loc.key("Current mark size"),
                MenuIndex = 1320
            },
            new (loc.key("Funding rate, %"), TableComparingType.Numeric)
            {
                Visible = false,
                HeaderToolTip = loc.key("Funding rate, %"),
                MenuIndex = 2410
            },
            new (loc.key("Quote asset volume"), TableComparingType.Numeric)
            {
                Visible = false,
                HeaderToolTip = loc.key("Quote asset volume"),
                MenuIndex = 2310
            },
            new (loc.key("Range Value"), TableComparingType.Numeric)
            {
                Visible = false,
                HeaderToolTip = loc.key("Calculates the currency value of the range"),
                MenuIndex = 1710
            },
            new (loc.key("Tick Range"), TableComparingType.Numeric)
            {
                Visible = false,
                HeaderToolTip = loc.key("Calculates the range in ticks"),
                MenuIndex = 1720
            },
            new (loc.key("Range"), TableComparingType.Numeric)
            {
                Visible = false,
                HeaderToolTip = loc.key("Calculates the range"),
                MenuIndex = 1730
            },
            new (loc.key("Change Value"), TableComparingType.Numeric)
            {
                Visible = false,
                HeaderToolTip = loc.key("Calculates the currency value of the change"),
                MenuIndex = 1740
            },
            new (loc.key("Tick Change"), TableComparingType.Numeric)
            {
                Visible = false,
                HeaderToolTip = loc.key("Calculates the change in ticks"),
                MenuIndex = 1750
            },
            new (loc.key("Tick size"), TableComparingType.Numeric)
            {
                Visible = false,
                HeaderToolTip = loc.key("Tick size"),
                MenuIndex = 1760
            },
            new (loc.key("Tick cost"), TableComparingType.Numeric)
            {
                Visible = false,
                HeaderToolTip = loc.key("Tick cost"),
                MenuIndex = 1770
            },
            new (loc.key("FR countdown"), TableComparingType.Text)
            {
                Visible = false,
                HeaderToolTip = loc.key("FR countdown"),
                MenuIndex = 2412
            },
            new (loc.key("FR Time"), TableComparingType.DateTime)
            {
                Visible = false,
                HeaderToolTip = loc.key("Funding rate, time"),
                MenuIndex = 2411
            },
            new (loc.key("Active alerts"), TableComparingType.Integer)
            {
                Visible = true,
                HeaderToolTip = loc.key("Count of active alerts"),
                MenuIndex = 3010
            }
        };

        /// <summary>
        /// Associates the button position with their respective actions
        /// </summary>
        private readonly WatchlistPanelButtonAction[] WatchlistButtonActions;

        /// <summary>
        /// The custom spot symbol used for calculating derivative columns such as spreads
        /// </summary>
        private Symbol customSpotSymbol;

        /// <summary>
        /// The current symbol's position quantity on account's provider. <see cref="double.NaN"/> if no position exists.
        /// </summary>
        private double positionQuantity;

        /// <summary>
        /// The current symbol's PnL on account's provider. <c>null</c> if no position exists.
        /// </summary>
        private PnLItem positionPnl;

        /// <summary>
        /// The amount of outstanding alert monitors per <see cref="Symbol"/>.
        /// </summary>
        private static Dictionary<Symbol, int> activeAlertMonitorsCountCache = new ();

        /// <summary>
        /// Gets the columns definition.
        /// </summary>
        /// <value>The columns definition.</value>
        public override List<TableColumnDefinition> ColumnsDefinition => columnsDefinition;

        /// <summary>
        /// Gets or sets the current symbol.
        /// </summary>
        /// <value>The symbol.</value>
        public override Symbol CurrentSymbol
        {
            // The symbol is stored as the base DataObject, so this cast and the casts in
            // GetCellValue, PopulateSymbol and Dispose all read the same object.
            get => (Symbol)this.DataObject;
            set => this.DataObject = value;
        }

        /// <summary>
        /// Gets the watchlist item's additional info.
        /// </summary>
        /// <value>The watchlist item's additional info.</value>
        public WatchlistTableItemAdditionalInfo AdditionalInfo { get; }

        /// <summary>
        /// Gets the comment.
        /// </summary>
        /// <value>The comment.</value>
        public string Comment
        {
            // An empty comment is reported as null, the same as a missing AdditionalInfo, so
            // callers only ever see null or non-empty text.
            get => this.AdditionalInfo is not null &&
                   !string.IsNullOrEmpty(this.AdditionalInfo.Comment)
                ? this.AdditionalInfo.Comment
                : null;
            set
            {
                // Without AdditionalInfo there is nowhere to keep the text, so the assignment is
                // silently dropped and the getter keeps returning null.
                if (this.AdditionalInfo is not null)
                {
                    this.AdditionalInfo.Comment = value;
                }
            }
        }

        /// <summary>
        /// WatchListTableItem constructor.
        /// </summary>
        static WatchListTableItem()
        {
            // Runs once per type, not per row. The handler is static and writes the static cache,
            // so all rows read the same alert counts whenever column 52 is read.
            TradingPlatform.PresentationLayer.Plugins.Application.Instance.Alerts.Updated += AlertsOnUpdated;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="WatchListTableItem" /> class.
        /// </summary>
        public WatchListTableItem() => this.UseUniqueIdFromDataObject = false;

        /// <summary>
        /// Initializes a new instance of the <see cref="WatchListTableItem" /> class.
        /// </summary>
        /// <param name="symbol">The symbol.</param>
        public WatchListTableItem(Symbol symbol,
            WatchlistTableItemAdditionalInfo additionalInfo,
            WatchlistPanelButtonAction[] watchlistButtonActions)
            : this()
        {
            // The symbol set here may be replaced by PopulateSymbol with the instance Core
            // resolves. No events are hooked until PopulateSymbol runs.
            this.DataObject = symbol;
            this.AdditionalInfo = additionalInfo;
            // GetCellValue reads entries 0, 1 and 2 of this array for the three action columns, so
            // the array must hold at least three actions when those columns are read.
            this.WatchlistButtonActions = watchlistButtonActions;
            // NaN marks "no position known": column 37 shows blank text for it until Recalculate
            // finds a position.
            this.positionQuantity = double.NaN;
        }

        /// <summary>
        /// Populates the symbols.
        /// </summary>
        public void PopulateSymbol()
        {
            // The row's current symbol is replaced by the one Core returns for the same symbol
            // info. Events and values are then taken from that resolved instance.
            var symbol = this.DataObject as Symbol;
            symbol = Core.Instance.GetSymbol(symbol.CreateInfo());
            this.DataObject = symbol;

            // A fake symbol has no live data, so its handlers, and any spot handlers still
            // attached, are removed instead of being added.
            if (symbol.State == BusinessObjectState.Fake)
            {
                this.Unsubscribe(symbol);
            }
            else
            {
                // Only futures look up a spot symbol. It must be assigned before Subscribe runs,
                // because Subscribe hooks the spot events only when this field is set. Columns 34
                // to 36 use the spot symbol.
                if (symbol.SymbolType == SymbolType.Futures)
                {
                    this.customSpotSymbol = this.GetSpot(symbol);
                }

                this.Subscribe(symbol);
            }

            // Forces one redraw even if no market event arrives, so the row reflects the newly
            // resolved symbol right away.
            this.OnUpdate();
        }

        /// <summary>
        /// Gets the watchlist row cell value based on the columns' index.
        /// </summary>
        /// <param name="columnIndex">Index of the column.</param>
        /// <param name="requireFormattedValue">Whether the formatted value is required</param>
        /// <returns>(value, formattedValue).</returns>
        public override (object, string) GetCellValue(
            int columnIndex,
            bool requireFormattedValue = true,
            bool showUnit = true)
        {
            // Returns a pair: the raw value for the column and the text to display. The text stays
            // null when nothing sets it and the caller did not ask for it.
            var symbol = (Symbol)this.DataObject;
            string formattedValue = null;
            object value = null;

            // A row with no symbol yields (null, null) for every column, including the comment and
            // alert columns.
            if (symbol is null)
            {
                return (value, formattedValue);
            }

            // The case numbers are positions in columnsDefinition. An index with no case leaves
            // both parts null, or falls to ToString below.
            switch (columnIndex)
            {
                case 0:
                    value = symbol.Name;
                    break;

                case 1:
                    value = symbol.Description;
                    break;

                case 2:
                    value = symbol.SymbolType;
                    break;

                case 3:
                    // The default DateTime stands for "no expiration", so it shows blank text
                    // while the raw default date is still returned.
                    formattedValue = symbol.ExpirationDate == default
                        ? string.Empty
                        : Core.Instance.TimeUtils.GetFormatedDate(symbol.ExpirationDate);
                    value = symbol.ExpirationDate;
                    break;

                case 4:
                    // A strike of 0 shows blank text. Any other strike leaves the text null, so
                    // the fallback after the switch prints it with plain ToString rather than
                    // price formatting.
                    if (symbol.StrikePrice == 0d)
                    {
                        formattedValue = string.Empty;
                    }

                    value = symbol.StrikePrice;

                    break;

                case 5:
                    // Either a missing exchange or a missing name gives a null value. The fallback
                    // then leaves the text null too.
                    value = symbol?.Exchange?.ExchangeName;
                    break;

                case 6:
                    // NaN means no price has arrived yet and shows blank. Otherwise the symbol's
                    // own price formatting applies its tick precision.
                    formattedValue = double.IsNaN(symbol.Last) ? string.Empty : symbol.FormatPrice(symbol.Last);
                    value = symbol.Last;
                    break;

                case 7:
                    // Quantities are shown in lots when the application says so for this symbol
                    // type. The static AbbreviateVolumes flag, shared by all rows, decides whether
                    // large sizes are shortened.
                    formattedValue = double.IsNaN(symbol.LastSize)
                        ? string.Empty
                        : symbol.FormatQuantity(
                            symbol.LastSize,
                            TradingPlatform.PresentationLayer.Plugins.Application.Instance.NeedDisplayQuantityInLots(symbol.SymbolType),
                            AbbreviateVolumes);
                    value = symbol.LastSize;
                    break;

                case 8:
                    // The stored trade time is converted from UTC to the user's selected time zone
                    // for display only. The raw value returned stays the original UTC time.
                    formattedValue = symbol.LastDateTime == default
                        ? string.Empty
                        : Core.Instance.TimeUtils.GetFormatedDateTime(
                            Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(
                                symbol.LastDateTime));
                    value = symbol.LastDateTime;
                    break;

                case 9:
                    formattedValue = double.IsNaN(symbol.Bid) ? string.Empty : symbol.FormatPrice(symbol.Bid);
                    value = symbol.Bid;
                    break;

                case 10:
                    formattedValue = double.IsNaN(symbol.BidSize)
                        ? string.Empty
                        : symbol.FormatQuantity(
                            symbol.BidSize,
                            TradingPlatform.PresentationLayer.Plugins.Application.Instance.NeedDisplayQuantityInLots(symbol.SymbolType),
                            AbbreviateVolumes);
                    value = symbol.BidSize;
                    break;

                case 11:
                    formattedValue = double.IsNaN(symbol.Ask) ? string.Empty : symbol.FormatPrice(symbol.Ask);
                    value = symbol.Ask;
                    break;

                case 12:
                    formattedValue = double.IsNaN(symbol.AskSize)
                        ? string.Empty
                        : symbol.FormatQuantity(
                            symbol.AskSize,
                            TradingPlatform.PresentationLayer.Plugins.Application.Instance.NeedDisplayQuantityInLots(symbol.SymbolType),
                            AbbreviateVolumes);
                    value = symbol.AskSize;
                    break;

                case 13:
                    var spread = symbol.Spread;
                    // Spread uses the generic number format, not the symbol's price format.
                    formattedValue = double.IsNaN(spread) ? string.Empty : spread.Format();
                    value = spread;
                    break;

                case 14:
                    var spreadPercentage = symbol.SpreadPercentage;
                    formattedValue = double.IsNaN(spreadPercentage) ? string.Empty : spreadPercentage.Format(precision: 2);
                    value = spreadPercentage;
                    break;

                case 15:
                    var change = symbol.Change;
                    // Change is formatted as a price, so it uses the same precision as Last.
                    formattedValue = double.IsNaN(change) ? string.Empty : symbol.FormatPrice(symbol.Change);
                    value = change;
                    break;

                case 16:
                    var percentage = symbol.ChangePercentage;
                    if (double.IsNaN(percentage))
                    {
                        formattedValue = string.Empty;
                    }
                    else
                    {
                        // Tiny negative values are rounded to zero so they don't display as a
                        // negative zero. For example, -0.004 becomes 0 and shows "0.00". The raw
                        // value returned also becomes 0, because percentage is reused below.
                        if (percentage is < 0 and > -0.01)
                        {
                            percentage = 0;
                        }

                        formattedValue = percentage.Format(precision: 2);
                    }

                    value = percentage;
                    break;

                case 17:
                    formattedValue = double.IsNaN(symbol.Open) ? string.Empty : symbol.FormatPrice(symbol.Open);
                    value = symbol.Open;
                    break;

                case 18:
                    formattedValue = double.IsNaN(symbol.High) ? string.Empty : symbol.FormatPrice(symbol.High);
                    value = symbol.High;
                    break;

                case 19:
                    formattedValue = double.IsNaN(symbol.Low) ? string.Empty : symbol.FormatPrice(symbol.Low);
                    value = symbol.Low;
                    break;

                case 20:
                    formattedValue = double.IsNaN(symbol.PrevClose) ? string.Empty : symbol.FormatPrice(symbol.PrevClose);
                    value = symbol.PrevClose;
                    break;

                case 21:
                    formattedValue = double.IsNaN(symbol.PrevSettlement)
                        ? string.Empty
                        : symbol.FormatPrice(symbol.PrevSettlement);
                    value = symbol.PrevSettlement;
                    break;

                case 22:
                    // IsNanOrDefault blanks both NaN and zero, so a symbol with no traded volume
                    // today shows an empty cell rather than 0.
                    formattedValue = symbol.Volume.IsNanOrDefault()
                        ? string.Empty
                        : symbol.FormatQuantity(
                            symbol.Volume,
                            TradingPlatform.PresentationLayer.Plugins.Application.Instance.NeedDisplayQuantityInLots(symbol.SymbolType),
                            AbbreviateVolumes);
                    value = symbol.Volume;
                    break;

                case 23:
                    formattedValue = double.IsNaN(symbol.OpenInterest)
                        ? string.Empty
                        : symbol.FormatQuantity(
                            symbol.OpenInterest,
                            TradingPlatform.PresentationLayer.Plugins.Application.Instance.NeedDisplayQuantityInLots(symbol.SymbolType),
                            AbbreviateVolumes);
                    value = symbol.OpenInterest;
                    break;

                case 24:
                    // Zero counts show blank text, but the raw 0 is still returned.
                    formattedValue = symbol.Trades == 0 ? string.Empty : symbol.Trades.ToString();
                    value = symbol.Trades;
                    break;

                case 25:
                    formattedValue = symbol.Ticks == 0 ? string.Empty : symbol.Ticks.ToString();
                    value = symbol.Ticks;
                    break;

                case 26:
                    // Same rule as the Comment property: an empty comment is treated as none, and
                    // the column's default value is returned in its place.
                    if (this.AdditionalInfo != null &&
                        !string.IsNullOrEmpty(this.AdditionalInfo.Comment))
                    {
                        value = this.AdditionalInfo.Comment;
                    }
                    else
                    {
                        formattedValue = string.Empty;
                        value = this.GetDefaultValueForColumn(columnIndex);
                    }

                    break;

                case 27:
                    // The connection is looked up by the symbol's connection id. If that lookup
                    // yields null, the value is null and the text stays null as well.
                    value = Core.Instance.Connections[symbol.ConnectionId]?.Name;
                    break;

                case 28:
                    // Same source as column 8, but only the time of day is shown, in long time
                    // format.
                    formattedValue = symbol.LastDateTime == default
                        ? string.Empty
                        : Core.Instance.TimeUtils.GetFormatedLongTime(Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(symbol.LastDateTime));
                    value = symbol.LastDateTime;
                    break;

                case 29:
                    // The update time is the later of the last trade and the last quote. For
                    // example, with a trade at 10:00:01 and a quote at 10:00:03 it shows 10:00:03.
                    // With neither set it shows blank and the raw value is the default date.
                    if (symbol is not null && (symbol.LastDateTime != default || symbol.QuoteDateTime != default))
                    {
                        var updateTime = new DateTime(Math.Max(symbol.LastDateTime.Ticks, symbol.QuoteDateTime.Ticks));
                        value = updateTime;
                        formattedValue = Core.Instance.TimeUtils.GetFormatedLongTime(Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(updateTime));
                    }
                    else
                    {
                        formattedValue = string.Empty;
                        value = default(DateTime);
                    }

                    break;

                case 30:
                    // Action columns 30 to 32 show the localized code of the button action at
                    // positions 0 to 2 of the array passed to the constructor.
                    value = this.WatchlistButtonActions[0].LocalizedCode;
                    break;

                case 31:
                    value = this.WatchlistButtonActions[1].LocalizedCode;
                    break;

                case 32:
                    value = this.WatchlistButtonActions[2].LocalizedCode;
                    break;

                case 33:
                    formattedValue = double.IsNaN(symbol.AverageTradedPrice) ? string.Empty : symbol.FormatPrice(symbol.AverageTradedPrice);
                    value = symbol.AverageTradedPrice;
                    break;

                case 34:
                    // A futures row with a resolved spot shows the spot's name as its underlier.
                    // Every other row falls back to the symbol's Root.
                    if (this.customSpotSymbol != null)
                    {
                        value = this.customSpotSymbol.Name;
                        formattedValue = this.customSpotSymbol.Name;
                    }
                    else
                    {
                        value = symbol.Root;
                        formattedValue = string.IsNullOrEmpty(symbol.Root) ? string.Empty : symbol.Root;
                    }

                    break;

                case 35:
                    // The value is null, not NaN, when there is no spot symbol. The text is blank
                    // when the spot price is missing or zero.
                    value = this.customSpotSymbol?.Last;
                    formattedValue = this.customSpotSymbol != null && !this.customSpotSymbol.Last.IsNanOrDefault()
                        ? this.customSpotSymbol.FormatPrice(this.customSpotSymbol.Last)
                        : string.Empty;
                    break;

                case 36:
                    // Cost of carry is the future's last price minus the spot's last price. For
                    // example, 101.50 - 100.25 = 1.25, formatted with the future's precision. If
                    // either price is missing or zero, the value stays null and the text is blank.
                    if (this.customSpotSymbol != null && symbol != null &&
                        !this.customSpotSymbol.Last.IsNanOrDefault() && !symbol.Last.IsNanOrDefault())
                    {
                        var priceDiference = symbol.Last - this.customSpotSymbol.Last;
                        value = priceDiference;
                        formattedValue = symbol.FormatPrice(priceDiference);
                    }
                    else
                    {
                        formattedValue = string.Empty;
                    }

                    break;

                case 37:
                    // The quantity is signed by Recalculate, with buys positive and sells
                    // negative. It is never abbreviated, whatever AbbreviateVolumes says.
                    value = this.positionQuantity;
                    formattedValue = double.IsNaN(this.positionQuantity)
                        ? string.Empty
                        : symbol.FormatQuantity(this.positionQuantity, TradingPlatform.PresentationLayer.Plugins.Application.Instance.NeedDisplayQuantityInLots(symbol.SymbolType), false);
                    break;

                case 38:
                    // The PnL item is set by Recalculate. Without one, the column's default value
                    // is used with blank text.
                    if (this.positionPnl is null)
                    {
                        formattedValue = string.Empty;
                        value = this.GetDefaultValueForColumn(columnIndex);
                    }
                    else
                    {
                        // PnL formats itself, and showUnit is passed through from the caller.
                        formattedValue = this.positionPnl.Format(showUnit);
                        value = this.positionPnl.Value;
                    }

                    break;

                case 39:
                    formattedValue = double.IsNaN(symbol.Mark) ? string.Empty : symbol.FormatPrice(symbol.Mark);
                    value = symbol.Mark;
                    break;

                case 40:
                    formattedValue = double.IsNaN(symbol.MarkSize)
                        ? string.Empty
                        : symbol.FormatQuantity(
                            symbol.MarkSize,
                            TradingPlatform.PresentationLayer.Plugins.Application.Instance.NeedDisplayQuantityInLots(symbol.SymbolType),
                            AbbreviateVolumes);
                    value = symbol.MarkSize;
                    break;

                case 41:
                    // The funding rate is stored as a fraction and shown as a percent with five
                    // decimals. For example, 0.0001 becomes 0.01 and displays "0.01000". The raw
                    // value is scaled too, so the displayed and raw values agree.
                    formattedValue = double.IsNaN(symbol.FundingRate) ? string.Empty : $"{symbol.FundingRate * 100d:N5}";
                    value = symbol.FundingRate * 100d;
                    break;

                case 42:
                    formattedValue = symbol.QuoteAssetVolume.IsNanOrDefault()
                        ? string.Empty
                        : symbol.FormatQuoteAssetVolume(symbol.QuoteAssetVolume);
                    value = symbol.QuoteAssetVolume;
                    break;

                case 43:
                    // Columns 43 to 47 share one pattern. A NaN or zero result leaves the raw
                    // value null and the text blank. Otherwise the raw result is returned.
                    var rangeValueValue = symbol.GetRangeValue();

                    if (rangeValueValue.IsNanOrDefault())
                    {
                        formattedValue = string.Empty;
                    }
                    else
                    {
                        value = rangeValueValue;
                        formattedValue = symbol.FormatPrice(rangeValueValue);
                    }

                    break;

                case 44:
                    var tickRangeValue = symbol.GetTickRange();

                    if (tickRangeValue.IsNanOrDefault())
                    {
                        formattedValue = string.Empty;
                    }
                    else
                    {
                        // No text is set for tick counts here, so the fallback after the switch
                        // prints the raw number with ToString. Column 47 does the same.
                        value = tickRangeValue;
                    }

                    break;

                case 45:
                    var rangeValue = symbol.GetRange();

                    if (rangeValue.IsNanOrDefault())
                    {
                        formattedValue = string.Empty;
                    }
                    else
                    {
                        value = rangeValue;
                        formattedValue = symbol.FormatPrice(rangeValue);
                    }

                    break;

                case 46:
                    var changeValueValue = symbol.GetChangeValue();

                    if (changeValueValue.IsNanOrDefault())
                    {
                        formattedValue = string.Empty;
                    }
                    else
                    {
                        value = changeValueValue;
                        formattedValue = symbol.FormatPrice(changeValueValue);
                    }

                    break;

                case 47:
                    var tickChangValue = symbol.GetTickChange();

                    if (tickChangValue.IsNanOrDefault())
                    {
                        formattedValue = string.Empty;
                    }
                    else
                    {
                        value = tickChangValue;
                    }

                    break;

                case 48:
                    if (symbol.TickSize.IsNanOrDefault())
                    {
                        formattedValue = string.Empty;
                    }
                    else
                    {
                        value = symbol.TickSize;
                        // Tick size uses maximum precision, because the symbol's price format
                        // could round it away.
                        formattedValue = symbol.TickSize.FormatPriceWithMaxPrecision();
                    }

                    break;

                case 49:
                    // Price-quoted symbols show no tick cost. Others show the TickCost of the
                    // first entry in the variable tick list, or blank when the list or the entry
                    // is missing.
                    if (symbol.QuotingType == SymbolQuotingType.Price)
                    {
                        formattedValue = string.Empty;
                    }
                    else
                    {
                        var variableTick = symbol.VariableTickList?.FirstOrDefault()?.TickCost;
                        value = variableTick;
                        formattedValue = variableTick?.FormatPriceWithMaxPrecision() ?? string.Empty;
                    }

                    break;

                case 50:
                    if (symbol is not null && symbol.FundingTime.HasValue)
                    {
                        // The countdown is the funding time minus the current UTC time from Core.
                        // The hh:mm:ss pattern prints only the hours, minutes and seconds parts,
                        // so 1 hour 2 minutes 3 seconds shows "01:02:03".
                        var countdown = symbol.FundingTime.Value - Core.Instance.TimeUtils.DateTimeUtcNow;
                        value = countdown;
                        formattedValue = countdown.ToString(@"hh\:mm\:ss");
                    }
                    else
                    {
                        formattedValue = string.Empty;
                        value = default(TimeSpan);
                    }

                    break;
                case 51:
                    if (symbol is not null && symbol.FundingTime.HasValue)
                    {
                        // The UTC funding time is converted to the selected time zone, and both
                        // the raw value and the text use the converted time.
                        var fundingTime = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(symbol.FundingTime.Value);
                        value = fundingTime;
                        formattedValue = Core.Instance.TimeUtils.GetFormatedLongTime(fundingTime);
                    }
                    else
                    {
                        formattedValue = string.Empty;
                        value = default(TimeSpan);
                    }
                    break;

                case ACTIVE_ALERT_MONITOR_COLUMN_INDEX:
                    // Symbols that no active monitor mentions are missing from the cache and count
                    // as 0.
                    value = activeAlertMonitorsCountCache.GetValueOrDefault(symbol, 0);
                    break;
            }

            // Any case that set a value but no text gets ToString as its display text, but only
            // when text was requested. For example, a strike of 150 shows "150".
            if (requireFormattedValue && formattedValue == null && value != null)
            {
                formattedValue = value.ToString();
            }

            return (value, formattedValue);
        }

        /// <summary>
        /// Releases the unmanaged resources used by this object.
        /// </summary>
        public override void Dispose()
        {
            var symbol = this.DataObject as Symbol;

            // Unhooks the symbol's events and any spot symbol's events before base disposal, so no
            // later market events can reach this row.
            if (symbol != null)
            {
                this.Unsubscribe(symbol);
            }

            base.Dispose();
        }

        /// <summary>
        /// Finds a specific <see cref="Position"/> from the connection's business objects matching the current
        /// <see cref="Account"/> and <see cref="Symbol"/> and updates the current symbol's position information.
        /// </summary>
        internal void Recalculate()
        {
            // Exceptions are logged rather than thrown, so one failing row does not stop the
            // caller from updating the other rows.
            try
            {
                var symbol = this.CurrentSymbol;

                // Positions are only tracked for netting symbols. Gross and hedging symbols return
                // early and keep whatever position fields they already had.
                if (symbol is null || symbol.NettingType is NettingType.Gross or NettingType.Hedging)
                {
                    return;
                }

                // Goes on only when the accounts array exists and holds at most one account, and
                // that account, if there is one, is not gross or hedging. An empty array goes on.
                if (symbol.Connection?.BusinessObjects?.Accounts is not { Length: not > 1 } accountsArray ||
                    accountsArray.FirstOrDefault() is { NettingType: NettingType.Gross or NettingType.Hedging })
                {
                    return;
                }

                // SingleOrDefault throws if more than one position matches the connection and
                // symbol. That exception is caught and logged below, and the fields stay
                // unchanged.
                var position = symbol.Connection?.BusinessObjects?.Positions?.SingleOrDefault(p =>
                    p.Connection.Id == symbol.ConnectionId && symbol.IsSameAs(p.Symbol));

                // No position gives (NaN, null). Otherwise a sell is made negative, so selling 5
                // gives -5, and net PnL is preferred, with gross PnL used when net is null.
                var (positionQuantity, positionPnl) = position is null
                    ? (double.NaN, null)
                    : (position.Side == Side.Buy ? position.Quantity : -1 * position.Quantity, position.NetPnL ?? position.GrossPnL);

                // The static Equals copes with null PnL items on either side. Only a change in
                // quantity or PnL leads to a redraw below.
                var hasChanged = this.positionQuantity != positionQuantity || !Equals(this.positionPnl, positionPnl);

                this.positionQuantity = positionQuantity;
                this.positionPnl = positionPnl;

                if (hasChanged)
                {
                    this.OnUpdate();
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// Subscribes the specified symbol.
        /// </summary>
        /// <param name="symbol">The symbol to subscribe.</param>
        private void Subscribe(Symbol symbol)
        {
            if (symbol != null)
            {
                // Each of these handlers only calls OnUpdate, so any new trade, quote, day bar or
                // mark redraws the whole row.
                symbol.NewLast += this.Symbol_NewLast;
                symbol.NewQuote += this.Symbol_NewQuote;
                symbol.NewDayBar += this.Symbol_NewDayBar;
                symbol.NewMark += this.Symbol_NewMark;
            }

            // Spot trades and day bars drive columns 35 and 36, so they also redraw the row.
            if (this.customSpotSymbol != null)
            {
                this.customSpotSymbol.NewLast += this.CustomSpotSymbol_NewLast;
                this.customSpotSymbol.NewDayBar += this.CustomSpotSymbol_NewDayBar;
            }
        }

        /// <summary>
        /// Unsubscribes the specified symbol.
        /// </summary>
        /// <param name="symbol">The symbol to unsubscribe.</param>
        private void Unsubscribe(Symbol symbol)
        {
            if (symbol != null)
            {
                // Removal must use the same handler methods that Subscribe added. Otherwise the
                // symbol would keep calling into a disposed row.
                symbol.NewLast -= this.Symbol_NewLast;
                symbol.NewQuote -= this.Symbol_NewQuote;
                symbol.NewDayBar -= this.Symbol_NewDayBar;
                symbol.NewMark -= this.Symbol_NewMark;
            }

            // Only the spot symbol currently held in the field is unhooked, so this must run
            // before the field is replaced.
            if (this.customSpotSymbol != null)
            {
                this.customSpotSymbol.NewLast -= this.CustomSpotSymbol_NewLast;
                this.customSpotSymbol.NewDayBar -= this.CustomSpotSymbol_NewDayBar;
            }
        }

        /// <summary>
        /// Gets te spot <see cref="Symbol"/> based on the derivative Symbol's additional information
        /// </summary>
        /// <param name="symbol">The derivative symbol</param>
        /// <returns>The spot symbol</returns>
        private Symbol GetSpot(Symbol symbol)
        {
            // The spot id is read from the derivative's additional info under a fixed key. A
            // missing key, or a value that is not a string, gives null, and columns 34 to 36 then
            // use their non-spot paths.
            if (symbol.AdditionalInfo != null &&
                symbol.AdditionalInfo.TryGetItem("spotSymbolId", out var spotSymbolId) &&
                spotSymbolId.Value is string spotSymbolIdString)
            {
                // The spot is requested by id on the same connection as the derivative, using the
                // non-fixed list download mode.
                return Core.Instance.GetSymbol(
                    new GetSymbolRequestParameters { SymbolId = spotSymbolIdString },
                    symbol.ConnectionId,
                    NonFixedListDownload.NonFixedList);
            }

            return null;
        }

        /// <summary>
        /// Handles the NewQuote event of the Symbol control.
        /// </summary>
        /// <param name="symbol">Current symbol.</param>
        /// <param name="quote">The quote.</param>
        private void Symbol_NewQuote(Symbol symbol, Quote quote) => this.OnUpdate();

        /// <summary>
        /// Handles the NewLast event of the Symbol control.
        /// </summary>
        /// <param name="symbol">Symbol.</param>
        /// <param name="last">Last.</param>
        private void Symbol_NewLast(Symbol symbol, Last last) => this.OnUpdate();

        /// <summary>
        /// Handles the NewDayBar event of the Symbol control.
        /// </summary>
        /// <param name="symbol">Symbol.</param>
        /// <param name="dayBar">Day bar.</param>
        private void Symbol_NewDayBar(Symbol symbol, DayBar dayBar) => this.OnUpdate();

        /// <summary>
        /// Symbol_NewMark event handler.
        /// </summary>
        /// <param name="symbol">Current symbol.</param>
        /// <param name="mark">Mark.</param>
        private void Symbol_NewMark(Symbol symbol, Mark mark) => this.OnUpdate();

        /// <summary>
        /// Handles the NewLast event of the spot's symbol control
        /// </summary>
        /// <param name="symbol">Symbol.</param>
        /// <param name="last">Last.</param>
        private void CustomSpotSymbol_NewLast(Symbol symbol, Last last) => this.OnUpdate();

        /// <summary>
        /// Handles the NewDayBar event of the spot's symbol control
        /// </summary>
        /// <param name="symbol">Symbol.</param>
        /// <param name="dayBar">Day bar.</param>
        private void CustomSpotSymbol_NewDayBar(Symbol symbol, DayBar dayBar) => this.OnUpdate();

        /// <summary>
        /// Rebuilds the count of active alerts per symbol when the alerts are updated.
        /// </summary>
        private static void AlertsOnUpdated(object sender, AlertsManagerEventArgs e)
        {
            // The cache is rebuilt from scratch in a local dictionary and swapped in at the end,
            // so rows reading column 52 never see a half-built count.
            Dictionary<Symbol, int> cache = new ();

            void IncreaseCache(Symbol symbol)
            {
                cache.TryAdd(symbol, 0);
                cache[symbol]++;
            }

            // Only active monitors count, and every alert is rescanned on each Updated event,
            // whatever the event arguments say.
            foreach (var monitor in TradingPlatform.PresentationLayer.Plugins.Application.Instance.Alerts.Where(w => w.Status == AlertMonitorStatus.Active))
            {
                // Distinct counts each symbol once per monitor. For example, a monitor with two
                // conditions on one symbol and one on another adds 1 to each, not 2 and 1.
                foreach (var symbol in monitor.ExpressionContainer.ExpressionLists.SelectMany(l => l.Expressions).SelectMany(Select).Distinct().ToList())
                {
                    IncreaseCache(symbol);
                }
            }

            // Replacing the reference publishes the new counts in one assignment. Symbols with no
            // active monitor simply disappear from the cache.
            activeAlertMonitorsCountCache = cache;

            // Yields the symbol of a left operand that refers to a current symbol, and for binary
            // expressions also the symbol of such a right operand. Other operands add nothing.
            static IEnumerable<Symbol> Select(IExpression expression)
            {
                if (expression.LeftOperand is ICurrentSymbol lo)
                {
                    yield return lo.CurrentSymbol;
                }

                if (expression is IBinaryExpression binaryExpression && binaryExpression.RightOperand is ICurrentSymbol ro)
                {
                    yield return ro.CurrentSymbol;
                }
            }
        }
    }
}
