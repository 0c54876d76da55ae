namespace TradingPlatform.BusinessLayer;

/// <summary>
/// How a recursive indicator (EMA, SMMA) starts: from the first bar over all available data, or anew over each period.
/// </summary>
public enum IndicatorCalculationType
{
    AllAvailableData,
    ByPeriod,
}
