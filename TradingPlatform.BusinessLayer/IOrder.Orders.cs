namespace TradingPlatform.BusinessLayer;

/// <summary>
/// What the orders panel shows of any order. Kinds that don't have a fact answer its default here: a local order has
/// filled nothing, has no fill price, status or update time of a server; a history state doesn't change.
/// </summary>
public partial interface IOrder
{
    double FilledQuantity => 0;
    double AverageFillPrice => double.NaN;
    OrderStatus Status => OrderStatus.Opened;
    string OriginalStatus => null;
    DateTime LastUpdateTime => default;
    DateTime ExpirationTime => default;
    string Comment => null;
    string Remarks => null;
    AdditionalInfoCollection AdditionalInfo => null;

    /// <summary>The stop-losses and take-profits attached to the order.</summary>
    SlTpHolder[] StopLossItems => this.StopLoss is { } holder ? new[] { holder } : Array.Empty<SlTpHolder>();
    SlTpHolder[] TakeProfitItems => this.TakeProfit is { } holder ? new[] { holder } : Array.Empty<SlTpHolder>();
    SlTpHolder StopLoss => null;
    SlTpHolder TakeProfit => null;

    /// <summary>Raised when the order changes (a history state never does).</summary>
    event Action<IOrder> Updated
    {
        add { }
        remove { }
    }
}

public partial interface ITradingObject
{
    /// <summary>The object's id on its connection (an order's or position's id).</summary>
    string Id => null;
}
