namespace WooXConnector
{
    #region Using Directives

    using System;
    using System.Threading;
    using System.Threading.Tasks;
    using TradingPlatform.BusinessLayer;

    #endregion
    /// <summary>
    /// Provides access to public rate limit instances for various WooX trading operations.
    /// </summary>
    internal class WooXRateLimits
    {
        /// <summary>
        /// Created lazily by Instance, so every caller shares one set of limiters and therefore one
        /// request budget per kind of call.
        /// </summary>
        private static WooXRateLimits instance;

        private readonly WooXRateLimiter getSymbolsWaiter;

        private readonly WooXRateLimiter getAssetsWaiter;

        private readonly WooXRateLimiter getFuturesInfoWaiter;

        private readonly WooXRateLimiter getHistoryCandlesWaiter;

        private readonly WooXRateLimiter getHistoryTickWaiter;

        private readonly WooXRateLimiter getAccountInfoWaiter;

        private readonly WooXRateLimiter getCurrentHoldingWaiter;

        private readonly WooXRateLimiter getOrdersWaiter;

        private readonly WooXRateLimiter getAlgoOrdersWaiter;

        private readonly WooXRateLimiter getUserTradesWaiter;

        private readonly WooXRateLimiter getPositionsWaiter;

        private readonly WooXRateLimiter sendOrderWaiter;

        private readonly WooXRateLimiter sendAlgoOrderWaiter;

        private readonly WooXRateLimiter cancelOrderWaiter;

        private readonly WooXRateLimiter cancelAlgoOrderWaiter;

        private readonly WooXRateLimiter cancelOrdersWaiter;

        private readonly WooXRateLimiter cancelAlgoOrdersWaiter;

        private readonly WooXRateLimiter updateAccountModeWaiter;

        private readonly WooXRateLimiter updateLeverageWaiter;

        private readonly WooXRateLimiter getAssetHistoryWaiter;

        private readonly WooXRateLimiter getTransferHistoryWaiter;

        private readonly WooXRateLimiter updateAccountPositionModeWaiter;

        /// <summary>
        /// Gets the singleton instance of the <see cref="WooXRateLimits"/> class.
        /// </summary>
        public static WooXRateLimits Instance
        {
            get
            {
                // The check and the assignment are not locked, so two threads reaching this at
                // once could each build a set and hold limiters that do not count each other's
                // calls.
                if (instance == null)
                {
                    instance = new WooXRateLimits();
                }
                return instance;
            }
        }

        /// <summary>
        /// Gets the rate limiter instance used for retrieving symbol information.
        /// </summary>
        public WooXRateLimiter GetSymbolsWaiter
        {
            get
            {
                return getSymbolsWaiter;
            }
        }

        /// <summary>
        /// Gets the rate limiter instance used for retrieving asset information.
        /// </summary>
        public WooXRateLimiter GetAssetsWaiter
        {
            get
            {
                return getAssetsWaiter;
            }
        }

        /// <summary>
        /// Gets the rate limiter instance for retrieving futures information.
        /// </summary>
        public WooXRateLimiter GetFuturesInfoWaiter
        {
            get
            {
                return getFuturesInfoWaiter;
            }
        }

        /// <summary>
        /// Gets the rate limiter instance used to retrieve historical candle data.
        /// </summary>
        public WooXRateLimiter GetHistoryCandlesWaiter
        {
            get
            {
                return getHistoryCandlesWaiter;
            }
        }

        /// <summary>
        /// Gets the rate limiter instance used to retrieve historical tick data within defined request limits.
        /// </summary>
        public WooXRateLimiter GetHistoryTickWaiter
        {
            get
            {
                return getHistoryTickWaiter;
            }
        }

        /// <summary>
        /// Gets the rate limiter instance for retrieving account information.
        /// </summary>
        public WooXRateLimiter GetAccountInfoWaiter
        {
            get
            {
                return getAccountInfoWaiter;
            }
        }

        /// <summary>
        /// Gets the waiter used to retrieve the current holdings.
        /// </summary>
        public WooXRateLimiter GetCurrentHoldingWaiter
        {
            get
            {
                return getCurrentHoldingWaiter;
            }
        }

        /// <summary>
        /// Gets the rate limiter instance used for retrieving standard orders.
        /// </summary>
        public WooXRateLimiter GetOrdersWaiter
        {
            get
            {
                return getOrdersWaiter;
            }
        }

