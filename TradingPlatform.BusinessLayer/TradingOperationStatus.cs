namespace TradingPlatform.BusinessLayer;

/// <summary>The answer of a rules check: allowed or not.</summary>
public enum TradingOperationStatus
{
    Success,
    NotAllowed,
    Allowed = Success,
    OK = Success, // the history exporter's name for an allowed rule check
    Succeeded = Success,
    Allow = Success, // the symbol details panel's name
    // 046's Trading Simulator panel's name (h/sim)
    Blocked = NotAllowed,
}
