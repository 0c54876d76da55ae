namespace TradingPlatform.BusinessLayer;

public abstract partial class OrderType
{
    /// <summary>
    /// The name of the connection's order type of that id, as the option positions table shows a paper leg's type; the
    /// leg's position id and extra text don't change the name (the paper leg opens no position of its own).
    /// </summary>
    public static string Format(string orderTypeId, string connectionId, string positionId, string text)
        => Format(orderTypeId, connectionId);
}
