/*
 * Builds an initial order book for one symbol and then streams depth updates to listeners. Updates
 * that arrive before a snapshot is applied are queued, and the first one starts LoadSnapshot.
 * LoadSnapshot fetches the book from the api on a worker task, replays the queued updates over it
 * and raises SnapshotReceived once. After that, ProcessUpdate passes each update straight to
 * DepthUpdated. The flags and the queue are shared between ProcessUpdate and the load task, mostly
 * under syncRoot, and a newer load cancels the token of an older one so that only the latest load
 * publishes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using WooXVendor.Models;

namespace WooXVendor;

internal class WooXOrderBookManager
{
    private readonly WooXSymbol symbol;

    private readonly ISymbolSubscriptionOwner api;

    /// <summary>
    /// Set once a snapshot has been published; from then on updates bypass the queue and the local
    /// dictionaries stay empty.
    /// </summary>
    private bool isSnapshotApplied;

    private bool isLoadingSnapshot;

    /// <summary>
    /// Set when a load fails; ProcessUpdate then drops every update, and only LoadSnapshot, through
    /// Reset, clears it again.
    /// </summary>
    private bool isFailed;

    /// <summary>
    /// Token source of the current load; ResetCancellation cancels it so an older load task returns
    /// without touching the shared state.
    /// </summary>
    private CancellationTokenSource cancellationTokenSource;

    /// <summary>
    /// Price-to-size maps that hold the book only while a snapshot is being built; they are cleared
    /// right after SnapshotReceived.
    /// </summary>
    internal readonly IDictionary<double, double> asks;

    internal readonly IDictionary<double, double> bids;

    private readonly object syncRoot;

    private readonly Queue<WooXDepthUpdate> pendingUpdates;

    internal event WooXOrderBookEventHandler SnapshotReceived;

    internal event WooXOrderBookEventHandler DepthUpdated;

    internal event Action<string> ErrorOccurred;

    public WooXOrderBookManager(WooXSymbol symbol, ISymbolSubscriptionOwner api)
    {
        syncRoot = new object();
        this.symbol = symbol;
        this.api = api;
        pendingUpdates = new Queue<WooXDepthUpdate>();
        asks = new Dictionary<double, double>();
        bids = new Dictionary<double, double>();
    }

    /// <summary>
    /// While isLoadingSnapshot is true, updates only queue; an update that arrives with no snapshot
    /// applied and no load running starts one.
    /// </summary>
    internal void ProcessUpdate(WooXDepthUpdate update)
    {
        lock (syncRoot)
        {
            if (isFailed)
            {
                return;
            }
            if (isSnapshotApplied)
            {
                DepthUpdated?.Invoke(symbol, update);
                return;
            }
            pendingUpdates.Enqueue(update);
            if (!isLoadingSnapshot)
            {
                LoadSnapshot();
            }
        }
    }

    internal void ResetCancellation()
    {
        cancellationTokenSource?.Cancel();
        cancellationTokenSource = new CancellationTokenSource();
    }

    private void Reset()
    {
        isSnapshotApplied = false;
        isFailed = false;
        isLoadingSnapshot = false;
        asks.Clear();
        bids.Clear();
        pendingUpdates.Clear();
    }

    /// <summary>
    /// Cancels any running load, clears all state and starts a new load on a separate task; it
    /// returns at once and results arrive only through the events.
    /// </summary>
    internal void LoadSnapshot()
    {
        ResetCancellation();
        Reset();
        isLoadingSnapshot = true;
        var token = cancellationTokenSource.Token;
        Task.Factory.StartNew(() =>
        {
            try
            {
                // The request gets at most 10 seconds; the linked token also ends it early when a
                // newer load cancels this one.
                var cts = new CancellationTokenSource(TimeSpan.FromSeconds(10));
                using var linkedCancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(token, cts.Token);
                var snapshot = api.RequestOrderBook(symbol, linkedCancellationTokenSource.Token, out var error);
                // A load replaced by a newer one leaves the shared state to that load.
                if (token.IsCancellationRequested)
                {
                    return;
                }
                // An api error and a timeout both raise ErrorOccurred and mark the manager failed;
                // the cancellation check above already ruled out a replaced load, so a cancelled
                // linked token here means the 10 seconds ran out.
                if (!string.IsNullOrEmpty(error))
                {
                    ErrorOccurred?.Invoke(error);
                    isFailed = true;
                }
                else if (linkedCancellationTokenSource.IsCancellationRequested)
                {
                    ErrorOccurred?.Invoke(a.ab.낒냃() + symbol.SymbolId);
                    isFailed = true;
                }
                if (isFailed)
                {
                    return;
                }
                lock (syncRoot)
                {
                    // Each snapshot level is a two-element array, price first and size second.
                    foreach (var snapshotAsk in snapshot.Asks)
                    {
                        asks[snapshotAsk[0]] = snapshotAsk[1];
                    }
                    foreach (var snapshotBid in snapshot.Bids)
                    {
                        bids[snapshotBid[0]] = snapshotBid[1];
                    }
                    while (pendingUpdates.Count > 0)
                    {
                        var tempDepth = pendingUpdates.Dequeue();
                        // Checked per update so that a load replaced during replay stops before
                        // changing more state.
                        if (token.IsCancellationRequested)
                        {
                            return;
                        }
                        // Updates whose previous timestamp is older than the snapshot are skipped:
                        // with snapshot Ts 1000, an update with PrevTs 990 is dropped and one with
                        // PrevTs 1000 is applied.
                        if (tempDepth.PrevTs < snapshot.Ts)
                        {
                            continue;
                        }
                        foreach (var asksSub in tempDepth.Asks)
                        {
                            var price = asksSub[0];
                            var size = asksSub[1];
                            // A size of zero removes the price level; any other size replaces it.
                            if (size != 0.0)
                            {
                                asks[price] = size;
                            }
                            else
                            {
                                asks.Remove(price);
                            }
                        }
                        foreach (var bidsSub in tempDepth.Bids)
                        {
                            var price = bidsSub[0];
                            var size = bidsSub[1];
                            if (size != 0.0)
                            {
                                bids[price] = size;
                            }
                            else
                            {
                                bids.Remove(price);
                            }
                        }
                    }
                    // The merged book is copied into new arrays before the dictionaries are
                    // cleared, so listeners hold data that does not share the dictionaries.
                    var arg = new WooXOrderBookSnapshot
                    {
                        Asks = asks.Select((KeyValuePair<double, double> kvp) => new double[2] { kvp.Key, kvp.Value }).ToArray(),
                        Bids = bids.Select((KeyValuePair<double, double> kvp) => new double[2] { kvp.Key, kvp.Value }).ToArray()
                    };
                    SnapshotReceived?.Invoke(symbol, arg);
                    // The flags change only after the event and still inside the lock, so a
                    // concurrent ProcessUpdate waits and then forwards its update through
                    // DepthUpdated.
                    isSnapshotApplied = true;
                    isLoadingSnapshot = false;
                    asks.Clear();
                    bids.Clear();
                }
            }
            catch (Exception)
            {
                // A failure after cancellation is ignored because a newer load owns the state.
                if (!token.IsCancellationRequested)
                {
                    isFailed = true;
                }
            }
            finally
            {
                lock (syncRoot)
                {
                    // Only the current load clears the loading flag; a cancelled load leaves it to
                    // its replacement.
                    if (!token.IsCancellationRequested)
                    {
                        isLoadingSnapshot = false;
                    }
                }
            }
        });
    }
}
