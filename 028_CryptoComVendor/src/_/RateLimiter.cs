using System;
using System.Threading;
using TradingPlatform.BusinessLayer;


namespace 넌
{
	using Core = TradingPlatform.BusinessLayer.Core;

	class RateLimiter
	{
		/// <param name="limit">Maximum number of requests per interval.</param>
		/// <param name="interval">Interval for rate limiting.</param>
		public RateLimiter(int limit, TimeSpan interval)
		{
			this.limit = limit;
			this.interval = interval;
		}


		/// <summary>
		/// Blocks the caller until a slot is free in the current window; calls are serialized by
		/// the lock.
		/// </summary>
		public void Wait()
		{
			lock (syncRoot)
			{
				DateTime now = Core.Instance.TimeUtils.DateTimeUtcNow;

				if (count >= limit)
				{
					TimeSpan elapsed = now - windowStart;

					if (elapsed < interval)
					{
						// Sleeps while holding the lock, so other callers wait as well; with limit
						// 1 and a 1 s interval, a second call 0.3 s after the first sleeps 0.7 s.
						Thread.Sleep(interval - elapsed);
					}
					count = 0;
					// The new window starts at the time read after sleeping.
					windowStart = Core.Instance.TimeUtils.DateTimeUtcNow;
				}
				else
				{
					// An expired window is reset even when the limit has not been reached.
					if (now - windowStart > interval)
					{
						count = 0;
						windowStart = now;
					}
				}
				count++;
			}
		}


		readonly int limit;
		readonly TimeSpan interval;
		int count;
		DateTime windowStart;
		readonly object syncRoot = new object();
	}
}
