namespace TradingPlatform.BusinessLayer;

public enum SessionStatus
{
    /// <summary>No transition: the time lies in the session of the time before it (or no sessions are set).</summary>
    None,
    PreSessionStart,
    RegularSessionStart,
    RegularSessionEnd,
    EarlySessionEnd,
}
