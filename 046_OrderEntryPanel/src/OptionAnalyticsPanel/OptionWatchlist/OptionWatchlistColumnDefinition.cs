/*
 * Defines the columns of the option watchlist table. A shared list holds one definition per
 * column: the localization key of its name, how its values compare, whether it starts visible, its
 * place in the column menu and a tooltip key. Integer constants name selected columns. No constant
 * is looked up by name; each one is that column's zero-based position in the list, so the list
 * order and the constants must stay in step.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Table;


namespace OptionAnalyticsPanel.OptionWatchlist;

internal partial class OptionWatchlistColumnDefinition
{
    /// <summary>
    /// Each constant equals its column's index in ColumnsDefinitionCache: 6 is "Strike price", 7 is
    /// "Side" and 8 is "Quantity". Adding, removing or reordering entries in front of a column
    /// changes its index, so any constant that names that column has to change with it.
    /// </summary>
    internal const int STRIKE_COLUMN_ID = 6;
    internal const int SIDE_COLUMN_ID = 7;
    internal const int QUANTITY_COLUMN_ID = 8;

    /// <summary>
    /// Index 9 ("IV") has no constant, and the five Greeks follow at 10 through 14 in the order
    /// Delta, Gamma, Theta, Vega, Rho.
    /// </summary>
    internal const int DELTA_COLUMN_ID = 10;
    internal const int GAMMA_COLUMN_ID = 11;
    internal const int THETA_COLUMN_ID = 12;
    internal const int VEGA_COLUMN_ID = 13;
    internal const int RHO_COLUMN_ID = 14;

    /// <summary>
    /// Index 15 is "Exchange", so "Last" lands at 16 and "Last size" at 17; 18 and 19 (last
    /// date/time and update time) have no constants.
    /// </summary>
    internal const int LAST_COLUMN_ID = 16;
    internal const int LAST_SIZE_COLUMN_ID = 17;

    /// <summary>
    /// Bid, bid size, ask and ask size sit at 20 to 23 in a row. Indexes 24 to 35 hold spread,
    /// session prices, volume, open interest, average price, trades and ticks, and none of them has
    /// a named id.
    /// </summary>
    internal const int BID_COLUMN_ID = 20;
    internal const int BID_SIZE_COLUMN_ID = 21;
    internal const int ASK_COLUMN_ID = 22;
    internal const int ASK_SIZE_COLUMN_ID = 23;

    /// <summary>
    /// Indexes 36 through 40 are open quantity, open price, "Aggregated P/L", comment and
    /// connection name, so PNL_COLUMN_ID addresses the aggregated P/L column.
    /// </summary>
    internal const int OPEN_QUANTITY_COLUMN_ID = 36;
    internal const int OPEN_PRICE_COLUMN_ID = 37;
    internal const int PNL_COLUMN_ID = 38;
    internal const int COMMENT_COLUMN_ID = 39;
    internal const int CONNECTION_NAME_COLUMN_ID = 40;

    /// <summary>
    /// The four underlier columns at 41 to 44 compare the underlier's name as text and its last,
    /// bid and ask as doubles.
    /// </summary>
    internal const int UNDERLIER_COLUMN_ID = 41;
    internal const int UNDERLIER_LAST_COLUMN_ID = 42;
    internal const int UNDERLIER_BID_COLUMN_ID = 43;
    internal const int UNDERLIER_ASK_COLUMN_ID = 44;

    /// <summary>
    /// The three action columns at 45 to 47 are compared as text and start hidden.
    /// </summary>
    internal const int ACTION1_COLUMN_ID = 45;
    internal const int ACTION2_COLUMN_ID = 46;
    internal const int ACTION3_COLUMN_ID = 47;
    /// <summary>
    /// PLACE_COLUMN_ID (48) is the "Buy" column, while PLACE2_COLUMN_ID (51) is "Sell"; "Group" is
    /// 49 and "Trading quantity" is 50.
    /// </summary>
    internal const int PLACE_COLUMN_ID = 48;
    internal const int GROUP_COLUMN_ID = 49;
    internal const int TRADING_QUANTITY_COLUMN_ID = 50;

    /// <summary>
    /// "Sell" is the last entry in the list, after "Trading quantity", so its id is 51 even though
    /// its menu position puts it next to "Buy".
    /// </summary>
    internal const int PLACE2_COLUMN_ID = 51;

    /// <summary>
    /// A single static list shared by every user of the class and built by the field initializer
    /// when the type is first used. List order fixes the column ids above. MenuIndex sets the menu
    /// order on its own terms, which is why the two entries at the end of the list still appear in
    /// the middle of the menu.
    /// </summary>
    public static List<TableColumnDefinition> ColumnsDefinitionCache =
    [
    new(loc.key("Account"), TableComparingType.Text)
        {
            // Visible = false makes the column start hidden, and entries that leave it out keep
            // the TableColumnDefinition default. MenuIndex rises by 100 per entry in list order
            // except for the two last entries: "Trading quantity" uses 950 to sit between Quantity
            // (900) and IV (1000), and "Sell" uses 4910, just after Buy (4900). Comparison types
            // follow the values: text for names, DateTime for dates, Integer only for days to
            // expire and Double for prices, sizes and Greeks. "Group" is the only entry that also
            // sets Hidden.
            Visible = false, MenuIndex = 100, HeaderToolTip = loc.key("Account name")
        },
        new(loc.key("Symbol"), TableComparingType.Text)
        {
            MenuIndex = 200, HeaderToolTip = loc.key("Symbol name")
        },
        new(loc.key("Description"), TableComparingType.Text)
        {
            Visible = false, MenuIndex = 300, HeaderToolTip = loc.key("The description of the symbol")
        },
        new(loc.key("Symbol type"), TableComparingType.Text)
        {
            MenuIndex = 400, HeaderToolTip = loc.key("Symbol’s asset class")
        },
        new(loc.key("Expiration date"), TableComparingType.DateTime)
        {
            MenuIndex = 500, HeaderToolTip = loc.key("Expiration date of derivative symbol")
        },
        new(loc.key("Days to expire"), TableComparingType.Integer)
        {
            Visible = false, MenuIndex = 600, HeaderToolTip = loc.key("")
        },
        new(loc.key("Strike price"), TableComparingType.Double)
        {
            MenuIndex = 700, HeaderToolTip = loc.key("Option’s strike price")
        },
        new(loc.key("Side"), TableComparingType.Text)
        {
            MenuIndex = 800, HeaderToolTip = loc.key("The direction of the position")
        },
        new(loc.key("Quantity"), TableComparingType.Double)
        {
            MenuIndex = 900, HeaderToolTip = loc.key("Postion’s quantity")
        },
        new(loc.key("IV"), TableComparingType.Double)
        {
            MenuIndex = 1000, HeaderToolTip = loc.key("")
        },
        new(loc.key("Delta"), TableComparingType.Double)
        {
            MenuIndex = 1100, HeaderToolTip = loc.key("")
        },
        new(loc.key("Gamma"), TableComparingType.Double)
        {
            MenuIndex = 1200, HeaderToolTip = loc.key("")
        },
        new(loc.key("Theta"), TableComparingType.Double)
        {
            MenuIndex = 1300, HeaderToolTip = loc.key("")
        },
        new(loc.key("Vega"), TableComparingType.Double)
        {
            MenuIndex = 1400, HeaderToolTip = loc.key("")
        },
        new(loc.key("Rho"), TableComparingType.Double)
        {
            MenuIndex = 1500, HeaderToolTip = loc.key("")
        },
        new(loc.key("Exchange"), TableComparingType.Text)
        {
            Visible = false, MenuIndex = 1600, HeaderToolTip = loc.key("")
        },
        new(loc.key("Last"), TableComparingType.Double)
        {
            MenuIndex = 1700, HeaderToolTip = loc.key("")
        },
        new(loc.key("Last size"), TableComparingType.Double)
        {
            Visible = false, MenuIndex = 1800, HeaderToolTip = loc.key("")
        },
        new(loc.key("Last date/time"), TableComparingType.DateTime)
        {
            Visible = false, MenuIndex = 1900, HeaderToolTip = loc.key("")
        },
        new(loc.key("Update time"), TableComparingType.DateTime)
        {
            Visible = false, MenuIndex = 2000, HeaderToolTip = loc.key("")
        },
        new(loc.key("Bid"), TableComparingType.Double)
        {
            MenuIndex = 2100, HeaderToolTip = loc.key("")
        },
        new(loc.key("Bid size"), TableComparingType.Double)
        {
            MenuIndex = 2200, HeaderToolTip = loc.key("")
        },
        new(loc.key("Ask"), TableComparingType.Double)
        {
            MenuIndex = 2300, HeaderToolTip = loc.key("")
        },
        new(loc.key("Ask size"), TableComparingType.Double)
        {
            MenuIndex = 2400, HeaderToolTip = loc.key("")
        },
        new(loc.key("Spread"), TableComparingType.Double)
        {
            Visible = false, MenuIndex = 2500, HeaderToolTip = loc.key("")
        },
        new(loc.key("Spread, %"), TableComparingType.Double)
        {
            Visible = false, MenuIndex = 2600, HeaderToolTip = loc.key("")
        },
        new(loc.key("Open"), TableComparingType.Double)
        {
            Visible = false, MenuIndex = 2700, HeaderToolTip = loc.key("")
        },
        new(loc.key("High"), TableComparingType.Double)
        {
            Visible = false, MenuIndex = 2800, HeaderToolTip = loc.key("")
        },
        new(loc.key("Low"), TableComparingType.Double)
        {
            Visible = false, MenuIndex = 2900, HeaderToolTip = loc.key("")
        },
        new(loc.key("Prev. close"), TableComparingType.Double)
        {
            Visible = false, MenuIndex = 3000, HeaderToolTip = loc.key("")
        },
        new(loc.key("Prev. settlement"), TableComparingType.Double)
        {
            Visible = false, MenuIndex = 3100, HeaderToolTip = loc.key("")
        },
        new(loc.key("Volume"), TableComparingType.Double)
        {
            Visible = false, MenuIndex = 3200, HeaderToolTip = loc.key("")
        },
        new(loc.key("Open Interest"), TableComparingType.Double)
        {
            Visible = false, MenuIndex = 3300, HeaderToolTip = loc.key("")
        },
        new(loc.key("Average traded price"), TableComparingType.Double)
        {
            Visible = false, MenuIndex = 3400, HeaderToolTip = loc.key("")
        },
        new(loc.key("Trades"), TableComparingType.Double)
        {
            Visible = false, MenuIndex = 3500, HeaderToolTip = loc.key("")
        },
        new(loc.key("Ticks"), TableComparingType.Double)
        {
            Visible = false, MenuIndex = 3600, HeaderToolTip = loc.key("")
        },
        new(loc.key("Open quantity"), TableComparingType.Double)
        {
            MenuIndex = 3700, HeaderToolTip = loc.key("")
        },
        new(loc.key("Open price"), TableComparingType.Double)
        {
            MenuIndex = 3800, HeaderToolTip = loc.key("")
        },
        new(loc.key("Aggregated P/L"), TableComparingType.Double)
        {
            MenuIndex = 3900, HeaderToolTip = loc.key("")
        },
        new(loc.key("Comment"), TableComparingType.Text)
        {
            Visible = false, MenuIndex = 4000, HeaderToolTip = loc.key("")
        },
        new(loc.key("Connection name"), TableComparingType.Text)
        {
            Visible = false, MenuIndex = 4100, HeaderToolTip = loc.key("")
        },
        new(loc.key("Underlier"), TableComparingType.Text)
        {
            Visible = false, MenuIndex = 4200, HeaderToolTip = loc.key("")
        },
        new(loc.key("Underlier last"), TableComparingType.Double)
        {
            Visible = false, MenuIndex = 4300, HeaderToolTip = loc.key("")
        },
        new(loc.key("Underlier bid"), TableComparingType.Double)
        {
            Visible = false, MenuIndex = 4400, HeaderToolTip = loc.key("")
        },
        new(loc.key("Underlier ask"), TableComparingType.Double)
        {
            Visible = false, MenuIndex = 4500, HeaderToolTip = loc.key("")
        },
        new(loc.key("Action 1"), TableComparingType.Text)
        {
            Visible = false, MenuIndex = 4600, HeaderToolTip = loc.key("")
        },
        new(loc.key("Action 2"), TableComparingType.Text)
        {
            Visible = false, MenuIndex = 4700, HeaderToolTip = loc.key("")
        },
        new(loc.key("Action 3"), TableComparingType.Text)
        {
            Visible = false, MenuIndex = 4800, HeaderToolTip = loc.key("")
        },
        new(loc.key("Buy"), TableComparingType.Text)
        {
            MenuIndex = 4900, HeaderToolTip = loc.key("")
        },
        new(loc.key("Group"), TableComparingType.Text)
        {
            Visible = false, MenuIndex = 5000, HeaderToolTip = loc.key(""), Hidden = true
        },
        new(loc.key("Trading quantity"), TableComparingType.Double)
        {
            MenuIndex = 950, HeaderToolTip = loc.key("")
        },
        new(loc.key("Sell"), TableComparingType.Text)
        {
            MenuIndex = 4910, HeaderToolTip = loc.key("")
        }
    ];
}
