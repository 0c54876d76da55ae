// The EasyRTD subscriptions' bases (absent), written from their callers: RtdDataProvider.Create makes the
// subscriptions as its topics (Missing/Providers/Joins.cs), so they stand on its provider base under the names they use.
using TradingPlatform.BusinessLayer;
using TradingPlatform.RTD.Protocol;

namespace EasyRTD.Servers.DataType;

internal abstract class SubscriptionBase : RtdProviders.RtdDataProviderBase
{
    protected SubscriptionBase(int topicId, Action<RtdMessageDataBase> onDataUpdate)
        : base(topicId, onDataUpdate)
    {
    }

    protected int TopicId => this.topicId;

    protected Action<RtdMessageDataBase> OnDataUpdate => this.sendMessage;
}

internal abstract class SymbolSubscriptionBase : SubscriptionBase
{
    protected SymbolSubscriptionBase(int topicId, Action<RtdMessageDataBase> onDataUpdate)
        : base(topicId, onDataUpdate)
    {
    }

    protected static Symbol GetSymbol(string symbolId, string connectionName) => ResolveSymbol(symbolId, connectionName);
}
