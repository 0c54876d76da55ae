namespace TradingPlatform.BusinessLayer.Integration.Limitation;

/// <summary>How a limit's period is counted: a window sliding with each request, or fixed windows.</summary>
public enum LimitInterval
{
    Sliding,
    Fixed,
}
