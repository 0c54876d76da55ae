/*
 * One table row that pairs a `put` and a `call` symbol and shows them as the "Yes" and "No" sides
 * of a question about whether an underlier settles above a strike. GetCellValue builds each cell
 * when it is asked for, from the symbols' current asks and from Core.Instance.Positions filtered
 * by symbol and by the account holder's current account. The constructor subscribes to position,
 * quote, day-bar and account events, and each handler calls OnUpdate so the table redraws the row.
 * The position and account handlers also call UpdateCloseCells, which enables a side's close
 * button only while that side has a position. Dispose removes the same subscriptions that the
 * constructor added.
 */
namespace EventTradingPanel;

using System;
using System.Collections.Generic;
using System.Linq;

using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Table;

/// <summary>
/// Row item for one event. DataObject carries the (put, call) pair so other code can find the
/// symbols behind a row.
/// </summary>
internal sealed class EventTradingTableItem : TableItem
{
    /// <summary>
    /// Indexes into columnsDefinition. They must stay in step with the list order and with the case
    /// labels in GetCellValue.
    /// </summary>
    internal const int YES_COLUMN_INDEX = 1;
    internal const int NO_COLUMN_INDEX = 7;
    internal const int YES_CLOSE_COLUMN_INDEX = 6;
    /// <summary>
    /// Evaluates to 12, the "No close" column, which is the last entry in the list.
    /// </summary>
    internal const int NO_CLOSE_COLUMN_INDEX = NO_COLUMN_INDEX + 5;

    /// <summary>
    /// The initializer reads the static list, which exists before any instance is built, so every
    /// row returns the same list object.
    /// </summary>
    public override List<TableColumnDefinition> ColumnsDefinition { get; } = columnsDefinition;

    /// <summary>
    /// Thirteen columns in a fixed order: index 0 is the event text, 1 to 6 are the call-backed
    /// "Yes" side, and 7 to 12 are the put-backed "No" side. The Fee and Net P/L columns start
    /// hidden, and MenuIndex grows by 100 per column to keep the menu order.
    /// </summary>
    private static readonly List<TableColumnDefinition> columnsDefinition = new()
    {
        new(loc.key("Event"), TableComparingType.STRING, 70, true, false)
        {
            AllowGrouping = false,
            HeaderToolTip = loc.key("Event"),
            MenuIndex = 100,
            Width = 200
        },
        new(loc.key("Yes"), TableComparingType.STRING, 70, true, false)
        {
            AllowGrouping = false,
            HeaderToolTip = loc.key("Buy put bid"),
            MenuIndex = 200,
            Width = 120
        },
        new(loc.key("Yes Qnt"), TableComparingType.DOUBLE, 70, true, false)
        {
            AllowGrouping = false,
            HeaderToolTip = loc.key("Current position qty by put"),
            MenuIndex = 300,
        },
        new(loc.key("Yes Gross P/L"), TableComparingType.DOUBLE, 70, true, false)
        {
            AllowGrouping = false,
            HeaderToolTip = loc.key("Current position Pnl by put"),
            MenuIndex = 400,
        },
        new(loc.key("Yes Fee"), TableComparingType.DOUBLE, 70, true, false)
        {
            AllowGrouping = false,
            HeaderToolTip = loc.key("Current position Pnl by put"),
            MenuIndex = 500,
            Visible = false
        },
        new(loc.key("Yes Net P/L"), TableComparingType.DOUBLE, 70, true, false)
        {
            AllowGrouping = false,
            HeaderToolTip = loc.key("Current position Pnl by put"),
            MenuIndex = 600,
            Visible = false
        },
        new(loc.key("Yes close"), TableComparingType.STRING, 70, true, false)
        {
            AllowGrouping = false,
            HeaderToolTip = loc.key("Close all positions"),
            MenuIndex = 700,
        },
        new(loc.key("No"), TableComparingType.STRING, 70, true, false)
        {
            AllowGrouping = false,
            HeaderToolTip = loc.key("Buy call ask"),
            MenuIndex = 800,
            Width = 120
        },
        new(loc.key("No Qnt"), TableComparingType.DOUBLE, 70, true, false)
        {
            AllowGrouping = false,
            HeaderToolTip = loc.key("Current position qty by call"),
            MenuIndex = 900
        },
        new(loc.key("No Gross P/L"), TableComparingType.DOUBLE, 70, true, false)
        {
            AllowGrouping = false,
            HeaderToolTip = loc.key("Current position Pnl by call"),
            MenuIndex = 1000
        },
        new(loc.key("No Fee"), TableComparingType.DOUBLE, 70, true, false)
        {
            AllowGrouping = false,
            HeaderToolTip = loc.key("Current position Pnl by call"),
            MenuIndex = 1100,
            Visible = false
        },
        new(loc.key("No Net P/L"), TableComparingType.DOUBLE, 70, true, false)
        {
            AllowGrouping = false,
            HeaderToolTip = loc.key("Current position Pnl by call"),
            MenuIndex = 1200,
            Visible = false
        },
        new(loc.key("No close"), TableComparingType.STRING, 70, true, false)
        {
            AllowGrouping = false,
            HeaderToolTip = loc.key("Close all positions"),
            MenuIndex = 1300,
        },
    };

