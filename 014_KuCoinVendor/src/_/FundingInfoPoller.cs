/*
 * Polls a full list of funding entries every 10 seconds and raises a callback for each registered
 * subscription whose next funding time in that list differs from the one the subscription holds.
 * Subscriptions are kept by symbol id in a concurrent dictionary, so Add and Remove can run while
 * a tick iterates. A tick does nothing when no subscriptions are registered or when an earlier
 * tick is still running. It asks the provider at most twice when the provider returns null.
 */
#nullable enable

using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Threading;

namespace 냬
{
    internal class FundingInfoPoller : IDisposable
    {
        /// <summary>
        /// Keyed by FundingSymbol.SymbolId; TryAdd keeps the first subscription when an id is added
        /// again.
        /// </summary>
        private readonly ConcurrentDictionary<string, FundingSubscription> items;
        private Func<CancellationToken, 납.FundingContract[]?> allFundingInfoProvider;
        private Action<FundingSubscription, IFundingRecord>? fundingChanged;
        private readonly Timer timer;
        private readonly TimeSpan period;

        private int isProcessing;

        public FundingInfoPoller(
            Func<CancellationToken, 납.FundingContract[]?> provider,
            Action<FundingSubscription, IFundingRecord>? onFundingChanged)
        {
            items = new ConcurrentDictionary<string, FundingSubscription>();
            allFundingInfoProvider = provider;
            fundingChanged = onFundingChanged;
            period = TimeSpan.FromSeconds(10.0);
            // The first tick fires one period after construction; timer callbacks run on pool
            // threads and can overlap, which isProcessing guards against.
            timer = new Timer(OnTimerTick, null, period, period);
            isProcessing = 0;
        }

        public void Add(FundingSubscription item)
        {
            if (item == null)
            {
                return;
            }

            items.TryAdd(item.FundingSymbol.SymbolId, item);
        }

        public void Remove(string symbolId)
        {
            items.TryRemove(symbolId, out FundingSubscription? _);
        }

        private void OnTimerTick(object? state)
        {
            if (items.IsEmpty)
            {
                return;
            }
            // Atomically claims the flag; a tick that finds it already set returns at once instead
            // of waiting.
            if (Interlocked.CompareExchange(ref isProcessing, 1, 0) == 1)
            {
                return;
            }

            try
            {
                bool flag = false;
                // The body is empty because the iterator does the work: starting at i=2, it
                // decrements to 1 and calls TryUpdateAll; only if that returned false does it
                // decrement to 0 and call it again, after which i=0 ends the loop.
                for (int i = 2; !flag && i > 0; --i, flag = TryUpdateAll())
                {
                }
            } catch (Exception)
            {
                // Any exception is logged and dropped, including ToDictionary meeting two entries
                // with the same SymbolId; the next tick starts over.
                TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(a.ai.냖());
            } finally
            {
                Interlocked.Exchange(ref isProcessing, 0);
            }
        }

        private bool TryUpdateAll()
        {
            var fundingInfos = allFundingInfoProvider.Invoke(CancellationToken.None);
            if (fundingInfos != null)
            {
                var fundingInfoBySymbol = fundingInfos.ToDictionary(info => info.SymbolId);
                foreach (var keyValuePair in items)
                {
                    if (fundingInfoBySymbol.TryGetValue(keyValuePair.Key, out 납.FundingContract? fundingInfo))
                    {
                        var nextFundingTime = fundingInfo.NextFundingTime;
                        if (nextFundingTime != null)
                        {
                            var currentTime = keyValuePair.Value.FundingInfo.NextFundingTime;
                            if (nextFundingTime != currentTime)
                            {
                                fundingChanged?.Invoke(keyValuePair.Value, fundingInfo);
                            }
                        }
                    }
                }
                // Counts as success even if the list was empty or nothing changed; only a null
                // result leads to the second try.
                return true;
            }
            return false;
        }

        public void Dispose()
        {
            timer.Dispose();
        }
    }
}
