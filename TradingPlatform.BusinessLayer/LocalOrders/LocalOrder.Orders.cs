namespace TradingPlatform.BusinessLayer.LocalOrders;

public partial class LocalOrder : IUniqueID
{
    /// <summary>The local order's id among all orders the panels list (local ids are the program's own).</summary>
    public string UniqueId => $"local|{this.Id}";
}