    /// <summary>
    /// Either symbol may be null. The constructor, Dispose and every per-side cell check for null
    /// before using it.
    /// </summary>
    private readonly Symbol put;
    private readonly Symbol call;
    /// <summary>
    /// Dereferenced in the constructor and in Dispose without a null check, so the subscribing
    /// constructor needs a non-null holder.
    /// </summary>
    private readonly IAccountHolder accountHolder;

    /// <summary>
    /// Leaves every field null and subscribes to no events.
    /// </summary>
    public EventTradingTableItem() : base() { }

    public EventTradingTableItem(Symbol put, Symbol call, IAccountHolder accountHolder) : base()
    {
        this.put = put;
        this.call = call;
        this.accountHolder = accountHolder;
        // Put comes first and call second in the pair.
        this.DataObject = new Tuple<Symbol, Symbol>(put, call);

        // These core events fire for every position in the platform, so the handlers filter by
        // symbol and account.
        Core.Instance.PositionAdded += this.Instance_PositionAdded;
        Core.Instance.PositionRemoved += this.Instance_PositionRemoved;

        if (this.put != null)
        {
            this.put.NewQuote += this.Put_NewQuote;
            this.put.NewDayBar += this.Put_NewDayBar;
        }

        if (this.call != null)
        {
            this.call.NewQuote += this.Call_NewQuote;
            this.call.NewDayBar += this.Call_NewDayBar;
        }

        this.accountHolder.AccountChanged += this.AccountHolder_AccountChanged;
    }

    /// <summary>
    /// Removes exactly the handlers the constructor added, with the same null guards. Without this,
    /// the core, symbols and account holder would keep calling into a row that has been dropped.
    /// </summary>
    public override void Dispose()
    {
        Core.Instance.PositionAdded -= this.Instance_PositionAdded;
        Core.Instance.PositionRemoved -= this.Instance_PositionRemoved;

        if (this.put != null)
        {
            this.put.NewQuote -= this.Put_NewQuote;
            this.put.NewDayBar -= this.Put_NewDayBar;
        }

        if (this.call != null)
        {
            this.call.NewQuote -= this.Call_NewQuote;
            this.call.NewDayBar -= this.Call_NewDayBar;
        }

        this.accountHolder.AccountChanged -= this.AccountHolder_AccountChanged;

        base.Dispose();
    }

    /// <summary>
    /// Net signed quantity on the put for the current account: buys count positive and sells
    /// negative. For example, a buy of 5 and a sell of 2 give 3. It is recomputed on every read by
    /// scanning all positions.
    /// </summary>
    private double PutQty => Core.Instance.Positions.Where(p => p.Symbol == this.put)
        .Where(p => p.Account == this.accountHolder.CurrentAccount)
        .Select(p => p.Quantity * (p.Side == Side.Buy ? 1 : -1)).Sum();

    /// <summary>
    /// Same calculation as PutQty, for the call symbol.
    /// </summary>
    private double CallQty => Core.Instance.Positions.Where(p => p.Symbol == this.call)
        .Where(p => p.Account == this.accountHolder.CurrentAccount)
        .Select(p => p.Quantity * (p.Side == Side.Buy ? 1 : -1)).Sum();

