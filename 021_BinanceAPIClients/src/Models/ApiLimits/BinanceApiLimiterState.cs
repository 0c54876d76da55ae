/*
 * Tracks used weight for one limits key and gates calls by priority. CheckLimitExceeded is awaited
 * before each call. Once the weight nears the caller's threshold, it holds that caller until the
 * next minute and then zeroes the count. ProcessHeaders runs after each response and sets the
 * count from the server header or estimates it.
 */
using BinanceAPI.Clients.Business;
using BinanceAPI.Clients.Extensions;
using System;
using System.Collections.Generic;
using System.Net.Http.Headers;
using System.Threading;
using System.Threading.Tasks;

namespace BinanceAPI.Clients.Models.ApiLimits
{
    internal class BinanceApiLimiterState
    {
        /// <summary>
        /// Server-reported weight, or a local estimate when the header is missing.
        /// </summary>
        private int currentUsedWeight;

        private readonly string headerName;
        private readonly int weightLimit;
        private readonly EventHandler<BinanceApiLimiterEventArgs> notificationHandler;
        private readonly IDictionary<BinanceRequestPriority, PriorityState> states;
        /// <summary>
        /// Exact URL strings mapped to the weight added when no header is returned; any other URL
        /// adds 1.
        /// </summary>
        private static readonly IDictionary<string, int> urlWeightDefaults = new Dictionary<string, int>
        {
            {"https://fapi.binance.com/fapi/v1/ping", 1}
        };

        public double UsedWeightPercent => currentUsedWeight * 100.0 / weightLimit;

        public BinanceApiLimiterState(string headerName, int weightLimit, EventHandler<BinanceApiLimiterEventArgs> notificationHandler)
        {
            this.headerName = headerName;
            this.weightLimit = weightLimit;
            this.notificationHandler = notificationHandler;

            // Example for 6000: Low may use up to 3000, Medium up to 4800 and High the full 6000,
            // so lower priorities stop first.
            states = new Dictionary<BinanceRequestPriority, PriorityState>
            {
                [BinanceRequestPriority.Low] = new PriorityState((int)(weightLimit * 0.5)),
                [BinanceRequestPriority.Medium] = new PriorityState((int)(weightLimit * 0.8)),
                [BinanceRequestPriority.High] = new PriorityState(weightLimit),
            };
        }

        public async Task CheckLimitExceeded(BinanceRequestPriority priority, CancellationToken cancellation)
        {
            var state = states[priority];

            var releaseRequired = false;

            try
            {
                // One semaphore per priority: same-priority callers pass one at a time and queue
                // behind any caller that is waiting out the minute.
                await state.Semaphore.WaitAsync(cancellation);
                // Set only after the wait succeeds, so a cancelled WaitAsync does not release a
                // slot it never took.
                releaseRequired = true;

                // Integer math: with a MaxWeight of 3000, a weight of 2970 gives 99 and blocks,
                // while 2969 gives 98 and passes.
                if (currentUsedWeight * 100 / state.MaxWeight >= 99)
                {
                    if (state.NotificationLimiter.IsAllowed())
                    {
                        Notify(new BinanceApiLimiterEventArgs
                        {
                            Type = BinanceApiLimiterNotificationType.LimitReached,
                            Priority = priority,
                            Message = $"Limits {priority} level reached. ({currentUsedWeight}/{state.MaxWeight})"
                        });
                    }

                    await Task.Delay(BinanceApiLimiter.GetTimeToNextMinute(), cancellation);

                    currentUsedWeight = 0;
                }
            }
            finally
            {
                if (releaseRequired)
                    state.Semaphore.Release();
            }
        }

        public void ProcessHeaders(string url, HttpResponseHeaders headers)
        {
            if (headers.TryGetUsedWeight(headerName, out var weight))
            {
                // A header value overrides the local estimate instead of adding to it.
                currentUsedWeight = weight;
            }
            else
            {
                if (urlWeightDefaults.TryGetValue(url, out var addWeight))
                    currentUsedWeight += addWeight;
                else
                    currentUsedWeight++;
            }
        }

        public override string ToString() => $"Header: {headerName}, Used weight: {currentUsedWeight}";

        class PriorityState
        {
            public int MaxWeight { get; }

            public SemaphoreSlim Semaphore { get; }

            public BinanceNotificationLimiter NotificationLimiter { get; }

            public PriorityState(int maxWeight)
            {
                MaxWeight = maxWeight;
                Semaphore = new SemaphoreSlim(1, 1);
                NotificationLimiter = new BinanceNotificationLimiter(TimeSpan.FromSeconds(10));
            }
        }


        void Notify(BinanceApiLimiterEventArgs e) => notificationHandler?.Invoke(this, e);
    }
}
