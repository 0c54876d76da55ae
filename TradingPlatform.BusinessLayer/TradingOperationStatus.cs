namespace TradingPlatform.BusinessLayer;

/// <summary>The answer of a rules check: allowed or not.</summary>
public enum TradingOperationStatus
{
    Success,
    NotAllowed,
    Pass = Success, // 046's order entry rule checks
    Passed = Success,
    Allowed = Success,
    OK = Success, // the history exporter's name for an allowed rule check
    Succeeded = Success,
    Allow = Success, // the symbol details panel's name
    Refused = NotAllowed, // the orders panel's names
    Ok = Success,
    // 046's Trading Simulator panel's name
    Blocked = NotAllowed,
    Deny = NotAllowed, // the chart's name
    Forbidden = NotAllowed, // the chart quick order entry's name
    DeniedForever = NotAllowed, // the ladder's name: a rule of the connection refuses it
}
