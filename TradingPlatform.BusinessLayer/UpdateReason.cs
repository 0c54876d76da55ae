namespace TradingPlatform.BusinessLayer;

/// <summary>Why an indicator is updated: a bar of the loaded history, a new bar, or a new tick of the current bar.</summary>
public enum UpdateReason
{
    HistoricalBar,
    NewBar,
    NewTick,
}
