/*
 * Pairs the shared global limiter with per-category limiters for one endpoint. WaitMyTurn takes a
 * slot from the global limiter and then from the category's own, so both budgets are charged. A
 * category that is not listed returns at once and charges neither.
 */
using System.Collections.Generic;
using System.Collections.Concurrent;
using System.Threading;

namespace BybitV5API.API.RateLimit;

internal class BybitRateLimitWaiterCache {
    private readonly BybitRateLimitWaiter waiterBefore;
    private readonly IDictionary<BybitCategory, BybitRateLimitWaiter> cache;

    public BybitRateLimitWaiterCache(
        BybitRateLimitWaiter globalWaiter,
        IDictionary<BybitCategory, BybitRateLimitWaiter> cache) {
        waiterBefore = globalWaiter;
        this.cache = new ConcurrentDictionary<BybitCategory, BybitRateLimitWaiter>(cache);
    }

    public void WaitMyTurn(BybitCategory category, CancellationToken token) {
        if (!cache.TryGetValue(category, out var waiter))
            return;

        waiterBefore.WaitMyTurn(token);
        // Skips the category limiter when cancellation arrived while waiting on the global one.
        if (token.IsCancellationRequested)
            return;
        waiter.WaitMyTurn(token);
    }
}
