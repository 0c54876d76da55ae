using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer;

public sealed partial class Core
{
    private readonly object customMessageLocker = new();
    private readonly List<(Action<CustomMessage> Handler, int[] MessageIds)> customMessageHandlers = new();
    private bool customMessagesForwarded;

    /// <summary>Calls the handler with each custom message of the given ids (all if none given) that any connection's
    /// vendor sends (046's Market Replay panel follows the replay's progress this way).</summary>
    public void SubscribeToCustomMessages(Action<CustomMessage> handler, params int[] messageIds)
    {
        bool forwardNow;
        lock (this.customMessageLocker)
        {
            this.customMessageHandlers.Add((handler, messageIds ?? Array.Empty<int>()));
            forwardNow = !this.customMessagesForwarded;
            this.customMessagesForwarded = true;
        }

        if (!forwardNow)
            return;
        this.Connections.ConnectionAdded += connection => connection.ForwardCustomMessages(this.OnCustomMessage);
        foreach (var connection in this.Connections.All)
            connection.ForwardCustomMessages(this.OnCustomMessage);
    }

    public void UnsubscribeFromCustomMessages(Action<CustomMessage> handler)
    {
        lock (this.customMessageLocker)
            this.customMessageHandlers.RemoveAll(h => h.Handler == handler);
    }

    private void OnCustomMessage(CustomMessage message)
    {
        (Action<CustomMessage> Handler, int[] MessageIds)[] handlers;
        lock (this.customMessageLocker)
            handlers = this.customMessageHandlers.ToArray();
        foreach (var (handler, ids) in handlers)
        {
            if (ids.Length > 0 && !ids.Contains(message.MessageId))
                continue;
            try
            {
                handler(message);
            }
            catch (Exception ex)
            {
                this.Loggers.Log(ex);
            }
        }
    }
}
