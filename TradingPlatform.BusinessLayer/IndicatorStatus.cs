namespace TradingPlatform.BusinessLayer;

/// <summary>Where an indicator on a history stands: not on it (yet), catching up with its bars, or up to date.</summary>
public enum IndicatorStatus
{
    Unknown,
    Calculating,
    Calculated,
}
