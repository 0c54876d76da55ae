/*
 * Filters the platform's live orders, positions, trades and local orders down to those matching
 * the current Instrument and Account, and forwards the matches into an IChartTradingObjectsCache.
 * The constructor attaches no handlers, so Resubscribe must be called before any event reaches the
 * cache; Dispose detaches them and clears both filter properties. Every event handler applies the
 * same IsApplicableToDataProvider check, then adds to or removes from the cache. Historical trades
 * are fetched on a background task, where each new request cancels the previous one and only an
 * uncancelled result is stored and passed to the cache.
 */
using System.Linq.Expressions;
using System;
using System.Threading.Tasks;
using System.Collections.Generic;
using System.Threading;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.LocalOrders;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class ChartTradingToolsDataProvider : IDisposable
    {
        public Symbol Instrument { get; set; }
        public Account Account { get; set; }

        /// <summary>
        /// Either property being set makes this true, but matching any object still requires a
        /// non-null Instrument, so with only Account set nothing passes the filter.
        /// </summary>
        public bool IsReady => Instrument != null || Account != null;

        internal bool IsHistoricalTradesLoading { get; private set; }
        /// <summary>
        /// The stored array is re-filtered on every read with the current Instrument and Account,
        /// so changing them alters the result without reloading; before any load completes this is
        /// a new empty list.
        /// </summary>
        internal List<Trade> LoadedUserTrades => loadedUserTrades?.Where(IsApplicableToDataProvider).ToList() ?? new List<Trade>();

        private readonly IChartTradingObjectsCache cache;
        /// <summary>
        /// Replaced on every load request, so only the most recent request holds a live token.
        /// </summary>
        private CancellationTokenSource loadingHistoricalTradesTokenSource;

        private Trade[] loadedUserTrades;

        public ChartTradingToolsDataProvider(IChartTradingObjectsCache cache)
        {
            this.cache = cache;
            this.loadingHistoricalTradesTokenSource = new CancellationTokenSource();
        }

        public void Dispose()
        {
            UnSubscribe();

            Instrument = null;
            Account = null;
        }

        public void Resubscribe()
        {
            // Detaching first keeps handlers from being attached twice when this is called
            // repeatedly; removing a handler that was never attached has no effect on a C# event.
            UnSubscribe();
            Subscribe();
        }

        public List<Position> GetPositions()
        {
            return Core.Instance.Positions.Where(IsApplicableToDataProvider).ToList();
        }

        public List<IOrder> GetOrders()
        {
            return Core.Instance.GetOrdersAndLocalOrders().Where(IsApplicableToDataProvider).ToList();
        }

        public void LoadHistoricalUserTradesAsync(DateTime from, DateTime to, IProgress<float> progress)
        {
            // Cancelling happens before the range check, so even an empty or reversed range stops
            // an earlier load; for example from == to returns here and leaves loadedUserTrades at
            // the last completed result.
            loadingHistoricalTradesTokenSource?.Cancel();
            loadingHistoricalTradesTokenSource = new CancellationTokenSource();
            var cancellationToken = loadingHistoricalTradesTokenSource.Token;

            if (from >= to)
            {
                return;
            }

            // Passing the token to StartNew also skips the task entirely if it is cancelled before
            // it starts running.
            Task.Factory.StartNew(() => GetHistoricalUserTradesTask(from, to, progress, cancellationToken), cancellationToken);
        }

        private void OnOrderAdded(Order obj)
        {
            if (!IsApplicableToDataProvider(obj))
            {
                return;
            }

            cache.AddOrder(obj);
        }

        private void OnPositionAdded(Position obj)
        {
            if (!IsApplicableToDataProvider(obj))
            {
                return;
            }

            cache.AddPosition(obj);
        }

        private void OnTradeAdded(Trade obj)
        {
            if (!IsApplicableToDataProvider(obj))
            {
                return;
            }

            cache.AddNewTrade(obj);
        }

        private void OnOrderRemoved(Order obj)
        {
            if (!IsApplicableToDataProvider(obj))
            {
                return;
            }

            cache.RemoveOrder(obj);
        }

        private void OnPositionRemoved(Position obj)
        {
            if (!IsApplicableToDataProvider(obj))
            {
                return;
            }

            cache.RemovePosition(obj);
        }

        private void LocalOrderUpdated(object sender, LocalOrderEventArgs e)
        {
            if (!IsApplicableToDataProvider(e.LocalOrder))
                return;

            // Both creation and update go through AddOrder; every other lifecycle value removes
            // the order.
            if (e.Lifecycle is EntityLifecycle.Created or EntityLifecycle.Updated)
                cache.AddOrder(e.LocalOrder);
            else
                cache.RemoveOrder(e.LocalOrder);
        }

        private void Subscribe()
        {
            Core.Instance.OrderAdded += OnOrderAdded;
            Core.Instance.OrderRemoved += OnOrderRemoved;
            Core.Instance.PositionAdded += OnPositionAdded;
            Core.Instance.PositionRemoved += OnPositionRemoved;
            Core.Instance.TradeAdded += OnTradeAdded;
            Core.Instance.LocalOrders.Updated += LocalOrderUpdated;
        }

        private void UnSubscribe()
        {
            Core.Instance.OrderAdded -= OnOrderAdded;
            Core.Instance.OrderRemoved -= OnOrderRemoved;
            Core.Instance.PositionAdded -= OnPositionAdded;
            Core.Instance.PositionRemoved -= OnPositionRemoved;
            Core.Instance.TradeAdded -= OnTradeAdded;
            Core.Instance.LocalOrders.Updated -= LocalOrderUpdated;
        }

        private bool IsApplicableToDataProvider(ITradingObject tradingObject)
        {
            // Symbols match through IsSameAs while accounts are compared with ==, so with Account
            // null only objects whose Account is also null pass.
            return tradingObject != null && (Instrument is not null && Instrument.IsSameAs(tradingObject.Symbol)) && tradingObject.Account == Account;
        }

        private void GetHistoricalUserTradesTask(DateTime from, DateTime to, IProgress<float> progress, CancellationToken token)
        {
            try
            {
                // Reset in finally, so the flag clears even when Instrument is not Fine or the
                // request throws.
                IsHistoricalTradesLoading = true;

                if (Instrument?.State == BusinessObjectState.Fine)
                {
                    string symbolId = Instrument.Id;
                    // When a trading symbol exists, its Id is requested instead of the
                    // instrument's own Id.
                    var tradingSymbol = Instrument.GetTradingSymbol();
                    if (tradingSymbol != null)
                    {
                        symbolId = tradingSymbol.Id;
                    }

                    var trades = Core.Instance.GetTrades(new TradesHistoryRequestParameters
                    {
                        From = from,
                        To = to,
                        SymbolIds = new string[] { symbolId },
                        CancellationToken = token,
                        Progress = progress
                    }, Instrument.ConnectionId);

                    // A cancelled request's trades are discarded so they cannot overwrite the
                    // result of the newer request that cancelled it.
                    if (!token.IsCancellationRequested)
                    {
                        this.loadedUserTrades = trades.ToArray();
                        cache.OnHistoricalTradesLoadingFinished(this.loadedUserTrades);
                    }
                }
            }
            catch (Exception ex)
            {
                // The task is never awaited, so exceptions are logged here rather than surfacing
                // to the caller.
                Core.Instance.Loggers.Log(ex);
            }
            finally
            {
                IsHistoricalTradesLoading = false;
            }
        }
    }
}
