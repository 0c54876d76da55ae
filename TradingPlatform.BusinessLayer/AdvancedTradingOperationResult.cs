namespace TradingPlatform.BusinessLayer;

/// <summary>The answer of an advanced trading operation: its status, its message and its value (an order's id).</summary>
public class AdvancedTradingOperationResult
{
    public AdvancedTradingOperationResultStatus Status { get; private set; }
    public string Message { get; private set; }
    public object Value { get; private set; }

    public static AdvancedTradingOperationResult Success(object value) => new() { Status = AdvancedTradingOperationResultStatus.Success, Value = value };

    public static AdvancedTradingOperationResult Error(string message) => new() { Status = AdvancedTradingOperationResultStatus.Error, Message = message };
}
