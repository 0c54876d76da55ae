namespace TradingPlatform.BusinessLayer;

public sealed partial class Core
{
    /// <summary>A trading request is about to go to the vendor of any connection (the sender is the connection).</summary>
    public event EventHandler<RequestEventArgs> NewRequest;

    internal void OnNewRequest(Connection connection, RequestParameters parameters)
        => this.NewRequest?.Invoke(connection, new RequestEventArgs(parameters));

    /// <summary>Cancels a working order through the vendor of its connection.</summary>
    public TradingOperationResult CancelOrder(IOrder order, string sendingSource = null)
        => this.CancelOrder(new CancelOrderRequestParameters { Order = order as Order, SendingSource = sendingSource });
}
