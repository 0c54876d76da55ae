namespace 낗;

using BinanceAPI.Clients.Abstractions;
using BinanceAPI.Clients.Models.ApiLimits;
using BinanceVendor.StreamProviders.UserDataStreams;
using StreamConnectionManager.Models;

/// <summary>
/// The listen-key account stream processor (the minimal spot builder's): ListenKeyUserDataStream with what it leaves
/// to its subclass, opening the listen key (kept in the context's cache) and giving the trading stream config.
/// </summary>
internal class SpotListenKeyUserDataStream : ListenKeyUserDataStream
{
    private readonly IBinanceTradingClient client;
    private readonly 낙.VendorContext context;
    private readonly StreamConnectionManagerConfig config;

    public SpotListenKeyUserDataStream(IBinanceTradingClient client, 낙.VendorContext context, StreamConnectionManagerConfig config)
        : base(client, context, config)
    {
        this.client = client;
        this.context = context;
        this.config = config;
    }

    public override StreamConnectionManagerConfig CreateConfig(CancellationToken cancellationToken)
    {
        this.context.Cache.ListenKey = 낙.BinanceResponseExtensions.GetResult(this.client.CreateListenKeyAsync(BinanceRequestPriority.High, cancellationToken), out _);
        return this.config;
    }
}
