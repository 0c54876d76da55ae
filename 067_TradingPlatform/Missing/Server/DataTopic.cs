// The base of the Server generation's symbol topics (absent), written from its callers (SymbolDataTopic<T>): the
// part's provider base RtdDataProviderBase (src/RtdProviders) under the names they use; the sender is dropped on Dispose.
using TradingPlatform.BusinessLayer;
using TradingPlatform.RTD.Protocol;

namespace TradingPlatform.RTD.Server;

internal abstract class DataTopic : RtdProviders.RtdDataProviderBase
{
    protected Action<RtdMessageDataBase> messageSender;

    protected DataTopic(int topicId, Action<RtdMessageDataBase> messageSender)
        : base(topicId, messageSender)
    {
        this.messageSender = messageSender;
    }

    public override void Dispose()
    {
        this.messageSender = null;
        base.Dispose();
    }

    protected static Symbol FindSymbol(string symbolName, string connectionName) => ResolveSymbol(symbolName, connectionName);
}
