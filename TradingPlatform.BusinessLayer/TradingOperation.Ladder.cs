namespace TradingPlatform.BusinessLayer;

public partial class TradingOperation
{
    // the ladder's operations: switching the symbol's book between implied and outright, sending orders
    public static TradingOperation CurrentSymbol_ChangeImpliedBookType { get; } = new(nameof(CurrentSymbol_ChangeImpliedBookType));
    public static TradingOperation Trading_SendOrders { get; } = new(nameof(Trading_SendOrders));
}
