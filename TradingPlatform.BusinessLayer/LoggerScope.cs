namespace TradingPlatform.BusinessLayer;

/// <summary>Where a logger's entries are shown: the platform's log and the window that made it, or only a copy-trading bot's log.</summary>
public enum LoggerScope
{
    PlatformAndWindow,
    LocalCopyTrading,
}
