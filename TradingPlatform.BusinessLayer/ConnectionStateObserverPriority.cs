namespace TradingPlatform.BusinessLayer;

/// <summary>In which order observers hear of a state change (higher first).</summary>
public enum ConnectionStateObserverPriority
{
    Low = 0,
    Normal = 5,
    High = 10,
    // 046's Trading Simulator panel's name
    Medium = Normal,
    // the news panel's name
    MEDIUM = Normal,
}
