/*
 * Spaces callers evenly in time: requestsCount requests per perTime becomes a minimum gap between
 * slots, e.g. 10 per minute gives one slot every 6 seconds. WaitMyTurn blocks, polling every 100
 * ms, until that gap has passed since the last granted slot, and then claims the slot by recording
 * the current time. The wait also ends without claiming a slot when the caller's token or the
 * internal token is cancelled, and Dispose cancels the internal one.
 */
using System;
using System.Threading;
using TradingPlatform.BusinessLayer;

namespace DxFeedVendor.API
{
    class DxFeedLimitWaiter : IDisposable
    {
        private readonly TimeSpan periodBetweenRequests;
        private readonly object lockObject;
        private readonly CancellationTokenSource cts;
        /// <summary>
        /// Tick count of the last granted slot; it starts at 0, so the first call is never delayed.
        /// </summary>
        private long lastLoadingDateTime;

        public DxFeedLimitWaiter(int requestsCount, TimeSpan perTime)
        {
            if (requestsCount <= 0)
                throw new ArgumentOutOfRangeException("'requestsCount' cannot be less or equal zero.");

            cts = new();
            periodBetweenRequests = TimeSpan.FromTicks(perTime.Ticks / requestsCount);
            lockObject = new();
        }

        internal void WaitMyTurn(CancellationToken token)
        {
            // Only one thread at a time can check and claim a slot; other callers queue on the
            // lock and are served one gap apart.
            lock (lockObject)
            {
                while (!token.IsCancellationRequested
                    && !cts.IsCancellationRequested
                    && IsLoadingLimitReached())
                {
                    Thread.Sleep(100);
                }
            }
        }

        private bool IsLoadingLimitReached()
        {
            DateTime nowUTC = Core.Instance.TimeUtils.DateTimeUtcNow;
            // Checking the gap and storing the new time happen together under the caller's lock,
            // so one call both tests the slot and takes it.
            if (nowUTC.Ticks - lastLoadingDateTime < periodBetweenRequests.Ticks)
            {
                return true;
            }

            lastLoadingDateTime = nowUTC.Ticks;
            return false;
        }

        public void Dispose()
        {
            cts.Cancel();
            cts.Dispose();
        }
    }
}
