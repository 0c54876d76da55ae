namespace TradingPlatform.BusinessLayer;

public abstract partial class OrderType
{
    /// <summary>An order's type as text: the name of its connection's order type, else its type id.</summary>
    public static string Format(IOrder order) => order?.OrderType?.Name ?? order?.OrderTypeId;
}
