/*
 * Spaces calls out evenly by turning the allowed count per period into a minimum gap, e.g. 10
 * calls per second gives 100 ms; a count of zero or less throws. Callers pass RateLimitWait one at
 * a time under one lock, each polling every 100 ms until the gap has elapsed, or returning at once
 * when its token or Dispose cancels.
 */
using TradingPlatform.BusinessLayer;

namespace 냡
{
	internal class RateLimiter(int concurrentCallCount, TimeSpan period) : IDisposable
	{
		private readonly TimeSpan RATE_LIMIT_PERIOD = concurrentCallCount > 0
			? TimeSpan.FromTicks(period.Ticks / concurrentCallCount)
			: throw new ArgumentOutOfRangeException(nameof(concurrentCallCount));
		private readonly object RATE_LIMIT_LOCK = new();
		private readonly CancellationTokenSource RATE_LIMIT_TOKEN_SOURCE = new();
		private long RATE_LIMIT_LAST_TICK;

		internal void RateLimitWait(CancellationToken token)
		{
			lock (RATE_LIMIT_LOCK)
				while (!token.IsCancellationRequested && !RATE_LIMIT_TOKEN_SOURCE.IsCancellationRequested &&
					RateLimit())
					Thread.Sleep(100);
		}

		private bool RateLimit()
		{
			var tick = Core.Instance.TimeUtils.DateTimeUtcNow;
			if (tick.Ticks - RATE_LIMIT_LAST_TICK < RATE_LIMIT_PERIOD.Ticks)
				return true;
			RATE_LIMIT_LAST_TICK = tick.Ticks;
			return false;
		}

		public void Dispose()
		{
			RATE_LIMIT_TOKEN_SOURCE.Cancel();
			RATE_LIMIT_TOKEN_SOURCE.Dispose();
		}
	}
}
