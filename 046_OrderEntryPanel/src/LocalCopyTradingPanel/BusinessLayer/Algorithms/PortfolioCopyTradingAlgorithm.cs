/*
 * Holds the state shared by the portfolio copy-trading handlers and workers and ties it to the
 * bot's lifecycle. Initialize populates the parent portfolio and subscribes to order-history and
 * request events. OnActiveChanged clears the portfolio, request history and follower caches and
 * rebuilds or stops them by active state. Dispose unsubscribes and disposes every follower cache.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using LocalCopyTradingPanel.BusinessLayer.Portfolio;
using LocalCopyTradingPanel.Misc;

namespace LocalCopyTradingPanel.BusinessLayer.Algorithms
{
    internal partial class PortfolioCopyTradingAlgorithm : CopyTradingAlgorithm
    {
        private readonly OrderHistoryObserver orderHistoryObserver;
        private readonly AccountPortfolio parentPortfolio;
        private readonly RequestParametersHistory requestsHistory;

        /// <summary>
        /// One cache per follower, created on first use by GetDependencyCache. Every access here
        /// locks dependenciesCacheLocker.
        /// </summary>
        private readonly Dictionary<LocalCopyTradingDependency, DependencyCache> dependenciesCache; 
        private readonly object dependenciesCacheLocker;

        /// <summary>
        /// Tick counters for the periodic flushes in OnTimerCallback.
        /// </summary>
        private int orderHistoryFlushCounter;
        private int requestHistoryFlushCounter;

        private Task linkOrdersTask;

        /// <summary>
        /// Followers and request ids of cancel-all requests already repeated, guarded by locking the
        /// set itself. It is not cleared when the active state changes.
        /// </summary>
        private readonly HashSet<(LocalCopyTradingDependency, long)> handledGroupedRequest;
        /// <summary>
        /// Runs delayed force executions. It is started only while the bot is active.
        /// </summary>
        private readonly ActionBufferedProcessor forceExecutionOrderProcessor;

        public PortfolioCopyTradingAlgorithm(ICopyTradingBotContext context) : base(context)
        {
            orderHistoryObserver = new OrderHistoryObserver();
            parentPortfolio = new AccountPortfolio(context);
            requestsHistory = new RequestParametersHistory();
            dependenciesCache = new Dictionary<LocalCopyTradingDependency, DependencyCache>();
            dependenciesCacheLocker = new object();
            handledGroupedRequest = [];

            forceExecutionOrderProcessor = new ActionBufferedProcessor();
        }

        public override void Initialize()
        {
            base.Initialize();

            parentPortfolio.Populate(Context.Settings.IncludeExistingPositionsEnabled);

            Core.Instance.OrdersHistoryAdded += CoreOnOrdersHistoryAdded;
            Core.Instance.NewRequest += CoreOnNewRequest;

            if (Context.IsActive)
            {
                forceExecutionOrderProcessor.Start();
            }
        }

        public override void Dispose()
        {
            base.Dispose();

            forceExecutionOrderProcessor.Stop();

            Core.Instance.OrdersHistoryAdded -= CoreOnOrdersHistoryAdded;
            Core.Instance.NewRequest -= CoreOnNewRequest;

            lock (dependenciesCacheLocker)
            {
                foreach (var cache in dependenciesCache.Values)
                {
                    cache.Dispose();
                }
            }
        }

        public override void OnActiveChanged()
        {
            base.OnActiveChanged();

            // On any active change, the parent portfolio, request history and every follower cache
            // are discarded. A reactivated bot therefore starts from freshly populated portfolios.
            parentPortfolio.Clear();
            requestsHistory.Clear();

            lock (dependenciesCacheLocker)
            {
                foreach (var cache in dependenciesCache.Values)
                {
                    cache.Dispose();
                }
                dependenciesCache.Clear();
            }

            // The force-execution processor follows the active state: it is started when active
            // and stopped otherwise.
            if (Context.IsActive)
            {
                parentPortfolio.Populate(Context.Settings.IncludeExistingPositionsEnabled);
                forceExecutionOrderProcessor.Start();
            }
            else
            {
                forceExecutionOrderProcessor.Stop();
            }
        }
    }
}
