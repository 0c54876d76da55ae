using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace OptionAnalyticsPanel.OptionWatchlist;

/// <summary>
/// The position metrics the option watchlist panel totals (its idDollarDelta … idMarketValue columns), which the
/// cached list lacks: appended after Sell (51), as the list's own rule asks, so no earlier position shifts. Their
/// values come from OptionWatchlistPaperTableItem.GetMetricCellValue.
/// </summary>
internal partial class OptionWatchlistColumnDefinition
{
    internal const int DOLLAR_DELTA_COLUMN_ID = 52;
    internal const int DOLLAR_GAMMA_COLUMN_ID = 53;
    internal const int DOLLAR_GAMMA_1PCT_COLUMN_ID = 54;
    internal const int PNL_REALIZED_COLUMN_ID = 55;
    internal const int PNL_UNREALIZED_COLUMN_ID = 56;
    internal const int PNL_INTERVAL_PCT_COLUMN_ID = 57;
    internal const int BREAK_EVEN_POINTS_COLUMN_ID = 58;
    internal const int BREAK_EVEN_POINTS_PCT_COLUMN_ID = 59;
    internal const int COST_COLUMN_ID = 60;
    internal const int RESIDUAL_INTRINSIC_VALUE_COLUMN_ID = 61;
    internal const int MARKET_VALUE_COLUMN_ID = 62;

    static OptionWatchlistColumnDefinition()
    {
        ColumnsDefinitionCache.AddRange(new List<TableColumnDefinition>
        {
            Metric("Dollar delta", 1110, "Delta of the position times the underlier's price and the lot size"),
            Metric("Dollar gamma", 1210, "Change of the dollar delta for a one-point move of the underlier"),
            Metric("Dollar gamma 1%", 1220, "Change of the dollar delta for a 1% move of the underlier"),
            Metric("Realized P/L", 3910, "P/L of the closed quantity of the watchlist's fills"),
            Metric("Unrealized P/L", 3920, "P/L of the open quantity, marked at bid (long) or ask (short)"),
            Metric("P/L interval, %", 3930, "P/L of the open quantity since the previous close, in percent of the previous close"),
            Metric("Break-even points", 3940, "Distance of the underlier to the leg's break-even price at expiration"),
            Metric("Break-even points, %", 3950, "Break-even points in percent of the underlier's price"),
            Metric("Cost", 3960, "Open price times open quantity and lot size"),
            Metric("Residual intrinsic value", 3970, "Intrinsic value of the option at the underlier's price"),
            Metric("Market value", 3980, "Open quantity marked at bid (long) or ask (short), times the lot size"),
        });
    }

    private static TableColumnDefinition Metric(string name, int menuIndex, string toolTip) => new(loc.key(name), TableComparingType.Double)
    {
        Visible = false, MenuIndex = menuIndex, HeaderToolTip = loc.key(toolTip)
    };
}
