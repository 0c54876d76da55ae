namespace TradingPlatform.BusinessLayer;

public enum AdvancedTradingOperationResultStatus
{
    Success,
    Error,
    Cancelled,
}
