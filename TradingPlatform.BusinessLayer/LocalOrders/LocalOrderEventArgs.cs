namespace TradingPlatform.BusinessLayer.LocalOrders;

/// <summary>A local order that was added, changed or removed.</summary>
public class LocalOrderEventArgs : EventArgs
{
    public LocalOrder LocalOrder { get; }
    public EntityLifecycle Lifecycle { get; }

    public LocalOrderEventArgs(LocalOrder localOrder, EntityLifecycle lifecycle)
    {
        this.LocalOrder = localOrder;
        this.Lifecycle = lifecycle;
    }
}
