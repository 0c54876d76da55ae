namespace TradingPlatform.BusinessLayer;

/// <summary>
/// Limits on a connection's trading requests: at most a number of requests of a type within a time window. Wait blocks
/// the sender until one more request of that type may go (or the token is cancelled).
/// </summary>
public class RequestsLimitation
{
    private readonly Dictionary<RequestType, (int Count, TimeSpan Window)> limits = new();
    private readonly Dictionary<RequestType, Queue<DateTime>> sent = new();
    private readonly object locker = new();

    public void SetLimit(RequestType type, int count, TimeSpan window)
    {
        lock (this.locker)
            this.limits[type] = (count, window);
    }

    public void Wait(RequestType type, CancellationToken token)
    {
        while (true)
        {
            TimeSpan delay;
            lock (this.locker)
            {
                if (!this.limits.TryGetValue(type, out var limit) || limit.Count <= 0)
                    return;
                if (!this.sent.TryGetValue(type, out var times))
                    this.sent[type] = times = new Queue<DateTime>();
                var now = DateTime.UtcNow;
                while (times.Count > 0 && now - times.Peek() >= limit.Window)
                    times.Dequeue();
                if (times.Count < limit.Count)
                {
                    times.Enqueue(now);
                    return;
                }
                delay = limit.Window - (now - times.Peek());
            }
            if (token.WaitHandle.WaitOne(delay > TimeSpan.Zero ? delay : TimeSpan.FromMilliseconds(1)))
                token.ThrowIfCancellationRequested();
        }
    }
}
