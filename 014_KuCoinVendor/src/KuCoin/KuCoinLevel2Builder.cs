/*
 * Builds a Level 2 order book for one symbol by merging a REST snapshot with streamed updates.
 * Updates that arrive before the book is ready are queued and start a background snapshot load.
 * Once the snapshot returns, queued updates newer than its sequence are replayed onto it, the full
 * book is raised through OnL2Changed, and later updates go straight out through OnL2Snapshot. A
 * shared lock guards the flags and the queue, and a version counter makes an older load's results
 * and failures harmless once a newer load has started.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace KuCoin
{
    internal class KuCoinLevel2Builder
    {
        
        private readonly Market.KuCoinSymbol symbol;
        private readonly KuCoinBroker broker;
        private bool isReady;
        private bool isLoading;
        private bool isFailed;
        /// <summary>
        /// Incremented by each LoadSnapshot; a task compares its captured value with this to tell
        /// whether it is still the current load before it publishes the book or records a failure.
        /// </summary>
        private int loadVersion;
        private Queue<Market.KuCoinLevel2Item> pendingUpdates;

        private CancellationTokenSource cancellationTokenSource;

        private readonly object syncRoot = new object();

        public KuCoinLevel2Builder(Market.KuCoinSymbol symbol, KuCoinBroker broker)
        {
            this.symbol = symbol;
            this.broker = broker;
            this.pendingUpdates = new Queue<Market.KuCoinLevel2Item>();

            this.isReady = false;
            this.isFailed = false;
            this.isLoading = false;
        }


        /// <summary>
        /// Raised with the full ask and bid books once the snapshot is built
        /// </summary>
        internal event Action<Market.KuCoinSymbol, IEnumerable<Market.KuCoinLevel2Item>, IEnumerable<Market.KuCoinLevel2Item>> OnL2Changed;


        /// <summary>
        /// Raised for each update received after the book is built
        /// </summary>
        internal event Action<Market.KuCoinSymbol, Market.KuCoinLevel2Item> OnL2Snapshot;

     

        internal event Action<string> OnLevel2Error;

        public void Update(Market.KuCoinLevel2Item data)
        {
            lock (this.syncRoot)
            {
                // After a failed load every update is dropped until LoadSnapshot is called again,
                // because only Reset clears this flag.
                if (this.isFailed)
                    return;

                if (this.isReady)
                {
                    this.OnL2Snapshot?.Invoke(this.symbol, data);
                }
                else
                {
                    // Updates are queued in arrival order and the replay below applies them in
                    // that order; the first queued update is what starts the load.
                    this.pendingUpdates.Enqueue(data);
                    if (!this.isLoading)
                       this.LoadSnapshot();
                }
            }
        }

        internal void LoadSnapshot()
        {
            this.Cancel();
            this.Reset();
            this.isLoading = true;
            var version = ++this.loadVersion;
            var cancellationToken = this.cancellationTokenSource.Token;
            Task.Factory.StartNew(() =>
            {
                try
                {
                    var timeOutTokenSource = new CancellationTokenSource(TimeSpan.FromSeconds(10));
                    using (var link =
                            CancellationTokenSource.CreateLinkedTokenSource(cancellationToken, timeOutTokenSource.Token))
                    {
                        var result = this.broker.GetLevel2Snapshot(this.symbol, link.Token, out var errorMsg);
                        if (!string.IsNullOrEmpty(errorMsg))
                        {
                            this.OnLevel2Error?.Invoke(errorMsg);
                            this.SetFailed(version);
                        }
                        else if (link.IsCancellationRequested)
                        {
                            // A cancelled request with no error message is reported as a timeout,
                            // whether the cancel came from the ten-second limit or from Cancel.
                            this.OnLevel2Error?.Invoke(Messages.Level2SnapshotTimeout() + this.symbol.SymbolId);
                            this.SetFailed(version);
                        }

                        if (!this.isFailed)
                            lock (this.syncRoot)
                            {
                                // A newer LoadSnapshot has started since this one, so the queue
                                // and flags now belong to that load and must not be touched.
                                if (version != this.loadVersion)
                                    return;
                                // Keyed by price, so a snapshot with two entries at the same price
                                // makes ToDictionary throw, and the catch below turns that into a
                                // failed load.
                                var asks = result.Asks.ToDictionary(a => a.Price.Value, a => a);
                                var bids = result.Bids.ToDictionary(b => b.Price.Value, b => b);
                                while (this.pendingUpdates.Count > 0)
                                {
                                    var nextL2Update = this.pendingUpdates.Dequeue();
                                    // A later Cancel stops the replay and marks the builder
                                    // failed; a reload stops it and leaves the new load's state.
                                    if (cancellationToken.IsCancellationRequested)
                                    {
                                        this.SetFailed(version);
                                        return;
                                    }

                                    // Updates already contained in the snapshot are skipped: with
                                    // a snapshot sequence of 100, a queued update at 99 or 100 is
                                    // ignored and one at 101 is applied.
                                    if (nextL2Update.Sequence <= result.Sequence) continue;
                                    if (nextL2Update.Price.Value == 0) continue;
                                    if (nextL2Update.Side == Market.KuCoinLevel2Side.Ask)
                                    {
                                        // A size of zero deletes the price level and any other
                                        // size replaces it; an ask at price 5 with size 0 removes
                                        // level 5 from the asks.
                                        if (nextL2Update.Size != 0)
                                            asks[nextL2Update.Price.Value] = nextL2Update;
                                        else
                                            asks.Remove(nextL2Update.Price.Value);
                                    }
                                    else
                                    {
                                        if (nextL2Update.Size != 0)
                                            bids[nextL2Update.Price.Value] = nextL2Update;
                                        else
                                            bids.Remove(nextL2Update.Price.Value);
                                    }
                                }

                                this.OnL2Changed?.Invoke(this.symbol, asks.Values, bids.Values);
                                // Ready is set only after the full book has been raised, while the
                                // lock is still held, so Update cannot forward a streamed update
                                // before the book it applies to.
                                this.isReady = true;
                                this.isLoading = false;
                                asks.Clear();
                                bids.Clear();
                            }
                    }
                }
                catch (Exception)
                {
                    this.SetFailed(version);
                }
                finally
                {
                    lock (this.syncRoot)
                    {
                        // Only the current load may clear the loading flag, so a stale task that
                        // finishes late cannot make Update start another load over the running
                        // one.
                        if (version == this.loadVersion)
                            this.isLoading = false;
                    }
                }
            });
        }

        internal void Cancel()
        {
            // Cancels the token captured by the running load, if any, and installs a fresh source
            // for the next load; flags and queue are left as they are.
            this.cancellationTokenSource?.Cancel();
            this.cancellationTokenSource = new CancellationTokenSource();
        }

        private void Reset()
        {
            this.isReady = false;
            this.isFailed = false;
            this.isLoading = false;
            this.pendingUpdates.Clear();
        }

        private void SetFailed(int version)
        {
            // Failure is recorded only for the current load, so an outdated task cannot block
            // updates meant for a newer load.
            lock (this.syncRoot)
            {
                if (version == this.loadVersion)
                    this.isFailed = true;
            }
        }


    }
}
