using System.Collections.Concurrent;
using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer.Utils;

/// <summary>
/// News updates for a vendor whose feed is only polled: every period, each subscription asks the vendor's GetNews for
/// the headlines since its last poll and pushes those not pushed before (by id).
/// </summary>
public sealed class NewsRealtimeByTimerUpdater : IDisposable
{
    private readonly Action<Message> pushMessage;
    private readonly Func<GetNewsRequestParameters, IEnumerable<MessageNewsHeadline>> getNews;
    private readonly ConcurrentDictionary<string, (SubscribeNewsRequestParameters Parameters, DateTime LastPoll)> subscriptions = new();
    private readonly ConcurrentDictionary<string, byte> pushedIds = new();
    private readonly Timer timer;
    private int polling;

    public NewsRealtimeByTimerUpdater(Action<Message> pushMessage, Func<GetNewsRequestParameters, IEnumerable<MessageNewsHeadline>> getNews, TimeSpan period)
    {
        this.pushMessage = pushMessage;
        this.getNews = getNews;
        this.timer = new Timer(_ => this.Poll(), null, period, period);
    }

    public void SubscribeNewsUpdates(SubscribeNewsRequestParameters parameters)
        => this.subscriptions[parameters.SubscribeId ?? string.Empty] = (parameters, Core.Instance.TimeUtils.DateTimeUtcNow);

    public void UnsubscribeNewsUpdates(SubscribeNewsRequestParameters parameters)
        => this.subscriptions.TryRemove(parameters.SubscribeId ?? string.Empty, out _);

    /// <summary>One round of polls (the timer's tick); a round still running skips the next tick.</summary>
    public void Poll()
    {
        if (Interlocked.Exchange(ref this.polling, 1) == 1)
            return;
        try
        {
            foreach (var (id, subscription) in this.subscriptions.ToArray())
            {
                var now = Core.Instance.TimeUtils.DateTimeUtcNow;
                try
                {
                    var headlines = this.getNews(new GetNewsRequestParameters
                    {
                        From = subscription.LastPoll,
                        To = now,
                        AdditionalParameters = subscription.Parameters.AdditionalParameters
                    });
                    foreach (var headline in headlines ?? Enumerable.Empty<MessageNewsHeadline>())
                    {
                        if (headline.Id == null || this.pushedIds.TryAdd(headline.Id, 0))
                            this.pushMessage(headline);
                    }
                    if (this.subscriptions.ContainsKey(id))
                        this.subscriptions[id] = (subscription.Parameters, now);
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }
            }
        }
        finally
        {
            Volatile.Write(ref this.polling, 0);
        }
    }

    public void Dispose()
    {
        this.timer.Dispose();
        this.subscriptions.Clear();
    }
}
