namespace TradingPlatform.BusinessLayer;

/// <summary>Whether a trading request was accepted.</summary>
public enum TradingOperationResultStatus
{
    Success,
    Failure,
    Error = Failure,
}
