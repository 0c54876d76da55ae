/*
 * Keeps a local order book built from a stream of depth diffs and republishes every change as
 * messages through OnMessage. A diff arriving while no snapshot is held is queued and starts at
 * most one snapshot request. When the snapshot arrives, the whole book is sent and stored, and the
 * queued diffs are replayed; after that, diffs are applied directly. Diff handling and snapshot
 * completion share syncRoot, so the queue, the book and the in-flight request change under one
 * lock. For one level-1 setting a top-of-book tracker follows the same book and emits a ticker
 * when the best bid or ask may change.
 */
using System;
using System.Collections.Concurrent;
using System.Threading.Tasks;

using 낙;

using BinanceAPI.Clients.Abstractions;
using BinanceAPI.Clients.Models;
using BinanceAPI.Clients.Models.ApiLimits;
using BinanceAPI.Models.MarketData;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace BinanceVendor.Business
{
    internal class BinanceOrderBookProvider
        : IDisposable
    {
        private readonly IBinanceMarketDataClient marketDataClient;

        private readonly VendorContext context;
        private readonly VendorFactory converter;

        private readonly BinanceTopOfBookTracker topOfBookTracker;

        private readonly ConcurrentQueue<BinanceDiffDepth> pendingDiffs;

        private BinanceOrderBook orderBook;
        private Task orderBookRequest;

        private bool disposed;
        private readonly object syncRoot;

        #region event BinanceOrderBookProvider .OnMessage

        public event EventHandler<Message> OnMessage;

        #endregion

        /// <summary>
        /// Assigning the book also loads it into the tracker, when there is one, so both start from
        /// the same snapshot.
        /// </summary>
        private protected BinanceOrderBook OrderBook
        {
            get => orderBook;
            set
            {
                orderBook = value;
                topOfBookTracker?.Load(OrderBook);
            }
        }

        public BinanceOrderBookProvider(
            IBinanceMarketDataClient marketDataClient,
            VendorContext context, VendorFactory converter)
        {
            this.marketDataClient = marketDataClient;

            this.context = context;
            this.converter = converter;

            // The tracker exists only for this one setting value; otherwise it stays null and
            // every ?. use of it is skipped.
            if (this.context.Settings.Level1UpdateFrequency == Level1UpdateFrequency.낒냰냪)
            {
                topOfBookTracker = new BinanceTopOfBookTracker();
            }

            pendingDiffs = new ConcurrentQueue<BinanceDiffDepth>();

            syncRoot = new object();
        }

        #region BinanceOrderBookProvider .cc

        public void ProcessDiffDepth(BinanceDiffDepth diff)
        {
            // Dispose only sets this flag, so later diffs are ignored without taking the lock.
            if (disposed) return;

            lock (syncRoot)
            {
                // Direct application needs both a snapshot and no request in flight; while a load
                // is pending, diffs must queue so they replay in order after the snapshot.
                if (OrderBook is not null && orderBookRequest is null)
                {
                    ApplyDiffDepth(diff);
                    return;
                }

                pendingDiffs.Enqueue(diff);

                // ??= starts a request only when none is in flight; later diffs just queue. The
                // diff handed to the continuation is the one that started it, and only its symbol
                // is used there.
                orderBookRequest ??= marketDataClient
                    .GetOrderBookAsync(diff.Symbol, context.Settings.OrderBookDepth,
                    BinanceRequestPriority.UaM, context.ConnectionCancellation)
                    .ContinueWith(task => OnOrderBookLoaded(task, diff));
            }
        }

        public void Dispose()
        {
            disposed = true;
        }

        #endregion

        #region BinanceOrderBookProvider .c

        private void OnOrderBookLoaded(Task<BinanceResponse<BinanceOrderBook>> task, BinanceDiffDepth diff)
        {
            lock (syncRoot)
            {
                try
                {
                    // A snapshot arriving after Dispose is discarded and the queue is left as it
                    // is.
                    if (disposed)
                        return;

                    var snapshot = BinanceResponseExtensions.GetResult(task, out _);

                    // With no snapshot, the queued diffs stay queued and the finally clears the
                    // request, so the next diff queues as well and starts a fresh request.
                    if (snapshot is null)
                        return;

                    // Sending the whole order book
                    var domQuote = converter.낒(diff.Symbol, snapshot);
                    RaiseMessage(domQuote);

                    // Storing the book before the replay lets ApplyDiffDepth compare each queued
                    // diff against the snapshot's LastUpdateId.
                    OrderBook = snapshot;

                    // Replaying updates received while loading
                    while (pendingDiffs.TryDequeue(out var pending))
                        ApplyDiffDepth(pending);
                }
                finally
                {
                    // Cleared on every path, success or not, so later diffs either apply directly
                    // or start a new request.
                    orderBookRequest = null;
                }
            }
        }

        /// <summary>
        /// Example: with LastUpdateId 100, a queued diff whose FinalUpdateId is 98 is skipped,
        /// while one with 104 is applied and moves LastUpdateId to 104. Only the final id is
        /// compared, so a diff that overlaps the snapshot is applied in full.
        /// </summary>
        private protected virtual void ApplyDiffDepth(BinanceDiffDepth diff)
        {
            // Skip if already counted pair update id
            if (diff.FinalUpdateId <= OrderBook.LastUpdateId)
                return;

            // Price levels update
            UpdatePriceLevels(diff);

            OrderBook.LastUpdateId = diff.FinalUpdateId;
        }

        private protected void UpdatePriceLevels(BinanceDiffDepth diff)
        {
            // One timestamp is taken per diff, so the ticker and every level message from that
            // diff carry the same time.
            var time = Core.Instance.TimeUtils.DateTimeUtcNow;

            // The tracker runs before the sides so it judges the best price against its own state
            // before the diff; it then applies the diff to its own copy.
            if (topOfBookTracker?.Update(diff) is BinanceOrderBookTicker ticker)
            {
                var quote = converter.낿(ticker, time);
                RaiseMessage(quote);
            }

            UpdateSide(QuotePriceType.Bid, diff.Bids,
                OrderBook.Bids, OrderBook.Asks, diff, time);

            UpdateSide(QuotePriceType.Ask, diff.Asks,
                OrderBook.Asks, OrderBook.Bids, diff, time);
        }

        private void RaiseMessage(Message message)
        {
            OnMessage?.Invoke(this, message);
        }

        /// <summary>
        /// Example: asks hold 10.5 and a bid update sets 10.5 to 2. A zero-quantity ask at 10.5 is
        /// sent and that ask is removed, then the bid 10.5@2 is sent and stored. A zero-quantity
        /// update is still sent and removes the level from this side.
        /// </summary>
        private void UpdateSide(QuotePriceType side,
            System.Collections.Generic.IDictionary<decimal, decimal> updates,
            System.Collections.Generic.IDictionary<decimal, decimal> sameSide,
            System.Collections.Generic.IDictionary<decimal, decimal> oppositeSide,
            BinanceDiffDepth diff, DateTime time)
        {
            foreach (var level in updates)
            {
                // Only a positive quantity counts as crossing; a zero update at a price held by
                // the opposite side leaves that side untouched.
                if (oppositeSide.ContainsKey(level.Key) && level.Value > decimal.Zero)
                {
                    var oppositeType = side == QuotePriceType.Bid
                        ? QuotePriceType.Ask : QuotePriceType.Bid;

                    // Converting to opposite book quote with zero quantity
                    var zeroQuote = converter.낿(oppositeType,
                        diff.Symbol, level.Key, decimal.Zero, time);

                    // Sending zero quote to the opposite, in order to remove side
                    RaiseMessage(zeroQuote);

                    oppositeSide.Remove(level.Key);
                }

                // Sending relevant order book side
                var quote = converter.낿(side,
                    diff.Symbol, level.Key, level.Value, time);

                RaiseMessage(quote);

                // Removing or updating the price level
                if (level.Value == decimal.Zero)
                    sameSide.Remove(level.Key);
                else sameSide[level.Key] = level.Value;
            }
        }

        #endregion
    }
}
