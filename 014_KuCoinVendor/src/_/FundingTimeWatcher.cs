/*
 * Groups subscriptions by a funding time in Unix milliseconds and tracks the earliest one in
 * nearestTime. Every 10 seconds, once that time has passed, it asks the provider about each
 * subscription in the earliest group and reports those whose next funding time moved later,
 * retrying failures a few times. It then drops every group whose time is not after now and re-adds
 * those subscriptions under the next funding time they hold, if that time is still in the future.
 * syncRoot guards the groups and nearestTime, while provider calls run on a snapshot outside the
 * lock.
 */
#nullable enable

using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using TradingPlatform.BusinessLayer;

namespace 냬
{
    internal class FundingTimeWatcher : IDisposable
    {
        /// <summary>
        /// Each set holds at most one subscription per SymbolId, which Add enforces.
        /// </summary>
        private readonly ConcurrentDictionary<long, HashSet<FundingSubscription>> itemsByTime;
        /// <summary>
        /// Smallest key in itemsByTime, or null when it is empty; the tick compares it with the
        /// current time.
        /// </summary>
        private long? nearestTime;
        private Func<string, CancellationToken, 납.ContractFunding?> fundingInfoProvider;
        private Action<FundingSubscription, IFundingRecord> fundingUpdated;
        private Timer timer;
        private TimeSpan period;

        private int isProcessing;

        private readonly object syncRoot = new object();

        public FundingTimeWatcher(
            Func<string, CancellationToken, 납.ContractFunding?> provider,
            Action<FundingSubscription, IFundingRecord> onFundingUpdated)
        {
            itemsByTime = new ConcurrentDictionary<long, HashSet<FundingSubscription>>();
            nearestTime = null;
            fundingInfoProvider = provider;
            fundingUpdated = onFundingUpdated;
            period = TimeSpan.FromSeconds(10.0);
            timer = new Timer(OnTimerTick, null, period, period);
            isProcessing = 0;
        }

        public void Add(long time, FundingSubscription subscription)
        {
            if (subscription == null)
            {
                return;
            }

            lock (syncRoot)
            {
                if (!itemsByTime.TryGetValue(time, out HashSet<FundingSubscription>? item))
                {
                    itemsByTime[time] = new HashSet<FundingSubscription>();
                    itemsByTime[time].Add(subscription);
                    // Example: with nearestTime at 2000, Add(1000, s) creates a group and moves
                    // nearestTime to 1000, while Add(3000, s) leaves it at 2000.
                    if (!nearestTime.HasValue || nearestTime.Value > time)
                    {
                        nearestTime = time;
                    }
                    return;
                }

                // Only this time's group is checked, so one symbol can sit under two different
                // times.
                if (!item.Any(existing => existing.FundingSymbol.SymbolId == subscription.FundingSymbol.SymbolId))
                {
                    item.Add(subscription);
                }
            }
        }

        public void Remove(long time, string symbolId)
        {
            lock (syncRoot)
            {
                if (!itemsByTime.TryGetValue(time, out HashSet<FundingSubscription>? hashSet))
                {
                    return;
                }
                hashSet.RemoveWhere(existing => existing.FundingSymbol.SymbolId == symbolId);
                if (hashSet.Count == 0)
                {
                    itemsByTime.TryRemove(time, out _);
                }
                // Recomputed by scanning every key, since the removed group may have been the
                // earliest.
                nearestTime = (itemsByTime.IsEmpty ? ((long?)null) : itemsByTime.Min(pair => pair.Key));
            }
        }

