/*
 * Keeps a connect message together with its topic id, which is read once here and does not follow
 * later changes to the message.
 */
using TradingPlatform.RTD.Protocol;

namespace TradingPlatform.RTD.Internal
{
  internal sealed class TopicConnectInfo
  {
    public int TopicId { get; private set; }
    public RtdMessageDataConnect ConnectDataMsg { get; private set; }
    public TopicConnectInfo(RtdMessageDataConnect message)
    {
      this.TopicId = message.TopicId;
      this.ConnectDataMsg = message;
    }
  }
}
