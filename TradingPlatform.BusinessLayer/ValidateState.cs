namespace TradingPlatform.BusinessLayer;

public enum ValidateState
{
    None,
    Success,
    Warning,
    Error,
    Yes = Success, // 046's modify position screen
    Fail = Error,
    Valid = Success,
    NotValid = Error,
}
