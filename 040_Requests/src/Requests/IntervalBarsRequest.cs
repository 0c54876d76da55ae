/*
 * Adds the interval, interval type and label flag to the history fields and marks responses as
 * interval bars; it always passes the default 2,500 datapoints per send to the base.
 */
#nullable enable

namespace Requests;

/// <summary>
/// Base class describing Interval bars requests.
/// </summary>
internal abstract class IntervalBarsRequest : HistoryRequest
{
    public override FeedResponseType ResponceType => FeedResponseType.IntervalBars;

    public int Interval { get; private set; }

    public string IntervalType { get; private set; }

    public int LabelAtBeginning { get; private set; }

    public IntervalBarsRequest(string symbol, int interval, int maxDatapoints = 0, int dataDirection = 1, string intervalType = "s", int labelAtBeginning = 1) : base(symbol, maxDatapoints, dataDirection)
    {
        if (interval <= 0)
        {
            throw new ArgumentException(Strings.IntervalPositiveMessage());
        }

        // One day's TotalSeconds is 86400, so 1 through 86399 pass; for example, 60 passes and
        // 86400 throws.
        if (interval >= TimeSpan.FromDays(1).TotalSeconds)
        {
            throw new ArgumentException(Strings.IntervalTooLongMessage());
        }

        Interval = interval;
        IntervalType = intervalType;
        LabelAtBeginning = labelAtBeginning;
    }
}
