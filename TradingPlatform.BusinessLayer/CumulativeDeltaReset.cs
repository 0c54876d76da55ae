namespace TradingPlatform.BusinessLayer;

/// <summary>Where a cumulative delta starts again from zero: over all the data, or at each session of the symbol.</summary>
public enum CumulativeDeltaReset
{
    AllData,
    Symbol,
}
