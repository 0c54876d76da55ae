// The base of the Internal generation's topics (absent), written from its callers: HeartbeatTopic, TableCellTopic.
using TradingPlatform.RTD.Protocol;
using TradingPlatform.RTD.Server;

namespace TradingPlatform.RTD.Internal;

/// <summary>A topic that sends its values through the connection's callback.</summary>
internal abstract class TopicBase : RtdTopic
{
    public int TopicId { get; }

    protected Action<RtdMessageDataBase> MessageCallback { get; private set; }

    protected TopicBase(int topicId, Action<RtdMessageDataBase> callback)
        : base(topicId, callback)
    {
        this.TopicId = topicId;
        this.MessageCallback = callback;
    }

    public override void Dispose()
    {
        this.MessageCallback = null;
    }
}
