namespace TradingPlatform.BusinessLayer;

public enum ConnectionResultState
{
    Success,
    Fail,
    Cancelled,
}
