namespace 낗;

using BinanceAPI.Clients.Abstractions;
using StreamConnectionManager.Models;

/// <summary>
/// The account stream processor of spot (and portfolio margin): the trading client, context and trading stream config
/// the account's user-data stream is run with. Its users are the trading sub-vendors, which are not in this build.
/// </summary>
internal class 낗냋 : 낙.낙냅
{
    public 낗냋(IBinanceTradingClient client, 낙.낙낱 context, StreamConnectionManagerConfig config)
    {
        this.Client = client;
        this.Context = context;
        this.Config = config;
    }

    public IBinanceTradingClient Client { get; }

    public 낙.낙낱 Context { get; }

    public StreamConnectionManagerConfig Config { get; }
}