    /// <summary>
    /// Returns the raw value, which sorting compares, and the display text. A per-side column whose
    /// symbol is null falls through with both left null.
    /// </summary>
    public override (object, string) GetCellValue(int columnIndex, bool RequireFormattedValue = true, bool showUnit = true)
    {
        string formattedValue = null;
        object value = null;

        switch (columnIndex)
        {
            case 0:
                // Prefers the call for the question text and falls back to the put when there is
                // no call.
                var eventSym = this.call ?? this.put;
                formattedValue = $"Will {eventSym.Underlier} settle above {eventSym.StrikePrice}?";
                value = formattedValue;
                break;
            case 1:
                if (this.call != null) // DO NO REMOVE THIS IF! Need for input filtering
                {
                    // A missing ask shows "N/A", while the raw value stays NaN.
                    if (double.IsNaN(this.call.Ask))
                        formattedValue = loc._("N/A");
                    else
                        formattedValue = "Yes " + this.call.FormatPrice(this.call.Ask) + " " + (this.call.QuotingCurrency ?? this.call.Underlier.QuotingCurrency).Name;
                    value = this.call.Ask;
                }
                break;
            case 2:
                if (this.call != null) // DO NO REMOVE THIS IF! Need for input filtering
                {
                    var qty = this.CallQty;
                    // A flat net position shows blank text but still returns 0 as the value, so
                    // sorting treats it as zero.
                    if (qty == 0)
                        formattedValue = string.Empty;
                    else
                        formattedValue = this.call.FormatQuantity(qty);
                    value = qty;
                }
                break;
            case 3:
                if (this.call != null) // DO NO REMOVE THIS IF! Need for input filtering
                {
                    // Skips positions whose GrossPnL is null and sums the rest. The text is
                    // formatted with the first position's asset, or with plain ToString when there
                    // are no such positions. The text is blanked whenever the net quantity is
                    // zero, for example buy 3 and sell 3, even if the summed P/L is not zero.
                    var positions = Core.Instance.Positions.Where(p => p.Symbol == this.call)
                        .Where(p => p.Account == this.accountHolder.CurrentAccount).Where(p => p.GrossPnL != null).Select(p => p.GrossPnL);

                    var pnl = positions.Select(pl => pl.Value).Sum();

                    if (this.CallQty == 0)
                        formattedValue = string.Empty;
                    else
                        formattedValue = positions.FirstOrDefault()?.Asset.FormatPriceWithCurrency(pnl) ?? pnl.ToString();
                    value = pnl;
                }
                break;
            case 4:
                if (this.call != null) // DO NO REMOVE THIS IF! Need for input filtering
                {
                    // Same pattern as the gross P/L cell, summing Fee values instead.
                    var positions = Core.Instance.Positions.Where(p => p.Symbol == this.call)
                        .Where(p => p.Account == this.accountHolder.CurrentAccount).Where(p => p.Fee != null).Select(p => p.Fee);

                    var pnl = positions.Select(pl => pl.Value).Sum();

                    if (this.CallQty == 0)
                        formattedValue = string.Empty;
                    else
                        formattedValue = positions.FirstOrDefault()?.Asset.FormatPriceWithCurrency(pnl) ?? pnl.ToString();
                    value = pnl;
                }
                break;
            case 5:
                if (this.call != null) // DO NO REMOVE THIS IF! Need for input filtering
                {
                    // Same pattern again, summing NetPnL values.
                    var positions = Core.Instance.Positions.Where(p => p.Symbol == this.call)
                        .Where(p => p.Account == this.accountHolder.CurrentAccount).Where(p => p.NetPnL != null).Select(p => p.NetPnL);

                    var pnl = positions.Select(pl => pl.Value).Sum();

                    if (this.CallQty == 0)
                        formattedValue = string.Empty;
                    else
                        formattedValue = positions.FirstOrDefault()?.Asset.FormatPriceWithCurrency(pnl) ?? pnl.ToString();
                    value = pnl;
                }
                break;
            case 6:
                // Fixed button text. Whether the button is usable is set separately by
                // UpdateCloseCells.
                formattedValue = "Close";
                value = formattedValue;
                break;
            case 7:
                if (this.put != null) // DO NO REMOVE THIS IF! Need for input filtering
                {
                    if (double.IsNaN(this.put.Ask))
                        formattedValue = loc._("N/A");
                    else
                        formattedValue = "No " + this.put.FormatPrice(this.put.Ask) + " " + (this.put.QuotingCurrency ?? this.put.Underlier.QuotingCurrency).Name;
                    value = this.put.Ask;
                }
                break;
            case 8:
                if (this.put != null) // DO NO REMOVE THIS IF! Need for input filtering
                {
                    // Same blank-on-zero rule as the call quantity, using the put's net quantity.
                    var qty = this.PutQty;
                    if (qty == 0)
                        formattedValue = string.Empty;
                    else
                        formattedValue = this.put.FormatQuantity(qty);
                    value = qty;
                }
                break;
            case 9:
                if (this.put != null) // DO NO REMOVE THIS IF! Need for input filtering
                {
                    // Put-side gross P/L, built the same way as the call side and blanked when
                    // PutQty is zero.
                    var positions = Core.Instance.Positions.Where(p => p.Symbol == this.put)
                        .Where(p => p.Account == this.accountHolder.CurrentAccount).Where(p => p.GrossPnL != null).Select(p => p.GrossPnL);

                    var pnl = positions.Select(pl => pl.Value).Sum();

                    if (this.PutQty == 0)
                        formattedValue = string.Empty;
                    else
                        formattedValue = positions.FirstOrDefault()?.Asset.FormatPriceWithCurrency(pnl) ?? pnl.ToString();
                    value = pnl;
                }
                break;
            case 10:
                if (this.put != null) // DO NO REMOVE THIS IF! Need for input filtering
                {
                    // Put-side fees, summed and formatted like the other P/L cells.
                    var positions = Core.Instance.Positions.Where(p => p.Symbol == this.put)
                        .Where(p => p.Account == this.accountHolder.CurrentAccount).Where(p => p.Fee != null).Select(p => p.Fee);

                    var pnl = positions.Select(pl => pl.Value).Sum();

                    if (this.PutQty == 0)
                        formattedValue = string.Empty;
                    else
                        formattedValue = positions.FirstOrDefault()?.Asset.FormatPriceWithCurrency(pnl) ?? pnl.ToString();
                    value = pnl;
                }
                break;
            case 11:
                if (this.put != null) // DO NO REMOVE THIS IF! Need for input filtering
                {
                    // Put-side net P/L, summed and formatted like the other P/L cells.
                    var positions = Core.Instance.Positions.Where(p => p.Symbol == this.put)
                        .Where(p => p.Account == this.accountHolder.CurrentAccount).Where(p => p.NetPnL != null).Select(p => p.NetPnL);

                    var pnl = positions.Select(pl => pl.Value).Sum();

                    if (this.PutQty == 0)
                        formattedValue = string.Empty;
                    else
                        formattedValue = positions.FirstOrDefault()?.Asset.FormatPriceWithCurrency(pnl) ?? pnl.ToString();
                    value = pnl;
                }
                break;
            case 12:
                formattedValue = "Close";
                value = formattedValue;
                break;
        }

        // Any case that sets a value without text gets the value's ToString, but only when the
        // caller asks for formatted output.
        if (RequireFormattedValue && formattedValue == null && value != null)
            formattedValue = value.ToString();

        return (value, formattedValue);
    }

