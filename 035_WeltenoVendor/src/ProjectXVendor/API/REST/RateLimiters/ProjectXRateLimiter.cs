using System;
using System.Diagnostics;
using System.Threading;

namespace ProjectXVendor.API.REST.RateLimiters
{
    /// <summary>
    /// Token bucket that refills all at once, not gradually. The bucket starts full, and all state
    /// is guarded by lockObject.
    /// </summary>
    class ProjectXRateLimiter
    {
        private readonly int maxCapacity;
        /// <summary>
        /// Refill interval in whole seconds. It is compared with elapsed seconds in Repopulate.
        /// </summary>
        private readonly int refillRate;
        private int currentCapacity;
        private long lastRefillTime;
        private readonly object lockObject = new();

        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectXRateLimiter"/> class.
        /// </summary>
        /// <param name="maxCapacity">The maximum number of tokens that can be allowed.</param>
        /// <param name="refillRate">The rate at which tokens are refilled.</param>
        public ProjectXRateLimiter(int maxCapacity, int refillRate)
        {
            this.maxCapacity = maxCapacity;
            this.currentCapacity = maxCapacity;
            this.refillRate = refillRate;
            // Stopwatch ticks are monotonic, so changes to the wall clock do not affect refills.
            this.lastRefillTime = Stopwatch.GetTimestamp();
        }

        /// <summary>
        /// Repopulates the capacity based on the elapsed time since the last refill,
        /// restoring full capacity if the refill interval has passed.
        /// </summary>
        private void Repopulate()
        {
            // Must only be called while holding lockObject.
            var now = Stopwatch.GetTimestamp();
            // Converts ticks to seconds. For example, 30,000,000 ticks at a frequency of
            // 10,000,000 equal 3.0 seconds.
            var elapsedTime = (double)(now - this.lastRefillTime) / Stopwatch.Frequency;

            // No partial refill happens. Until a full interval has passed, spent tokens stay
            // spent.
            if(elapsedTime >= this.refillRate)
            {
                this.currentCapacity = this.maxCapacity;
                this.lastRefillTime = now;
            }
        }

        /// <summary>
        /// Waits until a token is available before proceeding, throwing an exception if the operation is canceled.
        /// </summary>
        /// <param name="token">The cancellation token to monitor for cancellation requests.</param>
        public void Wait(CancellationToken token)
        {
            // Blocks until a token is taken or the token is cancelled.
            while(true)
            {
                token.ThrowIfCancellationRequested();

                lock(this.lockObject)
                {
                    this.Repopulate();

                    if(this.currentCapacity > 0)
                    {
                        this.currentCapacity--;
                        break;
                    }
                }

                // Small wait before checking again
                double waitTime = this.refillRate / 5;
                // A floor of 10 ms prevents a busy loop when the computed wait is zero.
                var waitTimeInMs = (int)Math.Max(10, waitTime * 1000);

                // Returns early when cancellation is signalled, so the loop exits without sleeping
                // the full time.
                if(token.WaitHandle.WaitOne(waitTimeInMs))
                {
                    token.ThrowIfCancellationRequested();
                }
            }
        }
    }
}
