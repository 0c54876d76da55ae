namespace TradingPlatform.BusinessLayer
{
    /// <summary>Where a sessions set's trading day begins (the chart's POC lines shift their day windows by it).</summary>
    public static class SessionsContainerSessionOffset
    {
        /// <summary>
        /// The offset (ticks) of the trading day's start from midnight: the earliest start among the container's active
        /// sessions (only its main sessions when <paramref name="mainSessionsOnly"/> and it has any); a session that runs
        /// over midnight starts the day before, so its offset is negative. The start is a time of day in the given time
        /// zone, or with <paramref name="useLocalSessionTimings"/> the sessions' own time of day in their template's zone.
        /// 0 where the container has no active sessions of its own.
        /// </summary>
        public static long GetSessionOffset(this ISessionsContainer container, TimeZone timeZone, bool useLocalSessionTimings = false, bool mainSessionsOnly = false)
        {
            if (container is not CustomSessionsContainer custom)
                return 0;

            var sessions = custom.Sessions.Where(s => s.IsActive).ToList();
            if (mainSessionsOnly && sessions.Any(s => s.Type == SessionType.Main))
                sessions = sessions.Where(s => s.Type == SessionType.Main).ToList();
            if (sessions.Count == 0)
                return 0;

            var sessionsZone = custom.TimeZone?.TimeZoneInfo ?? TimeZoneInfo.Utc;
            var targetZone = timeZone?.TimeZoneInfo ?? TimeZoneInfo.Utc;
            var today = TimeZoneInfo.ConvertTimeFromUtc(DateTime.UtcNow, sessionsZone).Date;

            long? earliest = null;
            foreach (var session in sessions)
            {
                var open = today + session.OpenOffset;
                var close = today + session.CloseOffset;
                if (close <= open)
                    close = close.AddDays(1);

                if (!useLocalSessionTimings)
                {
                    open = ToZone(open, sessionsZone, targetZone);
                    close = ToZone(close, sessionsZone, targetZone);
                }

                // the session's trading day is the day it closes on (a close at midnight still belongs to the day before)
                var day = close.AddTicks(-1).Date;
                var offset = (open - day).Ticks;
                if (earliest == null || offset < earliest)
                    earliest = offset;
            }

            return earliest ?? 0;
        }

        private static DateTime ToZone(DateTime time, TimeZoneInfo from, TimeZoneInfo to)
        {
            time = DateTime.SpecifyKind(time, DateTimeKind.Unspecified);
            // a time skipped by a clock change is taken an hour later
            if (from.IsInvalidTime(time))
                time = time.AddHours(1);
            return TimeZoneInfo.ConvertTime(time, from, to);
        }
    }
}