        /// <summary>
        /// Gets the rate limiter instance used to retrieve algorithmic orders within defined usage constraints.
        /// </summary>
        public WooXRateLimiter GetAlgoOrdersWaiter
        {
            get
            {
                return getAlgoOrdersWaiter;
            }
        }

        /// <summary>
        /// Gets the rate limiter used for retrieving user trades.
        /// </summary>
        public WooXRateLimiter GetUserTradesWaiter
        {
            get
            {
                return getUserTradesWaiter;
            }
        }

        /// <summary>
        /// Gets the rate limiter instance used for retrieving positions.
        /// </summary>
        public WooXRateLimiter GetPositionsWaiter
        {
            get
            {
                return getPositionsWaiter;
            }
        }

        /// <summary>
        /// Gets the associated <see cref="WooXRateLimiter"/> instance for sending user orders.
        /// </summary>
        public WooXRateLimiter SendOrderWaiter
        {
            get
            {
                return sendOrderWaiter;
            }
        }

        /// <summary>
        /// Gets the associated <see cref="WooXRateLimiter"/> instance for sending algorithmic orders.
        /// </summary>
        public WooXRateLimiter SendAlgoOrderWaiter
        {
            get
            {
                return sendAlgoOrderWaiter;
            }
        }

        /// <summary>
        /// Gets the rate limiter instance used for canceling existing orders.
        /// </summary>
        public WooXRateLimiter CancelOrderWaiter
        {
            get
            {
                return cancelOrderWaiter;
            }
        }

        /// <summary>
        /// Gets the rate limiter instance used for canceling algorithmic orders.
        /// </summary>
        public WooXRateLimiter CancelAlgoOrderWaiter
        {
            get
            {
                return cancelAlgoOrderWaiter;
            }
        }

        /// <summary>
        /// Gets the rate limiter instance used to cancel open orders.
        /// </summary>
        public WooXRateLimiter CancelOrdersWaiter
        {
            get
            {
                return cancelOrdersWaiter;
            }
        }

        /// <summary>
        /// Gets the rate limiter instance used for canceling algorithmic orders.
        /// </summary>
        public WooXRateLimiter CancelAlgoOrdersWaiter
        {
            get
            {
                return cancelAlgoOrdersWaiter;
            }
        }

        /// <summary>
        /// Gets the waiter used to update account mode.
        /// </summary>
        public WooXRateLimiter UpdateAccountModeWaiter
        {
            get
            {
                return updateAccountModeWaiter;
            }
        }

        /// <summary>
        /// Gets the rate limiter instance used to update leverage settings.
        /// </summary>
        public WooXRateLimiter UpdateLeverageWaiter
        {
            get
            {
                return updateLeverageWaiter;
            }
        }

        /// <summary>
        /// Gets the <see cref="WooXRateLimiter"/> instance for retrieving asset history.
        /// </summary>
        public WooXRateLimiter GetAssetHistoryWaiter
        {
            get
            {
                return getAssetHistoryWaiter;
            }
        }

        /// <summary>
        /// Gets the rate limiter instance used to retrieve transfer history.
        /// </summary>
        public WooXRateLimiter GetTransferHistoryWaiter
        {
            get
            {
                return getTransferHistoryWaiter;
            }
        }

