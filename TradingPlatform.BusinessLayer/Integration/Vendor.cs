namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>
/// A connection's driver for one exchange or data feed. The core's Connection calls its members; what it returns or
/// pushes (PushMessage) becomes the core's symbols, accounts, orders, positions and trades. Every member has a
/// default, so a vendor overrides only what its source offers.
/// </summary>
public abstract partial class Vendor
{
    /// <summary>Messages the vendor pushes; the connection that owns the vendor (or a vendor that wraps it) listens.</summary>
    public event EventHandler<VendorEventArgs> NewMessage;

    protected void PushMessage(Message message) => this.NewMessage?.Invoke(this, new VendorEventArgs(message));

    public virtual ConnectionResult Connect(ConnectRequestParameters connectRequestParameters) => ConnectionResult.CreateSuccess();

    public virtual void OnConnected(CancellationToken token)
    { }

    public virtual void Disconnect()
    { }

    public virtual PingResult Ping() => new() { State = PingEnum.Connected };

    public virtual IList<MessageAccount> GetAccounts(CancellationToken token) => new List<MessageAccount>();

    public virtual IList<MessageSymbol> GetSymbols(CancellationToken token) => new List<MessageSymbol>();

    public virtual IList<MessageOpenOrder> GetPendingOrders(CancellationToken token) => new List<MessageOpenOrder>();

    public virtual IList<MessageOpenPosition> GetPositions(CancellationToken token) => new List<MessageOpenPosition>();

    public virtual IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters) => new List<IHistoryItem>();

    public virtual void SubscribeSymbol(SubscribeQuotesParameters parameters)
    { }

    public virtual void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
    { }

    public virtual IList<MessageOrderHistory> GetOrdersHistory(OrdersHistoryRequestParameters parameters) => new List<MessageOrderHistory>();

    public virtual IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters) => new List<MessageTrade>();

    public virtual void SendCustomRequest(RequestParameters parameters)
    { }

    /// <summary>The vendor's own profit and loss of a position or trade; null lets the core compute it.</summary>
    public virtual PnL CalculatePnL(PnLRequestParameters parameters) => null;
}
