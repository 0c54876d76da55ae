using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.BusinessLayer
{
    /// <summary>What the TPO chart asks of a sessions set and its sessions.</summary>
    public static class SessionsContainerTimeFrames
    {
        extension(ISessionsContainer container)
        {
            /// <summary>Whether the bar's start lies in one of the sessions.</summary>
            public bool Contains(IHistoryItem item) => item != null && container.ContainsDate(new DateTime(item.TicksLeft, DateTimeKind.Utc));

            /// <summary>The session intervals that overlap the time range, in time order.</summary>
            public IEnumerable<Interval<DateTime>> EnumerateSessionTimeFrames(DateTime from, DateTime to)
            {
                var utc = DateTime.SpecifyKind(from, DateTimeKind.Utc);
                var end = DateTime.SpecifyKind(to, DateTimeKind.Utc);
                var step = TimeSpan.FromMinutes(1);
                while (utc <= end)
                {
                    var interval = container.GetSessionInterval(utc);
                    if (interval.IsEmpty)
                    {
                        utc = utc.Add(step);
                        continue;
                    }
                    yield return interval;
                    if (interval.To == DateTime.MaxValue)
                        yield break;
                    utc = interval.To.AddTicks(1);
                }
            }
        }

        extension(ISession session)
        {
            /// <summary>Whether it is a main (regular) session.</summary>
            public bool IsPrimary => session.Type == SessionType.Main;
        }
    }
}