    /// <summary>
    /// The "Yes" close cell follows positions on the call and the "No" close cell follows positions
    /// on the put, both for the current account. It checks whether any matching position exists
    /// rather than a non-zero net quantity. It dereferences QuickTableRow and its cells, so it may
    /// only run once the row is attached to the table.
    /// </summary>
    public void UpdateCloseCells()
    {
        var yesCell = false;
        yesCell = Core.Instance.Positions.Any(p => p.Symbol == this.call && p.Account == this.accountHolder.CurrentAccount);
        this.QuickTableRow.cells[YES_CLOSE_COLUMN_INDEX].QuickTableEditingInfo.IsDisabled = !yesCell;
        this.QuickTableRow.cells[YES_CLOSE_COLUMN_INDEX].QuickTableEditingInfo.IsDrawControl = yesCell;

        var noCell = false;
        noCell = Core.Instance.Positions.Any(p => p.Symbol == this.put && p.Account == this.accountHolder.CurrentAccount);

        this.QuickTableRow.cells[NO_CLOSE_COLUMN_INDEX].QuickTableEditingInfo.IsDisabled = !noCell;
        this.QuickTableRow.cells[NO_CLOSE_COLUMN_INDEX].QuickTableEditingInfo.IsDrawControl = noCell;
    }

    /// <summary>
    /// Ignores positions on other symbols or other accounts. A matching one changes which close
    /// buttons apply and every quantity and P/L cell, so both are refreshed.
    /// </summary>
    private void Instance_PositionAdded(Position obj)
    {
        if (this.put != obj.Symbol && this.call != obj.Symbol)
            return;

        if (this.accountHolder.CurrentAccount != obj.Account)
            return;

        this.UpdateCloseCells();

        this.OnUpdate();
    }

    /// <summary>
    /// Mirrors the added handler, so a removed position can disable its side's close button.
    /// </summary>
    private void Instance_PositionRemoved(Position obj)
    {
        if (this.put != obj.Symbol && this.call != obj.Symbol)
            return;

        if (this.accountHolder.CurrentAccount != obj.Account)
            return;

        this.UpdateCloseCells();

        this.OnUpdate();
    }

    /// <summary>
    /// Every position-based cell and both close buttons depend on the current account, so switching
    /// accounts refreshes all of them.
    /// </summary>
    private void AccountHolder_AccountChanged()
    {
        this.UpdateCloseCells();
        this.OnUpdate();
    }

    /// <summary>
    /// Quotes change only the ask cells, so a redraw is enough. Close-button state depends on
    /// positions, not prices.
    /// </summary>
    private void Put_NewQuote(Symbol symbol, Quote quote)
    {
        this.OnUpdate();
    }

    private void Call_NewQuote(Symbol symbol, Quote quote)
    {
        this.OnUpdate();
    }

    /// <summary>
    /// Day-bar updates only trigger a redraw of the row.
    /// </summary>
    private void Put_NewDayBar(Symbol symbol, DayBar dayBar)
    {
        this.OnUpdate();
    }

    private void Call_NewDayBar(Symbol symbol, DayBar dayBar)
    {
        this.OnUpdate();
    }
}