        private void OnTimerTick(object? state)
        {
            // Proceeds only when the earliest time is strictly before now.
            if (!nearestTime.HasValue || nearestTime.Value >= Core.Instance.TimeUtils.DateTimeUtcNow.ToUnixMilliseconds())
            {
                return;
            }

            if (Interlocked.CompareExchange(ref isProcessing, 1, 0) == 1)
            {
                return;
            }

            Core.Instance.Loggers.Log(a.ai.냮());
            try
            {
                List<SyncAttempt> list = new List<SyncAttempt>();
                bool flag = false;
                HashSet<FundingSubscription> hashSet;
                lock (syncRoot)
                {
                    // Copied under the lock so the provider calls below run without holding
                    // syncRoot, letting Add and Remove continue.
                    hashSet = new HashSet<FundingSubscription>(itemsByTime[nearestTime.Value]);
                }
                if (hashSet != null && hashSet.Count > 0)
                {
                    foreach (FundingSubscription item in hashSet)
                    {
                        if (!TryUpdate(item))
                        {
                            list.Add(new SyncAttempt(item));
                        }
                    }
                    flag = true;
                }
                // Each failed subscription gets up to two more calls with no delay. Example: one
                // that always fails is called once above, then once on each of two passes, then
                // removed, so this loop runs at most two passes.
                while (list.Count > 0)
                {
                    foreach (var attempt in list)
                    {
                        if (!attempt.IsSuccess && attempt.AttemptsNumber > 0)
                        {
                            --attempt.AttemptsNumber;
                            if (TryUpdate(attempt.SynchronizableItem))
                            {
                                attempt.IsSuccess = true;
                                attempt.AttemptsNumber = 0;
                            }
                        }
                    }
                    list.RemoveAll(attempt => attempt.IsSuccess || attempt.AttemptsNumber <= 0);
                }
                // Skipped when the snapshot was empty, which leaves nearestTime unchanged.
                if (flag)
                {
                    lock (syncRoot)
                    {
                        // Reschedule calls Add, which locks syncRoot again; Monitor lets the same
                        // thread re-enter.
                        Reschedule();
                    }
                }

                Core.Instance.Loggers.Log(a.ai.냴());
            } catch (Exception)
            {
                // Exceptions are logged and swallowed; the finally block still clears
                // isProcessing.
                Core.Instance.Loggers.Log(a.ai.냖());
            } finally
            {
                Interlocked.Exchange(ref isProcessing, 0);
            }
        }

        private bool TryUpdate(FundingSubscription item)
        {
            var fundingInfo = fundingInfoProvider(item.FundingSymbol.SymbolId, CancellationToken.None);
            if (fundingInfo != null)
            {
                var currentTime = item.FundingInfo.NextFundingTime;
                var newTime = fundingInfo.NextFundingTime;
                // A lifted comparison of nullable times is false when either side is null, so a
                // subscription or response without a next time never counts as updated.
                if (currentTime < newTime)
                {
                    // The callback receives the provider's record with Value cleared.
                    fundingInfo.Value = null;
                    fundingUpdated?.Invoke(item, fundingInfo);
                    return true;
                }
            }
            return false;
        }

        private void Reschedule()
        {
            var expiredKeys = new List<long>();
            var expiredItems = new List<FundingSubscription>();
            var now = Core.Instance.TimeUtils.DateTimeUtcNow.ToUnixMilliseconds();
            foreach (KeyValuePair<long, HashSet<FundingSubscription>> keyValuePair in itemsByTime)
            {
                // Uses a freshly read now, so groups that expired while the provider was being
                // called are dropped as well.
                if (keyValuePair.Key <= now)
                {
                    expiredItems.AddRange(keyValuePair.Value);
                    expiredKeys.Add(keyValuePair.Key);
                }
            }
            foreach (long key in expiredKeys)
            {
                itemsByTime.TryRemove(key, out _);
                if (nearestTime.HasValue && nearestTime.Value == key)
                {
                    nearestTime = null;
                }
            }
            nearestTime = itemsByTime.IsEmpty ? (long?)null : itemsByTime.Min(pair => pair.Key);
            foreach (FundingSubscription item in expiredItems)
            {
                // Reads the subscription's own FundingInfo, not the provider response; a
                // subscription whose stored time is missing or not after now stops being watched.
                if (item.FundingInfo.NextFundingTime.HasValue)
                {
                    long nextTime = item.FundingInfo.NextFundingTime.Value.ToUnixMilliseconds();
                    if (nextTime > now)
                    {
                        Add(nextTime, item);
                    }
                }
            }
        }

        public void Dispose()
        {
            timer.Dispose();
        }
    }
}
