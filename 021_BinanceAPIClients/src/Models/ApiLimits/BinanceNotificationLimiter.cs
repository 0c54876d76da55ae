/*
 * Throttles repeated notices: IsAllowed is true on first use, and after that only if more than the
 * period has passed since the previous call.
 */
using BinanceAPI.Clients.Business;
using System;

namespace BinanceAPI.Clients.Models.ApiLimits
{
    internal class BinanceNotificationLimiter
    {
        private readonly TimeSpan period;
        private readonly object locker;
        private DateTime previousNotificationTime;

        public BinanceNotificationLimiter(TimeSpan period)
        {
            this.period = period;
            locker = new object();
        }

        public bool IsAllowed()
        {
            lock (locker)
            {
                try
                {
                    if (previousNotificationTime == default)
                        return true;

                    return BinanceApiLimiter.UtcNow - previousNotificationTime > period;
                }
                finally
                {
                    // Runs on every call, refused ones too: with a 10 s period, calls at 0, 5 and
                    // 12 s give true, false, false.
                    previousNotificationTime = BinanceApiLimiter.UtcNow;
                }
            }
        }
    }
}
