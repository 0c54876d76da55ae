using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer;

/// <summary>The working order's facts the orders panel shows, from the vendor's last message of it.</summary>
public partial class Order : IUniqueID
{
    private readonly Dictionary<Action<IOrder>, Action<Order>> updatedHandlers = new();

    /// <summary>The order's id unique among all connections.</summary>
    public string UniqueId => $"{this.ConnectionId}|{this.Id}";

    public DateTime ExpirationTime { get; private set; }
    public string OriginalStatus { get; private set; }
    public AdditionalInfoCollection AdditionalInfo { get; private set; }
    public SlTpHolder StopLoss { get; private set; }
    public SlTpHolder TakeProfit { get; private set; }

    /// <summary>The order's changes as any order's (each handler is called with this order).</summary>
    event Action<IOrder> IOrder.Updated
    {
        add
        {
            if (value == null)
                return;
            Action<Order> handler = o => value(o);
            lock (this.updatedHandlers)
                this.updatedHandlers[value] = handler;
            this.Updated += handler;
        }
        remove
        {
            if (value == null)
                return;
            Action<Order> handler;
            lock (this.updatedHandlers)
                if (!this.updatedHandlers.Remove(value, out handler))
                    return;
            this.Updated -= handler;
        }
    }

    private void ApplyDetails(MessageOpenOrder message)
    {
        this.ExpirationTime = message.ExpirationTime;
        this.OriginalStatus = message.OriginalStatus;
        this.AdditionalInfo = message.AdditionalInfoItems is { Count: > 0 } items ? new AdditionalInfoCollection(items.ToArray()) : null;
        this.StopLoss = message.StopLoss;
        this.TakeProfit = message.TakeProfit;
    }
}
