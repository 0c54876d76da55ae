/*
 * Throttles API calls with per-key weight states. Create hands out one shared limiter per name and
 * registers a state per rule. ApiCall finds the state for the call's key and passes the call to
 * the direct or the queueing invoker, depending on load. All notices surface through the
 * Notification event.
 */
using BinanceAPI.Clients.Models;
using BinanceAPI.Clients.Models.ApiLimits;
using Newtonsoft.Json.Linq;
using Refit;
using System;
using System.Collections.Concurrent;
using System.Threading;
using System.Threading.Tasks;

namespace BinanceAPI.Clients.Business
{
    public class BinanceApiLimiter
    {
        private readonly ConcurrentDictionary<BinanceApiLimitsKey, BinanceApiLimiterState> statesCache;
        /// <summary>
        /// Static, so every Create with the same name shares one limiter and its weight counters.
        /// </summary>
        private static readonly ConcurrentDictionary<string, BinanceApiLimiter> limitersCache = new ConcurrentDictionary<string, BinanceApiLimiter>();
        private readonly BinanceApiLimiterAsyncInvoker asyncInvoker;
        private readonly BinanceApiLimiterQueueInvoker queueInvoker;

        public static Func<DateTime> UtcTimeFunc { get; set; }

        internal static DateTime UtcNow => UtcTimeFunc?.Invoke() ?? DateTime.UtcNow;

        public event EventHandler<BinanceApiLimiterEventArgs> Notification;

        BinanceApiLimiter()
        {
            statesCache = new ConcurrentDictionary<BinanceApiLimitsKey, BinanceApiLimiterState>();
            asyncInvoker = new BinanceApiLimiterAsyncInvoker(Notify);
            queueInvoker = new BinanceApiLimiterQueueInvoker(Notify);
        }

        public static BinanceApiLimiter Create(string key, params BinanceApiLimitsRule[] apiLimitsRules)
        {
            // An existing limiter is reused, and TryAdd keeps any state already registered, so a
            // repeated rule key does not change its header or limit.
            if (!limitersCache.TryGetValue(key, out var limiter))
                limitersCache.TryAdd(key, limiter = new BinanceApiLimiter());

            foreach (var apiLimitsRule in apiLimitsRules)
            {
                limiter.statesCache.TryAdd(
                    apiLimitsRule.ApiLimitsKey, 
                    new BinanceApiLimiterState(apiLimitsRule.HeaderName, apiLimitsRule.MaxUserWeight, limiter.Notify));
            }

            return limiter;
        }

        public async Task<BinanceResponse<TResult>> ApiCall<TResult>(
            Func<Task<ApiResponse<TResult>>> func,
            BinanceApiCallMetadata apiCallMetadata,
            CancellationToken cancellation)
        {
            if (!statesCache.TryGetValue(apiCallMetadata.ApiLimitsKey, out var state))
            {
                return new BinanceResponse<TResult> { Error = new() { Message = $"Can't find api limiter state for key: {apiCallMetadata.ApiLimitsKey}" } };
            }

            // Example: a limit of 2400 with 1920 used gives 80.0, so the queue invoker is chosen;
            // while it holds queued calls, new calls follow it there.
            var invoker = state.UsedWeightPercent >= 80 || queueInvoker.QueueCount > 0
                ? queueInvoker
                : (BinanceApiLimiterInvoker)asyncInvoker;

            return await invoker.Invoke(state, func, apiCallMetadata, cancellation);
        }

        /// <summary>
        /// Counts whole seconds only: at 12:00:45.9 this gives 15 s, and at second 0 it gives a
        /// full 60 s.
        /// </summary>
        internal static TimeSpan GetTimeToNextMinute() => TimeSpan.FromSeconds(60 - UtcNow.Second);

        void Notify(string message) => Notify(this, new BinanceApiLimiterEventArgs { Message = message });

        /// <summary>
        /// States raise their notices here with themselves as sender.
        /// </summary>
        void Notify(object sender, BinanceApiLimiterEventArgs e) => Notification?.Invoke(sender, e);
    }
}
