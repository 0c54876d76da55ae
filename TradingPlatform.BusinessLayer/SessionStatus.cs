namespace TradingPlatform.BusinessLayer;

public enum SessionStatus
{
    PreSessionStart,
    RegularSessionStart,
    RegularSessionEnd,
    EarlySessionEnd,
}
