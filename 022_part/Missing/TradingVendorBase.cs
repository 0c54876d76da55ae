namespace 낙;

using BinanceVendor.Infrastructure;
using StreamConnectionManager;
using StreamConnectionManager.Abstractions;
using StreamConnectionManager.Models;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

/// <summary>
/// Base of the trading sub-vendors (BinanceTradingVendorBase and its spot form SpotTradingVendor): it holds the connection's context and
/// message factory, offers the order types, and joins the account's stream manager, whose config the subclass takes
/// from its account stream processor (accountStreamConfig) before it connects. The subclass subscribes and unsubscribes the account's
/// streams through Subscribe/Unsubscribe and gets their messages in OnMessage.
/// </summary>
internal abstract class TradingVendorBase : BinanceVendorBase, ITradingVendor, IStreamListener
{
    /// <summary>The config of the account's stream manager (the account stream processor's); the ctor's when not set.</summary>
    private protected StreamConnectionManagerConfig? accountStreamConfig;

    protected TradingVendorBase(StreamConnectionManagerConfig config)
        : base(config)
    {
    }

    /// <summary>The part's stream base joins the account's stream manager (the account stream processor's config where set).</summary>
    public override ConnectionResult Connect(ConnectRequestParameters parameters)
    {
        this.config = this.accountStreamConfig ?? this.config;

        return base.Connect(parameters);
    }

    /// <summary>The account's stream manager is the connection's own: the manager of one address makes every stream's adapter
    /// as its first listener's (its kind and secret key).</summary>
    StreamConnectionManagerKey IStreamListener.ManagerKey => new StreamConnectionManagerKey(this.Id, this.Context.Settings.StreamConnectionLibrary);

    /// <summary>The exchange's plain order types: limit (good till cancel, immediate or cancel, fill or kill) and market.</summary>
    public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token) => new List<OrderType>
    {
        new LimitOrderType(TimeInForce.GTC, TimeInForce.IOC, TimeInForce.FOK),
        new MarketOrderType(TimeInForce.IOC),
    };

    /// <summary>
    /// Futures: connects the trading side anew (after its account stream's key expired): disconnect, then connect
    /// with the connection's token, which reloads the account and subscribes its stream again.
    /// </summary>
    private protected void Reconnect()
    {
        this.Disconnect();
        this.Connect(new ConnectRequestParameters { CancellationToken = this.Context.ConnectionCancellation });
    }
}
