using System.Collections.Concurrent;
using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer;

public partial class BusinessObjects
{
    private readonly ConcurrentDictionary<string, Exchange> exchanges = new();

    public Exchange[] Exchanges => this.exchanges.Values.ToArray();

    internal void AddOrUpdate(MessageAsset message)
    {
        if (message?.Id == null)
            return;
        var asset = this.GetOrCreateAsset(message.Id);
        asset.Name = message.Name ?? message.Id;
        asset.IsoCode = message.IsoCode;
    }

    internal void AddOrUpdate(MessageExchange message)
    {
        if (message?.Id == null)
            return;
        this.exchanges[message.Id] = new Exchange { Id = message.Id, ExchangeName = message.ExchangeName, ConnectionId = this.connection?.Id };
    }
}
