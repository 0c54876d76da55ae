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
        ResetOnSessionBoundary
    }
}
