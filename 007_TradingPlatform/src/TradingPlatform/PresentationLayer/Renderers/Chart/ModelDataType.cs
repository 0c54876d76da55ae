namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Values 0 to 12 follow declaration order; ResetOnSessionBoundary is last at 12, and inserting
    /// a member shifts those after it.
    /// </summary>
    public enum ModelDataType
    { 
        Range,
        Style, 
        Symbol,
        Account,
        HistoryType,
        ShowAllSession,
        ShowEmptyBars,
        LastDate,
        Aggregation,
        TimeZone,
        CustomTickSize,
        CustomSession,
        ResetOnSessionBoundary,
        // 046's chart panel: items its model-change handler also lists; the model raises none of them
        ChartDrawingType = 100,
        SymbolShift,
        Data,
        Percent,
        WatermarkCanvas,
        WatermarkInScreenshot,
        Background,
        ScreenshotConfig,
        HideDataWhenRefreshChart,
        // 046's TPO chart panel: the history range type it passes at start; the controller applies none
        // (the TPO chart applies its range from its own settings)
        HistoryAggregationRange,
        // 046's order flow surface panel: a history refresh for the same symbol, account and interval
        SymbolAccountInterval = 200
    }
}
