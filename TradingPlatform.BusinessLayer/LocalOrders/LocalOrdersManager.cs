namespace TradingPlatform.BusinessLayer.LocalOrders;

/// <summary>The local orders of the program: added, changed and removed ones are announced by Updated.</summary>
public sealed partial class LocalOrdersManager
{
    private readonly Dictionary<string, LocalOrder> orders = new();

    public event EventHandler<LocalOrderEventArgs> Updated;

    public LocalOrder[] Orders
    {
        get
        {
            lock (this.orders)
                return this.orders.Values.ToArray();
        }
    }

    /// <summary>Adds the order (giving it an id where it has none) and returns its id.</summary>
    public string AddOrder(LocalOrder order)
    {
        if (order == null)
            return null;

        order.Id ??= Guid.NewGuid().ToString("N");
        lock (this.orders)
            this.orders[order.Id] = order;
        this.Updated?.Invoke(this, new LocalOrderEventArgs(order, EntityLifecycle.Added));
        return order.Id;
    }

    public void RemoveOrder(string id)
    {
        if (string.IsNullOrEmpty(id))
            return;

        LocalOrder order;
        lock (this.orders)
        {
            if (!this.orders.Remove(id, out order))
                return;
        }
        this.Updated?.Invoke(this, new LocalOrderEventArgs(order, EntityLifecycle.Removed));
    }

    public LocalOrder GetOrderById(string id)
    {
        lock (this.orders)
            return id != null && this.orders.TryGetValue(id, out var order) ? order : null;
    }

    internal void OnOrderUpdated(LocalOrder order)
    {
        bool known;
        lock (this.orders)
            known = order.Id != null && this.orders.ContainsKey(order.Id);
        if (known)
            this.Updated?.Invoke(this, new LocalOrderEventArgs(order, EntityLifecycle.Updated));
    }
}
