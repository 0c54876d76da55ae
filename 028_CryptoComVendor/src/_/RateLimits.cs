/*
 * Holds one shared RateLimiter per query kind: user trades and order history, each for derivative,
 * spot and margin. All callers of a property throttle through the same instance, while different
 * kinds don't block each other.
 */
using System;


namespace 넌
{
	static class RateLimits
	{
		public static RateLimiter GetDerivativeUserTrades
		{
			get { return getDerivativeUserTrades; }
		}

		public static RateLimiter GetSpotUserTrades
		{
			get { return getSpotUserTrades; }
		}

		public static RateLimiter GetMarginUserTrades
		{
			get { return getMarginUserTrades; }
		}

		public static RateLimiter GetDerivativeOrdersHistory
		{
			get { return getDerivativeOrdersHistory; }
		}

		public static RateLimiter GetSpotOrdersHistory
		{
			get { return getSpotOrdersHistory; }
		}

		public static RateLimiter GetMarginOrdersHistory
		{
			get { return getMarginOrdersHistory; }
		}

		/// <summary>
		/// One request per second: the first Wait passes at once, and a second Wait 300 ms later
		/// sleeps about 700 ms.
		/// </summary>
		static readonly RateLimiter getDerivativeUserTrades = new RateLimiter(1, TimeSpan.FromSeconds(1));
		static readonly RateLimiter getSpotUserTrades = new RateLimiter(1, TimeSpan.FromSeconds(1));
		static readonly RateLimiter getMarginUserTrades = new RateLimiter(1, TimeSpan.FromSeconds(1));
		static readonly RateLimiter getDerivativeOrdersHistory = new RateLimiter(1, TimeSpan.FromSeconds(1));
		static readonly RateLimiter getSpotOrdersHistory = new RateLimiter(1, TimeSpan.FromSeconds(1));
		static readonly RateLimiter getMarginOrdersHistory = new RateLimiter(1, TimeSpan.FromSeconds(1));
	}
}
