/*
 * Builds a fixed set of fixed-window limiters that are waited on before REST calls. One global
 * limiter of 120 requests per 5 seconds is placed in front of every per-endpoint cache. Each cache
 * maps a category to its own limiter, so a call waits first on the global budget and then on the
 * category budget. The fee-rate and wallet-balance limiters are not wrapped in a cache and are not
 * tied to the global one.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

namespace BybitV5API.API.RateLimit
{
    internal class BybitRateLimitManager
    {
        /// <summary>
        /// This single instance is handed to every cache below, so all of their calls draw on one
        /// shared 120 per 5 second budget.
        /// </summary>
        public BybitRateLimitWaiter GlobalLimiter { get; }

        // https://bybit-exchange.github.io/docs/v5/position/position-info
        public BybitRateLimitWaiterCache OpenPositions { get; }

        // https://bybit-exchange.github.io/docs/v5/order/open-order
        public BybitRateLimitWaiterCache OpenOrders { get; }

        // https://bybit-exchange.github.io/docs/v5/order/execution
        public BybitRateLimitWaiterCache UserTrades { get; }

        // https://bybit-exchange.github.io/docs/v5/order/order-list
        public BybitRateLimitWaiterCache OrdersHistory { get; }

        // https://bybit-exchange.github.io/docs/v5/order/order-list
        public BybitRateLimitWaiterCache PlaceOrder { get; }

        //https://bybit-exchange.github.io/docs/v5/account/fee-rate
        public BybitRateLimitWaiter GetFeeRates { get; }

        //https://bybit-exchange.github.io/docs/v5/account/wallet-balance
        public BybitRateLimitWaiter GetWalletBalances { get; }

        // https://bybit-exchange.github.io/docs/v5/position/leverage
        public BybitRateLimitWaiterCache SetLeverage { get; }

        /// <summary>
        /// Only Linear, Inverse, Option and Spot keys are used, and no cache lists all four. A
        /// category missing from a cache passes through that cache's WaitMyTurn with no wait at
        /// all, not even on the global limiter, e.g. Spot for OpenOrders or Option for UserTrades.
        /// </summary>
        public BybitRateLimitManager() {
            GlobalLimiter =
                new BybitRateLimitWaiter(120, TimeSpan.FromSeconds(5));

            GetFeeRates = new BybitRateLimitWaiter(
                10, TimeSpan.FromSeconds(1));
            GetWalletBalances = new BybitRateLimitWaiter(
                10, TimeSpan.FromSeconds(1));

            // The same instance is placed under both keys, so linear and inverse position queries
            // share one 10 per second budget instead of getting 10 each.
            BybitRateLimitWaiter linearInversePositionLimiter =
                new BybitRateLimitWaiter(10, TimeSpan.FromSeconds(1));

            OpenPositions = new BybitRateLimitWaiterCache(
                GlobalLimiter,
                new Dictionary<BybitCategory, BybitRateLimitWaiter> {
                    [BybitCategory.Linear] = linearInversePositionLimiter,
                    [BybitCategory.Inverse] = linearInversePositionLimiter,
                });

            // Each key gets its own instance, so linear and inverse get 10 per second each and
            // options get 20, all beneath the global limiter.
            OpenOrders = new BybitRateLimitWaiterCache(
                GlobalLimiter,
                new Dictionary<BybitCategory, BybitRateLimitWaiter> {
                    [BybitCategory.Linear] =
                        new BybitRateLimitWaiter(10, TimeSpan.FromSeconds(1)),
                    [BybitCategory.Inverse] =
                        new BybitRateLimitWaiter(10, TimeSpan.FromSeconds(1)),
                    [BybitCategory.Option] =
                        new BybitRateLimitWaiter(20, TimeSpan.FromSeconds(1))
                });

            // Shared by linear and inverse in the same way as positions, while spot gets its own
            // budget of 20 per second.
            BybitRateLimitWaiter linearInverseUserTrades =
                new BybitRateLimitWaiter(10, TimeSpan.FromSeconds(1));

            UserTrades = new BybitRateLimitWaiterCache(
                GlobalLimiter,
                new Dictionary<BybitCategory, BybitRateLimitWaiter> {
                    [BybitCategory.Linear] = linearInverseUserTrades,
                    [BybitCategory.Inverse] = linearInverseUserTrades,
                    [BybitCategory.Spot] =
                        new BybitRateLimitWaiter(20, TimeSpan.FromSeconds(1))
                });

            // OrdersHistory and PlaceOrder build fresh instances, so their counts stay independent
            // of open-order queries and of each other.
            OrdersHistory = new BybitRateLimitWaiterCache(
                GlobalLimiter,
                new Dictionary<BybitCategory, BybitRateLimitWaiter> {
                    [BybitCategory.Linear] =
                        new BybitRateLimitWaiter(10, TimeSpan.FromSeconds(1)),
                    [BybitCategory.Inverse] =
                        new BybitRateLimitWaiter(10, TimeSpan.FromSeconds(1)),
                    [BybitCategory.Option] =
                        new BybitRateLimitWaiter(20, TimeSpan.FromSeconds(1))
                });

            PlaceOrder = new BybitRateLimitWaiterCache(
                GlobalLimiter,
                new Dictionary<BybitCategory, BybitRateLimitWaiter> {
                    [BybitCategory.Linear] =
                        new BybitRateLimitWaiter(10, TimeSpan.FromSeconds(1)),
                    [BybitCategory.Inverse] =
                        new BybitRateLimitWaiter(10, TimeSpan.FromSeconds(1)),
                    [BybitCategory.Option] =
                        new BybitRateLimitWaiter(20, TimeSpan.FromSeconds(1))
                });

            // Shared by linear and inverse, giving one 10 per second leverage budget across both.
            BybitRateLimitWaiter linearLeverage =
                new BybitRateLimitWaiter(10, TimeSpan.FromSeconds(1));
            SetLeverage = new BybitRateLimitWaiterCache(
                GlobalLimiter,
                new Dictionary<BybitCategory, BybitRateLimitWaiter> {
                    [BybitCategory.Linear] = linearLeverage,
                    [BybitCategory.Inverse] = linearLeverage
                });
        }
    }

    /// <summary>
    /// Fixed-window counter: up to requestCount calls pass in each window of perTime, and the next
    /// call blocks until that window ends. With 10 per second, an 11th call arriving 300 ms after
    /// the window began sleeps about 700 ms. It then opens a new window in which it counts as 1.
    /// </summary>
    public class BybitRateLimitWaiter
    {
        private readonly int requestCount;
        private readonly TimeSpan perTime;

        /// <summary>
        /// Both are changed only inside the lock. lastResetTime starts at DateTime.MinValue, so the
        /// first call always opens a fresh window.
        /// </summary>
        private int currentCount;
        private DateTime lastResetTime;
        private readonly object lockObject = new();

        public BybitRateLimitWaiter(int requestCount, TimeSpan perTime)
        {
            this.requestCount = requestCount;
            this.perTime = perTime;
        }

        public void WaitMyTurn(CancellationToken token)
        {
            // The sleep happens while the lock is held, so concurrent callers queue behind the
            // sleeping one and are let through one at a time.
            lock (lockObject) {
                DateTime startWait = DateTime.UtcNow;

                if (currentCount >= requestCount) {
                    var duration = startWait - lastResetTime;

                    if (duration < perTime) {
                        int milliseconds = (int)(perTime - duration).TotalMilliseconds;
                        // If the token is cancelled, Wait throws OperationCanceledException out of
                        // the lock before the count is touched.
                        if (milliseconds > 0) Task.Delay(milliseconds, token).Wait(token);
                        startWait = DateTime.UtcNow;
                    }

                    // The new window starts at the time after the sleep, so it is timed from when
                    // the blocked call actually proceeds.
                    currentCount = 0;
                    lastResetTime = startWait;
                }
                else if (startWait - lastResetTime > perTime) {
                    // Below the limit, a window older than perTime is discarded, so old counts
                    // never cause a wait.
                    currentCount = 0;
                    lastResetTime = startWait;
                }

                // Every call that gets through, whether it waited or not, takes one slot in the
                // current window.
                currentCount++;
            }
        }
    }
}
