using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer;

public sealed partial class Core
{
    /// <summary>Stops calling the handler with custom messages of the given ids (046's screener listens to its two
    /// answers, 777 and 778, and leaves them together); with no ids, with none of its ids left, it is removed.</summary>
    public void UnsubscribeFromCustomMessages(Action<CustomMessage> handler, params int[] messageIds)
    {
        if (messageIds == null || messageIds.Length == 0)
        {
            this.UnsubscribeFromCustomMessages(handler);
            return;
        }

        lock (this.customMessageLocker)
        {
            for (int i = this.customMessageHandlers.Count - 1; i >= 0; i--)
            {
                var (h, ids) = this.customMessageHandlers[i];
                if (h != handler)
                    continue;
                var left = ids.Except(messageIds).ToArray();
                // a handler subscribed to all ids (none given) keeps no list to take ids from: it is removed
                if (ids.Length == 0 || left.Length == 0)
                    this.customMessageHandlers.RemoveAt(i);
                else
                    this.customMessageHandlers[i] = (h, left);
            }
        }
    }
}
