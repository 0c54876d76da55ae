namespace OptionAnalyticsPanel.OptionWatchlist;

/// <summary>
/// The option watchlist panel's column ids (its column model), as positions in
/// OptionWatchlistColumnDefinition.ColumnsDefinitionCache. A row's action buttons and its group row's buttons share a
/// column: Chart/Depth/Sales are Action 1–3 (each column carries its WatchlistPanelButtonAction), the group's Buy and
/// Sell buttons are the Buy and Sell columns, the "+/-" button and a row's quantity editor is Trading quantity.
/// </summary>
public partial class OptionWatchlistPanel
{
    private const int idChart = OptionWatchlistColumnDefinition.ACTION1_COLUMN_ID;
    private const int idDepth = OptionWatchlistColumnDefinition.ACTION2_COLUMN_ID;
    private const int idSales = OptionWatchlistColumnDefinition.ACTION3_COLUMN_ID;
    private const int idGpChartButton = idChart;
    private const int idGpDepthButton = idDepth;
    private const int idGpSalesButton = idSales;
    private const int idGpAddDeleteButton = OptionWatchlistColumnDefinition.PLACE_COLUMN_ID;
    private const int idGpSideButton = OptionWatchlistColumnDefinition.PLACE2_COLUMN_ID;
    private const int idGpModifyButton = OptionWatchlistColumnDefinition.TRADING_QUANTITY_COLUMN_ID;

    private const int idOptionDelta = OptionWatchlistColumnDefinition.DELTA_COLUMN_ID;
    private const int idGamma = OptionWatchlistColumnDefinition.GAMMA_COLUMN_ID;
    private const int idRequestPnl = OptionWatchlistColumnDefinition.PNL_COLUMN_ID;
    private const int idDollarDelta = OptionWatchlistColumnDefinition.DOLLAR_DELTA_COLUMN_ID;
    private const int idDollarGamma = OptionWatchlistColumnDefinition.DOLLAR_GAMMA_COLUMN_ID;
    private const int idDollarGamma1pct = OptionWatchlistColumnDefinition.DOLLAR_GAMMA_1PCT_COLUMN_ID;
    private const int idRequestPnlRealized = OptionWatchlistColumnDefinition.PNL_REALIZED_COLUMN_ID;
    private const int idRequestPnlUnrealized = OptionWatchlistColumnDefinition.PNL_UNREALIZED_COLUMN_ID;
    private const int idPnlIntervalPct = OptionWatchlistColumnDefinition.PNL_INTERVAL_PCT_COLUMN_ID;
    private const int idBreakEvenPoints = OptionWatchlistColumnDefinition.BREAK_EVEN_POINTS_COLUMN_ID;
    private const int idBreakEvenPointsPct = OptionWatchlistColumnDefinition.BREAK_EVEN_POINTS_PCT_COLUMN_ID;
    private const int idCost = OptionWatchlistColumnDefinition.COST_COLUMN_ID;
    private const int idResidualIntrinsicValue = OptionWatchlistColumnDefinition.RESIDUAL_INTRINSIC_VALUE_COLUMN_ID;
    private const int idMarketValue = OptionWatchlistColumnDefinition.MARKET_VALUE_COLUMN_ID;
}

/// <summary>The paper request's columns in the option watchlist's table (the panel reads them under these names).</summary>
internal static class PaperModifyRequestHelper
{
    internal const int idSide = OptionWatchlistColumnDefinition.SIDE_COLUMN_ID;
    internal const int idQuantity = OptionWatchlistColumnDefinition.QUANTITY_COLUMN_ID;
    internal const int idComment = OptionWatchlistColumnDefinition.COMMENT_COLUMN_ID;
}

/// <summary>The paper cell ids the panel's cost and realized totals read (the same columns).</summary>
internal static class PaperCellModel
{
    internal const int idSide = PaperModifyRequestHelper.idSide;
}

/// <summary>The panel's layout unit: its toolbar is six of them high (30 px, as the other panels' toolbars) and the
/// symbol lookup opens one unit right and eleven down of the window's corner.</summary>
internal static class PANEL
{
    internal const int Space = 5;
}
