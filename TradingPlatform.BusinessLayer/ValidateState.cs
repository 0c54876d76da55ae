namespace TradingPlatform.BusinessLayer;

public enum ValidateState
{
    None,
    Success,
    Warning,
    Error,
    Fail = Error,
    Valid = Success,
    NotValid = Error,
}
