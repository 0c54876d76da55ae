namespace TradingPlatform.BusinessLayer;

public abstract partial class OrderType
{
    /// <summary>The name of the connection's order type of that id (the id itself where the connection has none of it).</summary>
    public static string Format(string orderTypeId, string connectionId)
        => Core.Instance.Connections[connectionId]?.OrderTypes.FirstOrDefault(t => t.Id == orderTypeId)?.Name ?? orderTypeId;
}