        /// <summary>
        /// Gets the rate limiter instance used to update account position mode settings.
        /// </summary>
        public WooXRateLimiter UpdateAccountPositionModeWaiter
        {
            get
            {
                return updateAccountPositionModeWaiter;
            }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="WooXRateLimits"/> class used for managing request-related rate limiting.
        /// </summary>
        public WooXRateLimits()
        {
            // Each limiter allows maxInPeriod calls per window: history candles get 1 call per
            // second, orders 2 per second, positions 30 per 10 seconds, and account mode and
            // leverage updates 5 per minute.
            getHistoryCandlesWaiter = new WooXRateLimiter(1, TimeSpan.FromSeconds(1.0));
            getHistoryTickWaiter = new WooXRateLimiter(10, TimeSpan.FromSeconds(1.0));
            getSymbolsWaiter = new WooXRateLimiter(10, TimeSpan.FromSeconds(1.0));
            getAssetsWaiter = new WooXRateLimiter(10, TimeSpan.FromSeconds(1.0));
            getFuturesInfoWaiter = new WooXRateLimiter(10, TimeSpan.FromSeconds(1.0));
            // Account info uses a 60-second window, so the eleventh call within a minute blocks
            // for the rest of that minute.
            getAccountInfoWaiter = new WooXRateLimiter(10, TimeSpan.FromSeconds(60.0));
            getCurrentHoldingWaiter = new WooXRateLimiter(10, TimeSpan.FromSeconds(1.0));
            getOrdersWaiter = new WooXRateLimiter(10, TimeSpan.FromSeconds(1.0));
            getAlgoOrdersWaiter = new WooXRateLimiter(10, TimeSpan.FromSeconds(1.0));
            getPositionsWaiter = new WooXRateLimiter(30, TimeSpan.FromSeconds(10.0));
            getUserTradesWaiter = new WooXRateLimiter(10, TimeSpan.FromSeconds(1.0));
            sendOrderWaiter = new WooXRateLimiter(2, TimeSpan.FromSeconds(1.0));
            sendAlgoOrderWaiter = new WooXRateLimiter(2, TimeSpan.FromSeconds(1.0));
            cancelOrderWaiter = new WooXRateLimiter(10, TimeSpan.FromSeconds(1.0));
            cancelAlgoOrderWaiter = new WooXRateLimiter(10, TimeSpan.FromSeconds(1.0));
            cancelOrdersWaiter = new WooXRateLimiter(10, TimeSpan.FromSeconds(1.0));
            cancelAlgoOrdersWaiter = new WooXRateLimiter(10, TimeSpan.FromSeconds(1.0));
            updateAccountModeWaiter = new WooXRateLimiter(5, TimeSpan.FromSeconds(60.0));
            updateLeverageWaiter = new WooXRateLimiter(5, TimeSpan.FromSeconds(60.0));
            getAssetHistoryWaiter = new WooXRateLimiter(10, TimeSpan.FromSeconds(60.0));
            getTransferHistoryWaiter = new WooXRateLimiter(20, TimeSpan.FromSeconds(60.0));
            updateAccountPositionModeWaiter = new WooXRateLimiter(2, TimeSpan.FromSeconds(1.0));
        }
    }
    /// <summary>
    /// Limits the number of requests allowed per period using a fixed time window.
    /// </summary>
    internal class WooXRateLimiter
    {
        /// <summary>
        /// Fixed-window counter: up to maxInPeriod calls pass in each period, and after that Wait
        /// blocks until the window that began at periodStart has ended.
        /// </summary>
        private readonly int maxInPeriod;
        
        private readonly TimeSpan period;
        
        private int requestCount;
        
        /// <summary>
        /// Starts at DateTime.MinValue, so the first call finds the window long past and opens a
        /// new one at the current time.
        /// </summary>
        private DateTime periodStart;
        
        private readonly object locker;
    
        /// <summary>
        /// Initializes a new instance of the <see cref="WooXRateLimiter"/> class.
        /// </summary>
        public WooXRateLimiter(int maxInPeriod, TimeSpan period)
        {
            locker = new object();
            this.maxInPeriod = maxInPeriod;
            this.period = period;
        }
    
        /// <summary>
        /// Acquires a permit for an operation. If the maximum number of requests for the current period is reached,
        /// waits until the period has elapsed and starts a new one.
        /// </summary>
        public void Wait(CancellationToken cancellationToken)
        {
            // The lock is held while waiting, so any other caller on the same limiter queues
            // behind the sleeping one rather than also counting the full window.
            lock (locker)
            {
                var dateTime = Core.Instance.TimeUtils.DateTimeUtcNow;

                // The window is full. Sleep out whatever is left of it, then open a new window at
                // the time of waking.
                if (requestCount >= maxInPeriod)
                {
                    var diff = (dateTime - periodStart);
                    if (diff < period)
                    {
                        // Example: with a 1-second window of which 300 ms has passed, this sleeps
                        // about 700 ms. Cancelling the token throws out of Wait before the count
                        // is touched, and the lock is released as the exception leaves.
                        Task.Delay((int)(period - diff).TotalMilliseconds, cancellationToken).Wait(cancellationToken);
                        // The time is read again after the sleep, so the new window starts when
                        // the caller is actually allowed through and not at the earlier reading.
                        dateTime = Core.Instance.TimeUtils.DateTimeUtcNow;
                    }

                    requestCount = 0;
                    periodStart = dateTime;
                }
                else
                {
                    // Below the limit but past the window: reset, so calls left unused in the old
                    // window do not carry over.
                    if (dateTime - periodStart > period)
                    {
                        requestCount = 0;
                        periodStart = dateTime;
                    }
                }
    
                // The call that is let through counts toward the window that is current at this
                // point, including a window that was just opened.
                requestCount++;
            }
        }
    }
}
